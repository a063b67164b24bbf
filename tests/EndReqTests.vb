''' <summary>fwWatcherEndReq's job, started as the README starts it.</summary>
Public Class EndReqTests

    <Fact>
    Public Sub EndsARunningWatcherAndCleansTheControlFile()
        Using W As New Watching()
            Dim EndReq As Process = StartProgram("fwWatcherEndReq.exe")
            Assert.True(WaitFor(Function() Reg("REG27") <> ""))
            Assert.True(StartProgram("fwWatcherEndReq.exe").WaitForExit(15000))
            Assert.True(EndReq.WaitForExit(30000))
            Assert.True(W.Watcher.HasExited)
            Assert.False(File.Exists(Sreg))
        End Using
    End Sub

    ''' <summary>Started through a wrapper whose command line names the .exe, as xvfb-run or timeout.</summary>
    <Fact>
    Public Sub EndsWithoutAWatcherAndCleansTheControlFileWhenStartedThroughAWrapper()
        StopAll("fwWatcher")
        WriteSreg("REG16=21368954")
        Dim Info As New ProcessStartInfo("timeout", "60 mono """ & Path.Combine(Bin, "fwWatcherEndReq.exe") & """") With {.UseShellExecute = False}
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Assert.True(Process.Start(Info).WaitForExit(30000))
        Assert.False(File.Exists(Sreg))
    End Sub
End Class
