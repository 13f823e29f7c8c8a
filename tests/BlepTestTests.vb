' Runs the built program as a child process on the stand-in library (stubs/blepapi.dll.so),
' since Test() never returns and ends failures with Environment.Exit.
Public Class BlepTestTests

    Private Structure RunResult
        Dim Output As String
        Dim Errors As String
        Dim Finished As Boolean     'ended on its own, or reached the end of sequence 1
        Dim ExitCode As Integer
    End Structure

    ' Starts the program with BLEP_DEVICES set to devices, and ends it once it has printed
    ' "Sequence 1 completed OK", or after 60 seconds.
    Private Shared Function RunProgram(ByVal devices As String) As RunResult
        ' Climbs from the test output directory toward the filesystem root until a directory
        ' holding stubs/blepapi.dll.so is found; reaching the root without one throws instead of
        ' looping forever.
        Dim root As DirectoryInfo = New DirectoryInfo(AppContext.BaseDirectory)
        Do Until File.Exists(Path.Combine(root.FullName, "stubs", "blepapi.dll.so"))
            root = root.Parent
            If root Is Nothing Then Throw New FileNotFoundException("stubs/blepapi.dll.so is not built")
        Loop
        ' The program is started from the test's own output directory, so bleptest.dll must be
        ' built next to the tests.
        Dim info As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "bleptest.dll"))
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.Environment("BLEP_DEVICES") = devices
        ' Points the native loader at the stubs directory so the program loads that blepapi
        ' library.
        info.Environment("LD_LIBRARY_PATH") = Path.Combine(root.FullName, "stubs")
        Dim output As New StringBuilder(), errors As New StringBuilder()
        ' Set either by the completion line or by the end of standard output, so both a program
        ' that exits and one that keeps running release the wait.
        Dim done As New ManualResetEventSlim()
        Using proc As Process = Process.Start(info)
            AddHandler proc.OutputDataReceived, Sub(sender, e)
                                                    ' Null data means standard output has closed, which
                                                    ' happens when the process ends.
                                                    If e.Data Is Nothing Then done.Set() : Return
                                                    output.AppendLine(e.Data)
                                                    ' StartsWith lets text after the phrase on that line
                                                    ' still count.
                                                    If e.Data.StartsWith("Sequence 1 completed OK") Then done.Set()
                                                End Sub
            AddHandler proc.ErrorDataReceived, Sub(sender, e)
                                                   If e.Data IsNot Nothing Then errors.AppendLine(e.Data)
                                               End Sub
            proc.BeginOutputReadLine()
            proc.BeginErrorReadLine()
            Dim result As RunResult
            ' Wait returns False after 60 seconds, leaving Finished False.
            result.Finished = done.Wait(TimeSpan.FromSeconds(60))
            ' Kill(True) ends the process and all its descendants; the HasExited check skips
            ' processes that already ended.
            If Not proc.HasExited Then proc.Kill(True)
            proc.WaitForExit()  'also waits for the last output events
            ' Only meaningful when the process ended by itself; a killed process reports whatever
            ' code the system gives it.
            result.ExitCode = proc.ExitCode
            result.Output = output.ToString()
            result.Errors = errors.ToString()
            Return result
        End Using
    End Function

    ' Each pattern must match in the output after the match of the one before it.
    Private Shared Sub AssertInOrder(ByVal text As String, ByVal ParamArray patterns() As String)
        Dim pos As Integer = 0
        For Each pattern As String In patterns
            ' Multiline makes ^ and $ match at each line, and "." never crosses a newline, so ".*"
            ' stays within one line; for example, patterns "A" then "B" on "B A B" find A at 2,
            ' set pos to 3, then find B at 4.
            Dim found As Match = New Regex(pattern, RegexOptions.Multiline).Match(text, pos)
            Assert.True(found.Success, String.Format("'{0}' not found after position {1} of:{2}{3}", pattern, pos, vbLf, text))
            pos = found.Index + found.Length
        Next
    End Sub

    <Fact>
    Public Sub TwoDevicesRunThroughTheFirstSequence()
        ' Entries are separated by ";" and each is address=name; the expected output below
        ' connects to the second, Arm.
        Dim run As RunResult = RunProgram("0A1B2C3D4E5F=Rover;0A1B2C3D4E60=Arm")
        Assert.True(run.Finished, "no 'Sequence 1 completed OK' within 60 seconds:" & vbLf & run.Output & run.Errors)
        AssertInOrder(run.Output,
            "^Using DLL Version \S+$",
            "^Devices found:\n  0A1B2C3D4E5F\n  0A1B2C3D4E60\n",
            "^Slave connection established on 0A1B2C3D4E60\.$",
            "^Peer Name: Arm$",
            "^----- Testing PPS message AreYouThere:\n.*\nPPS command done: .*frametype=Resp, message tag=0x5A,",
            "^----- Testing PPS message AreYouThere:\n.*\nPPS command done: .*frametype=Resp, message tag=0x5A,",
            "^128-byte EEPROM data content verified to be correct\.$",
            "^----- Testing PPS message \(unrecognized\):\n.*\nPPS command done: .*frametype=Resp, message tag=0xA5,",
            "^--- Sequence 1:$",
            "^256-byte EEPROM data content verified to be correct\.\nSequence 1 completed OK")
        Assert.Equal("", run.Errors)
    End Sub

    <Fact>
    Public Sub NoDeviceEndsWithExitCodeOne()
        Dim run As RunResult = RunProgram("")
        ' Finished is True here because the program exits and closes its output.
        Assert.True(run.Finished)
        ' Line ends are compared as vbLf, as AppendLine writes them on Linux.
        Assert.Equal("TEST FAILURE: No devices found: API error #1" & vbLf, run.Errors)
        Assert.Equal(1, run.ExitCode)
    End Sub

End Class
