Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' What a collection talks to, on loopback ports of these tests only: the GalveLor service under
''' mono-service with its Ethernet engine, the stand-in payroll host, and stand-in clocks. The
''' service runs in a program folder of its own (bin/'s programs copied to a temporary folder and
''' moved to these ports), which is also the folder ComMgr.exe runs in; its Mono registry is there
''' too, so the engine's data folder is this stage's.
''' </summary>
Public Class PayrollStage
    Implements IDisposable

    ' service endpoints 47810-47812, payroll host 47813, Ethernet engine 47815
    Public Const Port As Integer = 47810
    Public Shared ReadOnly Bin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "ComMgr.Tests")
    Public ReadOnly DataDir As String = Path.Combine(Dir, "eng", "Ethernet", "Data")
    Public ReadOnly HostDir As String = Path.Combine(Dir, "host")
    Private service, host As Process
    Private ReadOnly clocks As New Dictionary(Of String, Process)
    Private ReadOnly output As New StringBuilder

    Public Sub New()
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        For Each d In {DataDir, Path.Combine(Dir, "registry", "LocalMachine", "software", "jalvadex", "ixnonor", "ethernet", "filestorage"),
                       Path.Combine(Dir, "Files", "RawPunch"), Path.Combine(Dir, "Files", "ToADP"), Path.Combine(Dir, "Files", "archive", "RawPunch"),
                       Path.Combine(Dir, "Files", "archive", "ToPRIRORIO"), Path.Combine(Dir, "Files", "archive", "DB")}
            Directory.CreateDirectory(d)
        Next
        For Each f In Directory.GetFiles(Bin).Where(Function(n) n.EndsWith(".dll") Or n.EndsWith(".exe") Or n.EndsWith(".config"))
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        For Each cfg In {"GalveLor.exe.config", "ComMgr.exe.config"}
            Dim f = Path.Combine(Dir, cfg)
            File.WriteAllText(f, File.ReadAllText(f).Replace(":8731/", ":" & Port & "/").Replace(":8732/", ":" & Port + 1 & "/").Replace(":8733/", ":" & Port + 2 & "/") _
                              .Replace("localhost:8740", "localhost:" & Port + 3).Replace("""RunServiceWatcher"" value=""true""", """RunServiceWatcher"" value=""false"""))
        Next
        File.WriteAllText(Path.Combine(Dir, "registry", "LocalMachine", "software", "jalvadex", "ixnonor", "ethernet", "filestorage", "values.xml"),
                          "<values><value name=""DataDirectory"" type=""string"">" & DataDir & "</value></values>")
        Dim eng = Path.Combine(Dir, "eng")
        File.WriteAllText(Path.Combine(Dir, "GalveLor.xml"), "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<GalveLorConfig FormatVersion=""1""><EngineConfigurations>" &
            "<IxnoNorEnetConfig><ScriptPath>" & eng & "/Ethernet/Scripts</ScriptPath><DownloadPath>" & eng & "/Ethernet/Downloads</DownloadPath><EventPath>" & eng & "/Ethernet/Events</EventPath>" &
            "<EngineName>Ethernet</EngineName><EngineConfigType>Ethernet</EngineConfigType><EngineEnabled>true</EngineEnabled><DefaultReadTimeout>2000</DefaultReadTimeout>" &
            "<ListenPort>" & Port + 5 & "</ListenPort><Discoverable>false</Discoverable></IxnoNorEnetConfig>" &
            "<IxnoNorSerialConfig><ScriptPath>" & eng & "/Serial/Scripts</ScriptPath><DownloadPath>" & eng & "/Serial/Downloads</DownloadPath><EventPath>" & eng & "/Serial/Events</EventPath>" &
            "<AutoAnsPath>" & eng & "/Serial/AutoAns</AutoAnsPath><ModemScriptPath>" & eng & "/Serial/ModemScripts</ModemScriptPath>" &
            "<EngineName>Serial</EngineName><EngineConfigType>Serial</EngineConfigType><EngineEnabled>false</EngineEnabled></IxnoNorSerialConfig>" &
            "</EngineConfigurations></GalveLorConfig>" & vbLf)

        service = Run("mono-service", "--no-daemon -l:" & Path.Combine(Dir, "svc.lock") & " -d:" & Dir & " GalveLor.exe")
        StartHost()
        Assert.True(WaitFor(Function() Listening(Port) And Listening(Port + 5), 60), "service not up:" & vbLf & Log)
        ' The -noservice switch of the program: ServiceController cannot see services here.
        General.CheckAEServiceRunning = False
    End Sub

    Public ReadOnly Property Log As String
        Get
            SyncLock output
                Return output.ToString
            End SyncLock
        End Get
    End Property

    Private Function Run(file As String, args As String) As Process
        Dim psi As New ProcessStartInfo(file, args) With {.WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Dir, "registry")
        Dim p = Process.Start(psi)
        Dim keep As DataReceivedEventHandler = Sub(s, e)
                                                   If e.Data IsNot Nothing Then SyncLock output : output.AppendLine(e.Data) : End SyncLock
                                               End Sub
        AddHandler p.OutputDataReceived, keep
        AddHandler p.ErrorDataReceived, keep
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    Public Sub StartHost()
        host = Run("python3", Path.Combine(Bin, "..", "stubs", "PayrollHost", "payroll_host.py") & " " & Port + 3 & " " & HostDir)
        Assert.True(WaitFor(Function() Listening(Port + 3), 20), "payroll host not up:" & vbLf & Log)
    End Sub

    Public Sub StopHost()
        Kill(host)
    End Sub

    ''' <summary>
    ''' (Re)connects the stand-in clock of that name to the Ethernet engine; it sends the punches
    ''' ('|' stands for RS) once identified, and stays connected. Returns once the engine has
    ''' acknowledged them all.
    ''' </summary>
    Public Sub Clock(name As String, ParamArray punches As String())
        If clocks.ContainsKey(name) Then Kill(clocks(name))
        Dim mark = Guid.NewGuid.ToString("N")
        SyncLock output : output.AppendLine(mark) : End SyncLock
        ' Keep-alives further apart than the 5 s of quiet that ends a script's data input task.
        clocks(name) = Run("mono", """" & Path.Combine(Bin, "TimeClock.exe") & """ enet port=" & Port + 5 & " name=" & name & " serial=SN-" & name &
                           " ""os=OS version V3.6Ct4"" product=6112R3 aux=PROX mac=0011223344" & (&H70 + clocks.Count).ToString("X2") & " tz=UTC keepalive=10" &
                           String.Concat(punches.Select(Function(p) " ""live=" & p & """")))
        Dim since = Function() Log.Substring(Log.IndexOf(mark))
        Assert.True(WaitFor(Function() since().Contains("TZR00<1E>UTC") And
                            Text.RegularExpressions.Regex.Matches(since(), "punch acknowledged").Count = punches.Length, 90), "clock " & name & " not done:" & vbLf & Log)
    End Sub

    ''' <summary>What the payroll host received, each upload by its confirmation number.</summary>
    Public Function Received() As Dictionary(Of String, String)
        Dim d = Path.Combine(HostDir, "received")
        If Not Directory.Exists(d) Then Return New Dictionary(Of String, String)
        Return Directory.GetFiles(d).ToDictionary(Function(f) Path.GetFileName(f).Split("_"c)(0), Function(f) File.ReadAllText(f))
    End Function

    Public Shared Function Listening(p As Integer) As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", p)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Shared Function WaitFor(cond As Func(Of Boolean), seconds As Integer) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < deadline
            If cond() Then Return True
            Threading.Thread.Sleep(250)
        End While
        Return cond()
    End Function

    Private Shared Sub Kill(p As Process)
        If p IsNot Nothing AndAlso Not p.HasExited Then
            p.Kill()
            p.WaitForExit(10000)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each c In clocks.Values
            Kill(c)
        Next
        Kill(host)
        ' SIGTERM lets mono-service stop the service (OnStop); kill it if it does not go.
        Process.Start("kill", "-TERM " & service.Id).WaitForExit()
        If Not service.WaitForExit(30000) Then Kill(service)
        Directory.Delete(Dir, True)
    End Sub
End Class

<CollectionDefinition("Payroll stage")>
Public Class PayrollStageCollection
    Implements ICollectionFixture(Of PayrollStage)
End Class
