' Runs the scheduled collector, ComMgr.exe, as a separate Mono process in the stage folder and
' checks what it leaves behind. That means the log text it appended, the uploads the payroll host
' holds by confirmation number, where the clock's data and the outgoing punch file end up, and the
' comm-error flag file. Each test first sets the clock's punches through the stage, because a run
' collects whatever the engine holds. The constructor builds the clock database once for the stage
' folder with the program's own code.
Imports System.Data.SQLite

''' <summary>
''' The scheduled collect-and-send: ComMgr.exe -noservice run in the stage's program folder, as the
''' Task Scheduler starts it, with the clock database holding the Ethernet clock DOCK1.
''' </summary>
<Collection("Payroll stage")>
Public Class ComMgrTests
    Private ReadOnly stage As PayrollStage
    Private ReadOnly flagFile, logFile, firmwareFlag As String

    Public Sub New(s As PayrollStage)
        stage = s
        flagFile = Path.Combine(stage.Dir, "schedCommErrNotify.flag")
        logFile = Path.Combine(stage.Dir, "TCM.log")
        firmwareFlag = Path.Combine(stage.Dir, "UpdatingFirmware.txt")
        Dim db = Path.Combine(stage.Dir, "IXVINOR.db3")
        ' Built only when absent; the stage folder lasts for the whole collection, so later tests
        ' reuse the first test's database.
        If Not File.Exists(db) Then
            ' The program's own database, made as IXVINOR makes it, then placed in the stage.
            ProgramFolder.Reset()
            ProgramFolder.AddClock("DOCK1", "Dock", 4, 3, "")
            ' Copied before Clean, which deletes the source database.
            File.Copy(General.GetDBSource(), db)
            ProgramFolder.Clean()
        End If
    End Sub

    ''' <summary>Runs ComMgr to its end and returns the log lines it wrote.</summary>
    Private Function RunComMgr() As String
        ' Log length before the run, or 0 when there is no log, so that only this run's text is
        ' returned.
        Dim before = If(File.Exists(logFile), File.ReadAllText(logFile).Length, 0)
        Dim psi As New ProcessStartInfo("mono", "ComMgr.exe -noservice") With {.WorkingDirectory = stage.Dir, .UseShellExecute = False}
        ' UseShellExecute is off so that this variable can be set; it lets Mono resolve the
        ' program's Windows-style paths, with backslashes and any letter case.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(psi)
            ' Waits up to 180000 ms, three minutes; asserting the exit makes a hung run fail
            ' instead of blocking.
            Assert.True(p.WaitForExit(180000), "ComMgr did not end")
        End Using
        Return File.ReadAllText(logFile).Substring(before)
    End Function

    <Fact>
    Public Sub ARun_SendsThePunchesTheClockSent_ArchivesThem_AndClearsTheCommErrorFlag()
        stage.Clock("DOCK1", "PN00 240305083000|IN   K0123456789|**SC**", "PN00 240305170000|OUT  K0123456789|**SC**")
        File.WriteAllText(flagFile, "")
        Dim sentBefore = stage.Received.Count

        Dim log = RunComMgr()

        ' An empty match fails the next assertion, with the log as its message.
        Dim conf = Text.RegularExpressions.Regex.Match(log, "Punch transmit successful. Confirmation number = (\d+)").Groups(1).Value
        Assert.True(stage.Received.ContainsKey(conf), log)
        Assert.Equal(sentBefore + 1, stage.Received.Count)
        ' Exactly the header and the two punches, in time order.
        Assert.Equal("PUNCHTIME,DCTADDRESS,BADGE,TIMEPUNCHCODE,DEFINEDFIELD11,DEFINEDFIELD16,DEFINEDFIELD17" & Environment.NewLine &
                     "03/05/2024 08:30:00,DOCK1,123456789,SC,,," & Environment.NewLine & "03/05/2024 17:00:00,DOCK1,123456789,SC,,," & Environment.NewLine, stage.Received(conf))
        ' The clock's data file went through Files\RawPunch to the archive, the sent file too.
        Assert.Empty(Directory.GetFiles(stage.DataDir, "DOCK1*"))
        Assert.Empty(Directory.GetFiles(Path.Combine(stage.Dir, "Files", "RawPunch")))
        Assert.Contains(Directory.GetFiles(Path.Combine(stage.Dir, "Files", "archive", "RawPunch")), Function(f) Path.GetFileName(f) Like "ADP*_DOCK1_*.dat")
        Assert.Contains(Directory.GetFiles(Path.Combine(stage.Dir, "Files", "archive", "ToPRIRORIO")), Function(f) Path.GetFileName(f) Like "ADP*_punch.adp")
        Assert.False(File.Exists(Path.Combine(stage.Dir, "Files", "ToADP", "punch.adp")))
        Assert.False(File.Exists(flagFile))
    End Sub

    <Fact>
    Public Sub ARunWithoutPunches_SaysSo_AndClearsTheFlag()
        stage.Clock("DOCK1")
        File.WriteAllText(flagFile, "")
        Dim sentBefore = stage.Received.Count

        Assert.Contains("Collection complete. No punches found.", RunComMgr())
        Assert.Equal(sentBefore, stage.Received.Count)
        Assert.False(File.Exists(flagFile))
    End Sub

    <Fact>
    Public Sub WhenThePayrollHostIsDown_TheErrorIsLogged_TheFlagRaised_AndThePunchesKeptForTheNextRun()
        stage.Clock("DOCK1", "PN00 240306090000|IN   K0123456789|**SC**")
        ' Deleted so the flag checked below can only come from this run.
        If File.Exists(flagFile) Then File.Delete(flagFile)
        stage.StopHost()
        Try
            Dim log = RunComMgr()
            Assert.Contains("FileUP transfer failed.", log)
            Assert.Contains("Error on Punch Transmit, check log.", log)
            Assert.True(File.Exists(flagFile))
            ' The unsent punch stays in the outgoing punch file under Files.
            Assert.Contains("03/06/2024 09:00:00,DOCK1,123456789,SC,,,", File.ReadAllText(Path.Combine(stage.Dir, "Files", "ToADP", "punch.adp")))
        Finally
            stage.StartHost()
        End Try
        ' The next run sends what the failed one kept.
        Dim conf = Text.RegularExpressions.Regex.Match(RunComMgr(), "Confirmation number = (\d+)").Groups(1).Value
        Assert.Contains("03/06/2024 09:00:00,DOCK1,123456789,SC,,,", stage.Received(conf))
        Assert.False(File.Exists(flagFile))
    End Sub

    <Fact>
    Public Sub DuringAFirmwareUpdate_ARunDoesNothing()
        ' The firmware marker makes the run exit at once, so the flag and the data file placed by
        ' hand must both be left as they were.
        File.WriteAllText(firmwareFlag, "")
        File.WriteAllText(flagFile, "")
        File.WriteAllText(Path.Combine(stage.DataDir, "DOCK1_01Mar24.dat"), "\A!" & ChrW(&H1D) & "PN00 240301080000" & ChrW(&H1E) & "IN   K0123456789" & ChrW(&H1E) & "**SC**" & ChrW(&H1E) & vbCrLf)
        Try
            Dim log = RunComMgr()
            Assert.Contains("Collection called during firmware update. Exiting with no action.", log)
            Assert.DoesNotContain("COLLECTION STARTED", log)
            Assert.True(File.Exists(flagFile))
            Assert.True(File.Exists(Path.Combine(stage.DataDir, "DOCK1_01Mar24.dat")))
        Finally
            ' Removed even on failure, so other tests in the collection run normally.
            File.Delete(firmwareFlag)
            File.Delete(Path.Combine(stage.DataDir, "DOCK1_01Mar24.dat"))
        End Try
    End Sub
End Class
