''' <summary>
''' The GalveLor service started from the output folder (bin/, the parent of bin/tests) under
''' mono-service, the way it runs as a service here; stopped (SIGTERM) when the tests are done.
''' </summary>
Public Class GalveLorService
    Implements IDisposable

    Private ReadOnly lockFile As String = Path.Combine(Path.GetTempPath(), "IXVINOR.Tests.GalveLor.lock")
    Friend ReadOnly Process As Process

    Public Sub New()
        Dim binDir = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c))
        File.Delete(lockFile)
        Process = Process.Start(New ProcessStartInfo("mono-service", "-l:" & lockFile & " --no-daemon GalveLor.exe") With {
                                .WorkingDirectory = binDir, .UseShellExecute = False})
        ' The -noservice switch of the program: ServiceController cannot see services here.
        General.CheckAEServiceRunning = False
        Dim waitUntil = DateTime.Now.AddSeconds(90)
        While Not AdvancedStage.EnginesRunning() And DateTime.Now < waitUntil And Not Process.HasExited
            Threading.Thread.Sleep(1000)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Process.HasExited Then
            Process.Start("kill", Process.Id.ToString).WaitForExit()
            If Not Process.WaitForExit(30000) Then Process.Kill()
        End If
        File.Delete(lockFile)
        DatabaseTests.Cleanup()
    End Sub
End Class

''' <summary>
''' The engine settings over WCF, against the real service.
''' </summary>
<Collection("Program folder")>
Public Class EngineSettingsTests
    Implements IClassFixture(Of GalveLorService)

    Private ReadOnly service As GalveLorService

    Public Sub New(service As GalveLorService)
        Me.service = service
    End Sub

    <Fact>
    Public Sub TheEngineSettings_AreReadFromAndWrittenToTheService()
        Assert.False(service.Process.HasExited, "GalveLor did not start")
        Assert.Equal(1, General.InitMySettings())
        Assert.True(General.AEEInstalled, "Ethernet engine")
        Assert.True(General.AESInstalled, "Serial engine")
        Assert.False(String.IsNullOrEmpty(General.etherEngineConfig.ScriptPath))
        Assert.False(String.IsNullOrEmpty(General.etherEngineStorage.DataDirectory))
        Assert.False(String.IsNullOrEmpty(General.serialEngineConfig.ModemScriptPath))

        Dim cfg = General.GetIxnoNorConfiguration(1)
        Dim oldDesc = cfg.EngineDescription
        cfg.EngineDescription = "Serial engine " & Guid.NewGuid.ToString("N")
        ' A running engine keeps its settings; stopped, it takes them.
        Assert.False(General.SetIxnoNorConfiguration(1, cfg))
        ' Stop gives the engine 5 seconds; the serial engine may take longer to come to rest.
        General.StopIxnoNorEngine(General.strSerialEngineName)
        Dim waitUntil = DateTime.Now.AddSeconds(60)
        While General.GetIxnoNorEngineInfo(General.strSerialEngineName).State <> GalveLor.EngineStateType.STOPPED And DateTime.Now < waitUntil
            Threading.Thread.Sleep(1000)
        End While
        Try
            Assert.True(General.SetIxnoNorConfiguration(1, cfg))
            Assert.Equal(cfg.EngineDescription, General.GetIxnoNorConfiguration(1).EngineDescription)
        Finally
            cfg.EngineDescription = oldDesc
            General.SetIxnoNorConfiguration(1, cfg)
            General.StartIxnoNorEngine(General.strSerialEngineName)
        End Try
    End Sub

    <Fact>
    Public Sub AnEngineIsPickedOnlyBy0Or1()
        Assert.Null(General.GetIxnoNorConfiguration(2))
        Assert.False(General.SetIxnoNorConfiguration(2, New GalveLor.IxnoNorConfig))
    End Sub
End Class
