''' <summary>
''' Runs the built example as a separate process, passing a message and an inner message, through
''' mono unless the separator shows Windows. It then checks that the process exits with 0 within 60
''' seconds and that its output names both exceptions.
''' </summary>
Public Class ExampleTests
    ''' <summary>
    ''' Runs the built example from stubs/Windows, as the README does.
    ''' </summary>
    <Fact>
    Public Sub ExamplePrintsTheReportAndQuits()
        Dim testFolder = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        ' Four parents up from the test output folder, <root>/tests/bin/X/Y, is the root, and X
        ' and Y locate the example's matching build.
        Dim root = testFolder.Parent.Parent.Parent.Parent.FullName
        Dim exe = Path.Combine(root, "example", "bin", testFolder.Parent.Name, testFolder.Name, "ObdedexCrashReporterCrashExample.exe")
        Dim arguments = """Disk full"" ""No space left on device"""
        Dim start As New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .WorkingDirectory = Path.Combine(root, "stubs", "Windows")}
        If Path.DirectorySeparatorChar = "\"c Then
            start.FileName = exe
            start.Arguments = arguments
        End If

        Using example = Process.Start(start)
            ' Output is read asynchronously before waiting, so a full output pipe cannot stall the
            ' child and WaitForExit.
            Dim output = example.StandardOutput.ReadToEndAsync()
            Dim exited = example.WaitForExit(60000)
            If Not exited Then example.Kill()
            Assert.True(exited, "The example did not quit.")
            Assert.Equal(0, example.ExitCode)
            Assert.Contains("System.InvalidOperationException: Disk full", output.Result)
            Assert.Contains("System.Exception: No space left on device", output.Result)
        End Using
    End Sub
End Class
