' Each job runs the built updater as a user does: its own process under Mono, in a temporary install
' folder, with the update address pointed at 127.0.0.1, answered through the X windows of its boxes.
Public Class UpdaterJobs
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own randomly named folder under the temp path, holding the
    ''' install, config and server folders that Dispose deletes together.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly install As String = Path.Combine(root, "install")
    ''' <summary>
    ''' The config folder sits under root/config because Start points XDG_CONFIG_HOME at
    ''' root/config, which Mono uses for application data, so the updater's working files land here.
    ''' </summary>
    Private ReadOnly appData As String = Path.Combine(root, "config", "Traffic Accumulator")
    Private ReadOnly program As String = Path.Combine(install, "Traffic Accumulator.exe")
    ''' <summary>
    ''' The built program beside the test assembly; the first job serves it and compares the
    ''' installed file with it byte for byte.
    ''' </summary>
    Private ReadOnly stub As String = Path.Combine(AppContext.BaseDirectory, "Traffic Accumulator.exe")
    Private updater, server As Process

    Public Sub New()
        Directory.CreateDirectory(install) : Directory.CreateDirectory(appData)
        ' Copies the updater, its config (matched by the trailing wildcard) and the System.*.dll
        ' libraries into the install folder, so the updater runs from there.
        For Each f In Directory.GetFiles(AppContext.BaseDirectory, "projAutoUpdater.exe*").Concat(Directory.GetFiles(AppContext.BaseDirectory, "System.*.dll"))
            File.Copy(f, Path.Combine(install, Path.GetFileName(f)))
        Next
    End Sub

    ''' <summary>
    ''' Start rewrites the copied config in place. A second call would find the original address
    ''' already replaced and keep the first port.
    ''' </summary>
    Private Sub Start(port As Integer, Optional withProgram As Boolean = True)
        Dim config = Path.Combine(install, "projAutoUpdater.exe.config")
        File.WriteAllText(config, File.ReadAllText(config).Replace("http://updates.example/", $"http://127.0.0.1:{port}/"))
        ' With withProgram False, no program file exists, which the missing-program job relies on.
        If withProgram Then File.WriteAllText(program, "old build")
        Dim info As New ProcessStartInfo("mono", "projAutoUpdater.exe") With {.WorkingDirectory = install, .UseShellExecute = False, .RedirectStandardOutput = True}
        ' With MONO_IOMAP set to all, Mono matches paths regardless of case and accepts backslash
        ' separators.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("XDG_CONFIG_HOME") = Path.GetDirectoryName(appData)
        updater = Process.Start(info)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free port. Stopping the listener at once leaves nothing
        ' listening there, so a job that starts no server gets refused connections.
        listener.Start() : FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port : listener.Stop()
    End Function

    Private Shared Function Run(tool As String, args As String) As String
        Using p = Process.Start(New ProcessStartInfo(tool, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Output is read to the end before waiting, so a full pipe cannot block the tool.
            Run = p.StandardOutput.ReadToEnd().Trim() : p.WaitForExit()
        End Using
    End Function

    ' Waits for a shown window, button or label, found by its text.
    Private Shared Function Seen(text As String) As String
        ' Polls 60 times at half-second intervals, about 30 seconds, before failing the test.
        For i = 1 To 60
            ' The text is a regex anchored at both ends, so the whole title must match, and the
            ' dots in "Downloading Update..." match any character.
            Dim found = Run("xdotool", $"search --onlyvisible --name ""^{text}$""")
            If found <> "" Then Return found.Split()(0)
            Threading.Thread.Sleep(500)
        Next
        Throw New Xunit.Sdk.XunitException("not seen: " & text)
    End Function

    Private Shared Sub Click(button As String)
        Run("xdotool", $"mousemove --window {Seen(button)} 5 5 click 1")
    End Sub

    Private Shared Sub CloseWindow()
        ' Waits for the updater window before wmctrl asks it to close, which brings up the
        ' updater's confirmation box.
        Seen("Auto Updater") : Run("wmctrl", "-c ""Auto Updater""")
    End Sub

    <Fact>
    Public Sub UpdateSwapsInTheServedProgramStartsItAndExits()
        Directory.CreateDirectory(Path.Combine(root, "server", "TASERVER"))
        File.Copy(stub, Path.Combine(root, "server", "TASERVER", "Traffic Accumulator.exe"))
        File.WriteAllText(Path.Combine(appData, "TMP_UPDT"), "Version 2.0")
        Dim port = FreePort()
        server = Process.Start(New ProcessStartInfo("python3", $"-m http.server --bind 127.0.0.1 {port} --directory ""{Path.Combine(root, "server")}""") With {.UseShellExecute = False})
        ' Waits up to 10 seconds until bash can open a TCP connection, so the updater starts only
        ' after the server listens.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Run("bash", $"-c ""exec 3<>/dev/tcp/127.0.0.1/{port} 2>/dev/null && echo up""") = "up", 10000))
        Start(port)
        Dim output = updater.StandardOutput.ReadToEndAsync()
        Assert.True(updater.WaitForExit(60000))
        Assert.Equal(0, updater.ExitCode)
        Assert.True(output.Wait(10000))
        ' The started program's line shows up in the updater's redirected output.
        Assert.Contains("Traffic Accumulator started from", output.Result)
        Assert.Equal(File.ReadAllBytes(stub), File.ReadAllBytes(program))
        Assert.False(File.Exists(Path.Combine(install, "Traffic Accumulator.old")))
        Assert.Empty(Directory.GetFiles(appData))
    End Sub

    <Fact>
    Public Sub FailedDownloadPutsTheProgramBack()
        ' Nothing listens on a fresh free port, so the download fails.
        Start(FreePort())
        Seen("Error") : Click("OK")
        ' The pause gives the updater time to restore files after the failure box appears.
        Seen("Update Failed!") : Threading.Thread.Sleep(1000)
        Assert.Equal("old build", File.ReadAllText(program))
        Assert.Empty(Directory.GetFiles(appData))
    End Sub

    <Fact>
    Public Sub MissingProgramSaysSoAndExits()
        Start(FreePort(), withProgram:=False)
        Seen("File not found") : Click("OK")
        Assert.True(updater.WaitForExit(20000))
    End Sub

    <Fact>
    Public Sub CancelAsksThenNoGoesOnAndYesPutsTheProgramBack()
        ' The listener accepts connections into its backlog but never answers, so the download
        ' hangs and the progress window stays open.
        Dim hanging As New TcpListener(IPAddress.Loopback, 0)
        hanging.Start()
        Start(CType(hanging.LocalEndpoint, IPEndPoint).Port)
        Seen("Downloading Update...")
        ' Answering No to the close prompt lets the download continue.
        CloseWindow() : Click("No")
        Threading.Thread.Sleep(2000)
        Assert.False(updater.HasExited)
        Assert.True(File.Exists(Path.Combine(install, "Traffic Accumulator.old")))
        ' Answering Yes cancels, and the updater exits after putting the old build back.
        CloseWindow() : Click("Yes")
        Assert.True(updater.WaitForExit(20000))
        Assert.Equal("old build", File.ReadAllText(program))
        Assert.Empty(Directory.GetFiles(appData))
        hanging.Stop()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills any still-running updater or server before deleting the whole temporary tree.
        For Each p In {updater, server}
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
        Next
        Directory.Delete(root, True)
    End Sub
End Class
