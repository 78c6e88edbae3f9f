Imports System.Runtime.InteropServices

''' <summary>
''' The program's binding to the simulator's telemetry DLL, with the members that TelemTest uses.
''' </summary>
Class iRacingTelem

    ''' <summary>
    ''' Values passed to AppRequestDataItems and written back through AppWaitForNewSample's ByRef
    ''' argument; the kind reported there decides whether the pointer from AppGetSimData is read as
    ''' DriverInput or GaugeData.
    ''' </summary>
    Public Enum eSimDataType
        kNoStateInfo = 0
        kDriverInput = 1
        kGaugeData = 2
    End Enum

    ''' <summary>
    ''' Sequential layout keeps the fields in declaration order, so this order has to match the
    ''' native block that AppGetSimData points at.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure DriverInput
        Public gear As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure GaugeData
        Public rpm As Single
        Public maxRpm As Single
        ''' <summary>
        ''' In a structure, a Boolean marshals by default as a 4-byte BOOL, and that size sets the
        ''' offsets of every field after it.
        ''' </summary>
        Public revLimiterEngaged As Boolean
        Public fuelKgRemaining As Single
        Public fuelKgMax As Single
        Public pitSpeedLimiter As Boolean
    End Structure

    ''' <summary>
    ''' Cdecl means the caller pops the arguments, and with no CharSet given, name goes to the DLL
    ''' as a null-terminated ANSI string.
    ''' </summary>
    <DllImport("iRacingTelem.dll", EntryPoint:="AppBegin", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AppBegin(ByVal name As String, ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("iRacingTelem.dll", EntryPoint:="AppEnd", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub AppEnd()
    End Sub

    <DllImport("iRacingTelem.dll", EntryPoint:="AppCheckIfSimActiveQ", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AppCheckIfSimActiveQ() As Boolean
    End Function

    ''' <summary>
    ''' The enum array marshals as a pointer to its 32-bit elements, so count must not exceed
    ''' items.Length.
    ''' </summary>
    <DllImport("iRacingTelem.dll", EntryPoint:="AppRequestDataItems", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AppRequestDataItems(ByVal count As Integer, ByVal items() As eSimDataType) As Boolean
    End Function

    <DllImport("iRacingTelem.dll", EntryPoint:="AppRequestDataAtPhysicsRate", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AppRequestDataAtPhysicsRate(ByVal enable As Boolean) As Boolean
    End Function

    <DllImport("iRacingTelem.dll", EntryPoint:="AppEnableSampling", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AppEnableSampling(ByVal enable As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Because sampleType is ByRef, the DLL receives a pointer and writes into it the kind of
    ''' sample that arrived.
    ''' </summary>
    <DllImport("iRacingTelem.dll", EntryPoint:="AppWaitForNewSample", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AppWaitForNewSample(ByRef sampleType As eSimDataType, ByVal timeOutMs As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Only the raw pointer comes back, so the caller must copy it into the structure matching
    ''' sampleType itself.
    ''' </summary>
    <DllImport("iRacingTelem.dll", EntryPoint:="AppGetSimData", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AppGetSimData(ByVal sampleType As eSimDataType) As IntPtr
    End Function

    <DllImport("iRacingTelem.dll", EntryPoint:="AppClearSample", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub AppClearSample()
    End Sub

    ''' <summary>
    ''' This flag and AppClearSimDataOverrun form a pair: the check reports the condition and the
    ''' clear resets it.
    ''' </summary>
    <DllImport("iRacingTelem.dll", EntryPoint:="AppCheckIfSimDataOverrunQ", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AppCheckIfSimDataOverrunQ() As Boolean
    End Function

    <DllImport("iRacingTelem.dll", EntryPoint:="AppClearSimDataOverrun", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub AppClearSimDataOverrun()
    End Sub

End Class
