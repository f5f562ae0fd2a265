''' <summary>
''' Runs the built simplifiedB.exe under Mono in a fresh folder, as a user does, and reads the
''' rows of sett.txt and epp.txt.
''' </summary>
Public Class ProgramRun
    Public ExitCode As Integer
    Public Sett As Double()()
    Public Epp As Double()()
End Class

Public Module ProgramRunner
    ''' <summary>
    ''' The same limit bounds the program run and each xdotool call.
    ''' </summary>
    Private Const WaitMilliseconds As Integer = 60000

    ' tests/bin/<Configuration>/net10.0/ -> src/bin/<Configuration>/net48/simplifiedB.exe
    Private ReadOnly TestOutput As New DirectoryInfo(AppContext.BaseDirectory)
    ''' <summary>
    ''' Parent.Name is the configuration folder, so the test build's configuration picks the
    ''' matching program build. Four parents up is the folder that holds both tests and src.
    ''' </summary>
    Private ReadOnly ExePath As String = Path.Combine(TestOutput.Parent.Parent.Parent.Parent.FullName,
        "src", "bin", TestOutput.Parent.Name, "net48", "simplifiedB.exe")

    Public Function Run(input As String, Optional pressOkOnMessageBox As Boolean = False) As ProgramRun
        ' A new GUID-named temp folder for each run keeps the input.txt and output files of
        ' separate runs apart.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "simplifiedB-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "input.txt"), input)
        Dim info As New ProcessStartInfo("mono", """" & ExePath & """") With {
            .WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardError = True}
        info.Environment("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(info)
            ' Standard error is read in the background from the start, so a full pipe cannot stall
            ' the program. Its text is added to the message when an output file is missing.
            Dim errors = program.StandardError.ReadToEndAsync()
            Try
                If pressOkOnMessageBox Then
                    ' --sync makes xdotool wait until a visible window named simplifiedB appears
                    ' before Return is sent to it.
                    RunTool("xdotool", "search --sync --onlyvisible --name simplifiedB")
                    RunTool("xdotool", "key Return")
                End If
                If Not program.WaitForExit(WaitMilliseconds) Then
                    Throw New TimeoutException("simplifiedB did not end within " & WaitMilliseconds & " ms")
                End If
                program.WaitForExit()
            Finally
                ' On a timeout or a failed tool call, the program and its child processes are
                ' killed so that none outlives the test.
                If Not program.HasExited Then program.Kill(True)
            End Try
            Return New ProgramRun With {
                .ExitCode = program.ExitCode,
                .Sett = ReadRows(Path.Combine(folder, "sett.txt"), errors.Result),
                .Epp = ReadRows(Path.Combine(folder, "epp.txt"), errors.Result)}
        End Using
    End Function

    Private Sub RunTool(name As String, arguments As String)
        Using tool As Process = Process.Start(New ProcessStartInfo(name, arguments) With {.UseShellExecute = False})
            If Not tool.WaitForExit(WaitMilliseconds) Then
                tool.Kill(True)
                Throw New TimeoutException(name & " " & arguments & " did not end within " & WaitMilliseconds & " ms")
            End If
            Assert.True(tool.ExitCode = 0, name & " " & arguments & " exited with " & tool.ExitCode)
        End Using
    End Sub

    Private Function ReadRows(file As String, errors As String) As Double()()
        Assert.True(IO.File.Exists(file), Path.GetFileName(file) & " was not written. " & errors)
        ' Each line becomes one row of space-separated numbers parsed with the invariant culture,
        ' and an empty file gives no rows.
        Return IO.File.ReadAllLines(file).Select(
            Function(line) line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(
                Function(cell) Double.Parse(cell, CultureInfo.InvariantCulture)).ToArray()).ToArray()
    End Function
End Module
