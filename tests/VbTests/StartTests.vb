' Starts the program as its README does and looks for its window.
Public Class StartTests
    <Fact>
    Public Sub StartOpensTheMainWindow()
        ' The built executable runs under mono, with its path quoted in case it contains spaces.
        Dim app = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Calibration.exe") & """") With {.UseShellExecute = False})
        Try
            Dim window = ""
            Dim watch = Stopwatch.StartNew()
            ' The loop polls every 200 ms for up to 20 seconds and stops early if the program
            ' exits. xdotool prints the ids of matching windows, so empty output means the window
            ' is not there yet.
            Do While window = "" AndAlso watch.ElapsedMilliseconds < 20000 AndAlso Not app.HasExited
                Threading.Thread.Sleep(200)
                Dim search = Process.Start(New ProcessStartInfo("xdotool", "search --name ""Offline Calibration Adjustment""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                window = search.StandardOutput.ReadToEnd().Trim()
                search.WaitForExit()
            Loop
            Assert.NotEqual("", window)
        Finally
            ' A program still running is killed so it does not outlive the test.
            If Not app.HasExited Then app.Kill()
        End Try
    End Sub
End Class
