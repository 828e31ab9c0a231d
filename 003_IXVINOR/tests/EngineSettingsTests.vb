''' <summary>
''' The engine settings over WCF, against the GalveLor service started from the output folder
''' (bin/, the parent of bin/tests) under mono-service, the way it runs as a service here.
''' </summary>
<Collection("Program folder")>
Public Class EngineSettingsTests
    Implements IDisposable

    Private ReadOnly lockFile As String = Path.Combine(Path.GetTempPath(), "IXVINOR.Tests.GalveLor.lock")
    Private service As Process

    Public Sub New()
        Dim binDir = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c))
        File.Delete(lockFile)
        service = Process.Start(New ProcessStartInfo("mono-service", "-l:" & lockFile & " --no-daemon GalveLor.exe") With {
                                .WorkingDirectory = binDir, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' The -noservice switch of the program: ServiceController cannot see services here.
        General.CheckAEServiceRunning = False
        Dim waitUntil = DateTime.Now.AddSeconds(60)
        While General.GetIxnoNorEngines() Is Nothing And DateTime.Now < waitUntil
            Threading.Thread.Sleep(1000)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' SIGTERM lets mono-service stop the service (OnStop); kill it if it does not go.
        Process.Start("kill", service.Id.ToString).WaitForExit()
        If Not service.WaitForExit(30000) Then service.Kill()
        File.Delete(lockFile)
        DatabaseTests.Cleanup()
    End Sub

    <Fact>
    Public Sub TheEngineSettings_AreReadFromAndWrittenToTheService()
        Assert.Equal(1, General.InitMySettings())
        If Not General.AESInstalled Then Console.WriteLine(File.ReadAllText(General.logFile))
        Assert.True(General.AEEInstalled)
        Assert.True(General.AESInstalled)
        Assert.False(String.IsNullOrEmpty(General.etherEngineConfig.ScriptPath))
        Assert.False(String.IsNullOrEmpty(General.etherEngineStorage.DataDirectory))
        Assert.False(String.IsNullOrEmpty(General.serialEngineConfig.ModemScriptPath))

        Dim cfg = General.GetIxnoNorConfiguration(1)
        Dim oldDesc = cfg.EngineDescription
        Try
            cfg.EngineDescription = "Serial engine " & Guid.NewGuid.ToString("N")
            Assert.True(General.SetIxnoNorConfiguration(1, cfg))
            Assert.Equal(cfg.EngineDescription, General.GetIxnoNorConfiguration(1).EngineDescription)
        Finally
            cfg.EngineDescription = oldDesc
            General.SetIxnoNorConfiguration(1, cfg)
        End Try
    End Sub

    <Fact>
    Public Sub AnEngineIsPickedOnlyBy0Or1()
        Assert.Null(General.GetIxnoNorConfiguration(2))
        Assert.False(General.SetIxnoNorConfiguration(2, New GalveLor.IxnoNorConfig))
    End Sub
End Class
