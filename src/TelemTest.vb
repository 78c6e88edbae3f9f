' Relays iRacing telemetry to a device on a serial port and turns the device's button messages
' into virtual joystick pin changes through PPJoyDLL. Main opens the port and joystick, then calls
' process in a loop until a key is pressed. Each call to process advances a three-step connection
' state; once the state is active, handleSampleData reads the driver-input and gauge samples and
' writes a "#"-prefixed frame to the port. Serial input arrives separately on the DataReceived
' handler. The shared string fields keep the last values, so a frame still goes out when one
' sample is missing.
Imports System.Runtime.InteropServices
Imports System.IO.Ports

Class TelemTest

    Private Enum ConnectionState
        initializing = 0
        connecting = 1
        active = 2
    End Enum

    ''' <summary>
    ''' Starts at initializing, and dissconnect puts it back there, so the next process call starts
    ''' a fresh connection.
    ''' </summary>
    Private connState As ConnectionState = ConnectionState.initializing
    Private timeOutMs As Integer = 1000
    ''' <summary>
    ''' Requested while connecting; these are also the only two types that handleSampleData reads.
    ''' </summary>
    Private desired() As iRacingTelem.eSimDataType = {iRacingTelem.eSimDataType.kDriverInput, iRacingTelem.eSimDataType.kGaugeData}

    <DllImport("PPJoyDLL.dll", EntryPoint:="OpenJoystick", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function OpenJoystick() As Integer
    End Function

    <DllImport("PPJoyDLL.dll", EntryPoint:="CloseJoystick", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub CloseJoystick()
    End Sub

    <DllImport("PPJoyDLL.dll", EntryPoint:="ClearJoysitckStatus", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub ClearJoysitckStatus()
    End Sub

    <DllImport("PPJoyDLL.dll", EntryPoint:="SetDigitalPins", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetDigitalPins(ByVal DigitalPin As Integer, ByVal ButtonState As Byte) As Integer
    End Function

    <DllImport("PPJoyDLL.dll", EntryPoint:="SetAnalogPins", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetAnalogPins(ByVal DigitalPin As Integer, ByVal AnalogState As Long) As Integer
    End Function

    ''' <summary>
    ''' Shared and WithEvents so the shared DataReceived handler can use it; it is opened in Main
    ''' before any frame is written.
    ''' </summary>
    Private Shared WithEvents Porta As New SerialPort("COM3", 19200, Parity.None, 8)
    ''' <summary>
    ''' Kept between samples, so a null sample pointer resends the previous value; Main sets each
    ''' one to 0 first.
    ''' </summary>
    Private Shared strRPM, strGear, strRev, strLimiter As String
    Private Shared booJoy As Boolean
    Private Shared intOld1, intOld2 As Integer


    Private Sub handleSampleData()
        Dim sampleData As IntPtr

        sampleData = iRacingTelem.AppGetSimData(iRacingTelem.eSimDataType.kDriverInput)
        If sampleData <> IntPtr.Zero Then

            Dim driverInput As iRacingTelem.DriverInput
            driverInput = CType(Marshal.PtrToStructure(sampleData, GetType(iRacingTelem.DriverInput)), iRacingTelem.DriverInput)
            ' Sent shifted up by one; for example, gear 2 is sent as "3".
            strGear = driverInput.gear + 1

        End If

        sampleData = iRacingTelem.AppGetSimData(iRacingTelem.eSimDataType.kGaugeData)
        If sampleData <> IntPtr.Zero Then
            Dim gaugeSample As iRacingTelem.GaugeData
            gaugeSample = CType(Marshal.PtrToStructure(sampleData, GetType(iRacingTelem.GaugeData)), iRacingTelem.GaugeData)

            ' Scales rpm to a 0–9 digit; for example, 6000 of 8000 gives 6.75, which CInt rounds
            ' to 7.
            strRPM = CInt(gaugeSample.rpm * 9 / gaugeSample.maxRpm)

            If gaugeSample.revLimiterEngaged = True Then
                strRev = 1
            Else
                strRev = 0
            End If

            ' Order sets priority: at or below 10% fuel gives 2, at or below 3% overrides with 3,
            ' and the pit limiter overrides both. So 2% fuel with the limiter on gives 1.
            strLimiter = 0

            If (gaugeSample.fuelKgRemaining / gaugeSample.fuelKgMax) <= 0.1 Then strLimiter = 2
            If (gaugeSample.fuelKgRemaining / gaugeSample.fuelKgMax) <= 0.03 Then strLimiter = 3

            If gaugeSample.pitSpeedLimiter = True Then strLimiter = 1
        End If


        Dim ToArduino As String
        ' Fields are joined with no separators; for example, rpm 7, gear "3", rev 1 and limiter 1
        ' give "#7311".
        ToArduino = "#" & strRPM & strGear & strRev & strLimiter
        Porta.Write(ToArduino)


        iRacingTelem.AppClearSample()
    End Sub

    Private Sub process()

        Dim sampleType As iRacingTelem.eSimDataType

        Select Case connState
            Case ConnectionState.initializing
                ' On failure it waits timeOutMs and stays initializing, so the loop retries about
                ' once a second instead of spinning.
                If Not iRacingTelem.AppBegin("iRacing.com Simulator", IntPtr.Zero) Then Threading.Thread.Sleep(timeOutMs) : Exit Select
                connState = ConnectionState.connecting

            Case ConnectionState.connecting
                If Not iRacingTelem.AppCheckIfSimActiveQ() Then Threading.Thread.Sleep(timeOutMs) : Exit Select

                ' If any of the three setup calls fails, the state stays at connecting and all
                ' three are retried on the next call.
                If (Not iRacingTelem.AppRequestDataItems(desired.GetLength(0), desired)) OrElse _
                    (Not iRacingTelem.AppRequestDataAtPhysicsRate(False)) OrElse _
                    (Not iRacingTelem.AppEnableSampling(True)) Then
                    Threading.Thread.Sleep(timeOutMs)
                    Exit Select
                End If

                connState = ConnectionState.active


            Case ConnectionState.active
                ' If the sim stops, telemetry is ended and the state goes back to initializing, so
                ' the loop reconnects on its own.
                If Not iRacingTelem.AppCheckIfSimActiveQ() Then
                    dissconnect()

                    Exit Select
                End If

                ' Check for a new telemetry sample block
                sampleType = iRacingTelem.eSimDataType.kNoStateInfo
                ' A sample is read only when the wait succeeds and sampleType is still
                ' kNoStateInfo; any other reported type is skipped.
                If iRacingTelem.AppWaitForNewSample(sampleType, timeOutMs) OrElse (sampleType <> iRacingTelem.eSimDataType.kNoStateInfo) Then
                    ' Capture this sample if requested
                    If sampleType = iRacingTelem.eSimDataType.kNoStateInfo Then
                        handleSampleData()
                        iRacingTelem.AppClearSample()
                    End If
                End If

                ' Clears an overrun flag so that sampling goes on.
                If iRacingTelem.AppCheckIfSimDataOverrunQ() Then iRacingTelem.AppClearSimDataOverrun()

        End Select


    End Sub

    ''' <summary>
    ''' Expects two-byte messages: a button number from 1 to 6, then its state. Any bytes beyond the
    ''' first two are discarded.
    ''' </summary>
    Public Shared Sub Porta_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles Porta.DataReceived

        Dim bytes(1) As Byte

        If Porta.IsOpen Then
            If Porta.BytesToRead > 1 Then
                Porta.Read(bytes, 0, 2)
                Porta.DiscardInBuffer()
                If bytes(0) >= 1 And bytes(0) <= 6 Then
                    ' Clamps the state to 0 or 1 so the inversion below stays within 0–1.
                    If bytes(1) > 1 Then bytes(1) = 1
                    If bytes(0) <> 1 And bytes(0) <> 2 And bytes(0) <> 6 Then 'If it is not a button connected to the iRacing app
                        'Switching Bytes[1] value because a closed switch connected to the arduino means a low state (0) 
                        'different from the high state from iRacing that has the value 1
                        SetDigitalPins(bytes(0) - 1, CByte(1 - bytes(1))) ' -1 because zero might be sent by serial, and pins are 0-11, while buttons are 1-12                
                    Else
                        ' Button 6 drives two pins: state 1 pulses pin 5 and state 0 pulses pin 6.
                        If bytes(0) = 6 Then
                            If bytes(1) = 1 Then
                                PressPin(5)
                            Else
                                PressPin(6)
                            End If
                        Else
                            ' Buttons 1 and 2 pulse their pin on every message, whatever the
                            ' state.
                            If bytes(0) = 1 Then PressPin(0)
                            If bytes(0) = 2 Then PressPin(1)
                        End If
                    End If
                End If
                ' Logs every two-byte read, including button numbers outside 1–6.
                Console.WriteLine(bytes(0) & " - " & bytes(1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Holds the pin high for 50 ms, then releases it. This blocks the calling serial event thread
    ''' for that time.
    ''' </summary>
    Public Shared Sub PressPin(ByVal PinNumber As Integer)
        SetDigitalPins(PinNumber, 1)
        Threading.Thread.Sleep(50)
        SetDigitalPins(PinNumber, 0)
    End Sub

    Private Sub dissconnect()
        ' No shutdown necessary if not connected
        If connState > ConnectionState.initializing Then iRacingTelem.AppEnd()
        connState = ConnectionState.initializing
    End Sub


    ''' <summary>
    ''' Sends "0", then "11" up to "88" and back down, 100 ms apart, and then "00".
    ''' </summary>
    Public Shared Sub PortTest()
        Dim i As Integer
        Porta.Write(0) 'CLEARING WHAT MIGHT BE IN B
        For i = 1 To 8
            Porta.Write(i & i)
            System.Threading.Thread.Sleep(100)
        Next
        For i = 8 To 1 Step -1
            Porta.Write(i & i)
            System.Threading.Thread.Sleep(100)
        Next
        Porta.Write("00")
    End Sub


    Public Shared Sub Main(ByVal args() As String)
        Console.WriteLine("Starting application")
        Dim app As New TelemTest()
        strRPM = 0
        strGear = 0
        strRev = 0
        strLimiter = 0


        ' Drains keys already pressed, so the loop below does not end at once.
        While Console.KeyAvailable = True
            Console.ReadKey()
        End While

        Porta.Open()
        Console.WriteLine("Port opened")
        If args.Length > 0 AndAlso args(0) = "porttest" Then PortTest()

        ' A nonzero return counts as success.
        If OpenJoystick() Then
            booJoy = True
            Console.WriteLine("PPJoy connected")
            ClearJoysitckStatus()
        End If

        ' Each pass is one step of process; pressing any key ends the loop.
        While Console.KeyAvailable = False
            app.process()
        End While
        Porta.Close()
        Console.WriteLine("Closed port")

        CloseJoystick()
        Console.WriteLine("PPJoy disconnected")
        app.dissconnect()
        Console.WriteLine("End")
    End Sub

End Class
