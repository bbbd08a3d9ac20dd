''' <summary>
''' Runs the compiled program as a separate Mono process, with a registry emulated in a fresh
''' temporary folder, and checks the reasons it logs for closing itself. RunProgram points the debug
''' path at that folder, waits up to a minute for the program to exit, gathers the App.*.log files
''' and deletes the folder.
''' </summary>
Public Class StartTests
    ''' <summary>
    ''' Starts App.exe under Mono, as the newsroom system does, with an emulated registry that
    ''' sends the debug log to a folder of its own; returns that log.
    ''' </summary>
    Private Function RunProgram(ByVal arguments As String) As String
        Dim root As String = Path.Combine(Path.GetTempPath(), "starttest-" & Guid.NewGuid.ToString("N"))
        Dim key As String = Path.Combine(root, "registry", "LocalMachine", "software", "prinovik")
        Directory.CreateDirectory(key)
        File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""DebugPath"" type=""string"">" & root & "</value></values>")
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe") & """ " & arguments) With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(root, "registry")
        ' MONO_IOMAP=all lets Mono resolve backslash and case-mismatched paths on Linux.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(info)
            If Not program.WaitForExit(60000) Then
                program.Kill()
                Assert.Fail("The program did not close by itself.")
            End If
        End Using
        ' All matching logs are concatenated, so a fact need not know the log's exact file name.
        Dim logged As String = String.Concat(Directory.GetFiles(root, "App.*.log").Select(Function(log) File.ReadAllText(log)))
        Directory.Delete(root, True)
        Return logged
    End Function

    <Fact>
    Public Sub Program_without_story_or_with_unknown_profile_closes_and_logs_why()
        ' Without /STORYID the story ID is empty, which shows as the empty parentheses.
        Assert.Contains("Closing application, missing Database (News), Profile (Sample) or Story ID()", RunProgram("/PROFILE=Sample /DATABASE=News /DEBUG"))
        Assert.Contains("Closing application - File Locations not found", RunProgram("/PROFILE=Unknown /STORYID=1001 /DATABASE=News /DEBUG"))
    End Sub
End Class
