Imports System.IO
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports Xunit

' Each test starts the built program through stubs/start, as a user does, under a terminal (script),
' and plays the simulator through the samples file and the Arduino at ./arduino.
Public Class TelemTestTests

    ''' <summary>
    ''' One program instance in its own temporary folder; the constructor returns only after the
    ''' program has created ./arduino and printed its PPJoy clear line, so every test starts from
    ''' the same ready state.
    ''' </summary>
    Private Class Run
        Implements IDisposable
        Private ReadOnly folder As String = Directory.CreateTempSubdirectory().FullName
        Public ReadOnly Samples As String = Path.Combine(folder, "samples")
        Private ReadOnly output As New Text.StringBuilder()
        Private ReadOnly program As Process
        Private ReadOnly arduino As SerialPort

        Public Sub New(Optional ByVal args As String = "")
            Dim start = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../stubs/start"))
            ' script runs the start command under a pseudo-terminal so the program has a real
            ' terminal to read a key from: -q quiet, -f flush, -e pass the child's exit code, -c
            ' command, with the typescript discarded to /dev/null.
            Dim info As New ProcessStartInfo("script", $"-qfec ""{start} {args}"" /dev/null") With {
                .WorkingDirectory = folder, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            ' The samples file is not created here, so a test that never writes it sees a
            ' simulator that is not running.
            info.Environment("IRACING_SAMPLES") = Samples
            program = Process.Start(info)
            AddHandler program.OutputDataReceived, AddressOf Received
            program.BeginOutputReadLine()
            ' The serial device exists only once the program has made it, so opening it any
            ' earlier would fail.
            WaitFor(Function() File.Exists(Path.Combine(folder, "arduino")))
            ' With a 30 s timeout, a frame that never arrives makes Receive throw instead of
            ' hanging.
            arduino = New SerialPort(Path.Combine(folder, "arduino")) With {.ReadTimeout = 30000}
            arduino.Open()
            WaitFor("PPJoy: ClearJoysitckStatus\n")
        End Sub

        Private Sub Received(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
            SyncLock output
                ' Output through a terminal ends lines with CR LF; stripping the CR and appending
                ' LF lets patterns match on plain \n.
                If e.Data IsNot Nothing Then output.Append(e.Data.TrimEnd(ChrW(13)) & vbLf)
            End SyncLock
        End Sub

        Public ReadOnly Property Text As String
            Get
                SyncLock output
                    Return output.ToString()
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Polls every 20 ms and fails through Assert after two minutes, showing everything output
        ''' so far.
        ''' </summary>
        Private Sub WaitFor(ByVal done As Func(Of Boolean))
            Dim deadline = Date.Now.AddMinutes(2)
            While Not done()
                Assert.True(Date.Now < deadline, "timed out; output so far:" & vbLf & Text)
                Threading.Thread.Sleep(20)
            End While
        End Sub

        ' Waits for the pattern in the output after position from, and returns the output up to its end.
        Public Function WaitFor(ByVal pattern As String, Optional ByVal from As Integer = 0) As String
            Dim found As Match = Nothing
            WaitFor(Function()
                        ' Searching from position from skips output that existed before the
                        ' current step.
                        found = New Regex(pattern).Match(Text, from)
                        Return found.Success
                    End Function)
            ' Returns the text from from up to the end of the match, e.g. from = 10 and a match at
            ' index 30 of length 5 gives Substring(10, 25).
            Return Text.Substring(from, found.Index + found.Length - from)
        End Function

        ' The frames received at ./arduino, count characters of them.
        Public Function Receive(ByVal count As Integer) As String
            ' SerialPort.Read can return fewer characters than asked for, so the loop repeats
            ' until count have arrived.
            Dim got(count - 1) As Char, n As Integer
            While n < count
                n += arduino.Read(got, n, count - n)
            End While
            Return New String(got)
        End Function

        ' Sends one button pair, and returns the output up to the program's echo of it.
        Public Function Press(ByVal id As Byte, ByVal state As Byte) As String
            ' The length is taken before writing, so an echo from an earlier press cannot satisfy
            ' this wait.
            Dim from = Text.Length
            arduino.Write({id, state}, 0, 2)
            Return WaitFor("\d+ - \d+\n", from)
        End Function

        ' Presses a key in the program's terminal, and returns all the output once it has ended.
        Public Function Quit() As String
            Assert.False(program.HasExited, Text)
            program.StandardInput.Write("q")
            program.StandardInput.Flush()
            ' The timed wait bounds the shutdown; the second, untimed wait also waits for the
            ' redirected output to drain, so the returned Text is complete.
            Assert.True(program.WaitForExit(30000), Text)
            program.WaitForExit()
            Return Text
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kill(True) ends the whole process tree, including the program started under script.
            If Not program.HasExited Then program.Kill(True)
            arduino.Close()
            Directory.Delete(folder, True)
        End Sub
    End Class

    <Fact>
    Public Sub WaitsForTheSimulatorAndEndsOnAKey()
        Using run As New Run()
            Threading.Thread.Sleep(2500) ' no samples file: AppBegin fails and is retried each second
            Dim text = run.Quit()
            Assert.DoesNotContain("iRacingTelem", text)
            Assert.EndsWith("Closed port" & vbLf & "PPJoy: CloseJoystick" & vbLf & "PPJoy disconnected" & vbLf & "End" & vbLf, text)
        End Using
    End Sub

    <Fact>
    Public Sub SamplesBecomeFramesWhileTheSimulatorRuns()
        Using run As New Run()
            ' Four sample lines should come through as four 5-character frames, 20 characters in
            ' all.
            File.WriteAllText(run.Samples, "3 6000 8000 0 1.5 60 0" & vbLf & "-1 0 8000 1 5 60 0" & vbLf &
                              "2 8000 8000 0 1.5 60 1" & vbLf & "2 4400 8000 0 30 60 0" & vbLf)
            Assert.Equal("#7403#0012#9301#5300", run.Receive(20))
            ' Deleting the file stops the simulator, so the program is expected to call AppEnd;
            ' writing the file again makes it connect a second time, which the final count of two
            ' checks.
            File.Delete(run.Samples)
            run.WaitFor("iRacingTelem: AppEnd\n")
            File.WriteAllText(run.Samples, "0 0 8000 0 60 60 0" & vbLf)
            Assert.Equal("#0100", run.Receive(5))
            Assert.Equal(2, Regex.Matches(run.Quit(), "iRacingTelem: connected").Count)
        End Using
    End Sub

    <Fact>
    Public Sub ButtonsSetPPJoyPins()
        Dim pin = Function(n As Integer, state As Integer) $"PPJoy: SetDigitalPins pin {n} state {state}" & vbLf
        Using run As New Run()
            ' Each case pairs the expected PPJoy pin lines with the echo; ids 1, 2 and 6 set a pin
            ' and then clear it, while ids 7 and 0 produce only the echo.
            Assert.Equal(pin(2, 1) & "3 - 0" & vbLf, run.Press(3, 0))
            Assert.Equal(pin(4, 0) & "5 - 1" & vbLf, run.Press(5, 1))
            Assert.Equal(pin(3, 0) & "4 - 1" & vbLf, run.Press(4, 7))
            Assert.Equal(pin(0, 1) & pin(0, 0) & "1 - 1" & vbLf, run.Press(1, 1))
            Assert.Equal(pin(1, 1) & pin(1, 0) & "2 - 0" & vbLf, run.Press(2, 0))
            Assert.Equal(pin(5, 1) & pin(5, 0) & "6 - 1" & vbLf, run.Press(6, 1))
            Assert.Equal(pin(6, 1) & pin(6, 0) & "6 - 0" & vbLf, run.Press(6, 0))
            Assert.Equal("7 - 1" & vbLf, run.Press(7, 1))
            Assert.Equal("0 - 3" & vbLf, run.Press(0, 3))
        End Using
    End Sub

    <Fact>
    Public Sub PortTestSweepsTheDisplayBeforeTheFirstFrame()
        Using run As New Run("porttest")
            File.WriteAllText(run.Samples, "3 6000 8000 0 1.5 60 0" & vbLf)
            ' In porttest mode, a 35-character sweep arrives before the first 5-character frame,
            ' 40 characters in all.
            Assert.Equal("01122334455667788887766554433221100#7403", run.Receive(40))
        End Using
    End Sub

End Class
