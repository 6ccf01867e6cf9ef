' Starts the built program as a user does, under Mono, and reads what it prints.
Public Class StartTests
    Private Shared Function Start(ByVal arguments As String) As Process
        ' Starts the built program under mono from the test output folder, with the path quoted so
        ' spaces in it survive.
        Dim info As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConsoleAutocad.exe") & """ " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Return Process.Start(info)
    End Function

    Private Shared Function Lines(ByVal program As Process) As String()
        Dim ended As Boolean = program.WaitForExit(30000)
        ' After 30 seconds a still-running program is killed before the assertion fails, so no
        ' process is left behind.
        If Not ended Then program.Kill()
        Assert.True(ended, "the program did not end")
        ' Output is read only once the program has exited.
        Return program.StandardOutput.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub RunsEachArgumentAsACommandThenEnds()
        Dim program As Process = Start("hi! getCad getLayerNames")
        ' With commands given as arguments, the program runs each one and ends without ever
        ' prompting.
        program.StandardInput.Close()
        Assert.Equal({"This is Autocad interface,by jdoe,Example University.", "hi!,OK", "getCad,OK", "getLayerNames,OK,0"}, Lines(program))
    End Sub

    <Fact>
    Public Sub ReadsTypedCommandsUntilExitOrTheEndOfInput()
        Dim program As Process = Start("")
        program.StandardInput.Write("getCad" & vbLf & "addLayer" & vbLf & "exit" & vbLf)
        program.StandardInput.Close()
        Assert.Equal({"This is Autocad interface,by jdoe,Example University.", "please input command:", "getCad,OK",
                      "please input command:", "addLayer,Err", "please input command:"}, Lines(program))
        program = Start("")
        program.StandardInput.Write("getCad" & vbLf)
        program.StandardInput.Close()
        ' End of input also ends the program, right after the prompt that follows the last
        ' command.
        Assert.Equal({"This is Autocad interface,by jdoe,Example University.", "please input command:", "getCad,OK", "please input command:"}, Lines(program))
    End Sub
End Class
