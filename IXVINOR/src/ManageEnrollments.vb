Option Compare Text

Imports System.IO
Imports System.Data.SQLite

''' <summary>
''' The master enrollment database of the biometric clocks: one row per badge seen at a
''' biometric clock, with whether the badge may also punch by PIN and whether it is to be deleted
''' from the clocks. Pending marks rows whose change the clocks have not been sent yet.
''' </summary>
Public Module ManageEnrollments

    Public enrollmentDBPath As String = Application.StartupPath & "\Enrollments.db3"

    ''' <summary>
    ''' The text a ticked AllowPINEntry or DeleteBadge column holds.
    ''' </summary>
    Public ReadOnly checked As Boolean = True

    Public calledFromCollectingPunches As Boolean = False
    Public inManageEnrollments As Boolean = False

    ''' <summary>
    ''' Biometric clocks added or upgraded since their last setup download; they get every
    ''' enrollment, not only the pending ones.
    ''' </summary>
    Public listNewClocks As New List(Of Clock)

    ' Download record of one badge: tag, badge, PIN allowed (1/0), delete (1/0), with fingerprints (1/0).
    Private Const enrollmentRecord As String = "L10C00"

    Public Sub logEnrollMessage(ByVal msg As String)
        debugWTL(DebugLevels.Critical, "Enrollment: " & msg)
    End Sub

    Private Function OpenEnrollmentDB() As SQLiteConnection
        Dim con As New SQLiteConnection("Data Source=" & enrollmentDBPath)
        con.Open()
        Using cmd As SQLiteCommand = con.CreateCommand
            cmd.CommandText = "CREATE TABLE IF NOT EXISTS Enrollments(BadgeID TEXT PRIMARY KEY, ClockID TEXT, AllowPINEntry TEXT, DeleteBadge TEXT, Pending INTEGER)"
            cmd.ExecuteNonQuery()
        End Using
        Return con
    End Function

    ''' <summary>
    ''' Adds to the master database every badge found in the punch data the engines hold for the
    ''' biometric clocks. The IDs of the clocks whose data folder could not be read go into
    ''' failedClockIDs. Returns 0, or -1 when the database could not be built.
    ''' </summary>
    Public Function buildMasterEnrollmentDB(ByVal failedClockIDs As ArrayList) As Integer
        Const cardLoc As Integer = 29
        Const cardLen As Integer = 9
        Try
            GetClockDBList()
            Using con As SQLiteConnection = OpenEnrollmentDB()
                For i As Integer = 0 To ClockDBList.Count - 1
                    If ClockDBBiometrics(i) = NOBIOMETRICS Then Continue For
                    Dim clk As New Clock
                    clk.ClockID = ClockDBList(i)
                    GetClockDBRecord(clk)
                    Dim dataDir As String = If(clk.CommType = "E", My.Settings.AEEDataPath, My.Settings.AESPunchData)
                    If String.IsNullOrEmpty(dataDir) OrElse Not Directory.Exists(dataDir) Then
                        logEnrollMessage("No data folder for clock " & clk.ClockID)
                        failedClockIDs.Add(clk.ClockID)
                        Continue For
                    End If
                    For Each datFile As String In Directory.GetFiles(dataDir, "*.dat")
                        If ClockIDFromFileName(datFile) <> clk.ClockID Then Continue For
                        For Each line As String In File.ReadAllLines(datFile)
                            If Not line.Contains("PN00") Or line.Length < cardLoc + cardLen Then Continue For
                            Using cmd As SQLiteCommand = con.CreateCommand
                                cmd.CommandText = "INSERT OR IGNORE INTO Enrollments(BadgeID, ClockID, AllowPINEntry, DeleteBadge, Pending) VALUES (@BadgeID, @ClockID, @AllowPINEntry, @DeleteBadge, 1)"
                                cmd.Parameters.AddWithValue("@BadgeID", line.Substring(cardLoc, cardLen).Trim)
                                cmd.Parameters.AddWithValue("@ClockID", clk.ClockID)
                                cmd.Parameters.AddWithValue("@AllowPINEntry", (clk.PinEntry <> 0).ToString)
                                cmd.Parameters.AddWithValue("@DeleteBadge", False.ToString)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                    Next
                Next
            End Using
            Return 0
        Catch ex As Exception
            logEnrollMessage("buildMasterEnrollmentDB: " & ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' True when the clocks need an enrollment update: badges with pending changes (their IDs go
    ''' into pendingBadgeIDs) or new biometric clocks. bShow lists them in a message.
    ''' </summary>
    Public Function FPUpdatesNeeded(ByVal pendingBadgeIDs As ArrayList, ByVal bShow As Boolean) As Boolean
        Try
            If File.Exists(enrollmentDBPath) Then
                Using con As SQLiteConnection = OpenEnrollmentDB()
                    Using cmd As SQLiteCommand = con.CreateCommand
                        cmd.CommandText = "SELECT BadgeID FROM Enrollments WHERE Pending <> 0 ORDER BY BadgeID"
                        Using reader As SQLiteDataReader = cmd.ExecuteReader
                            While reader.Read
                                pendingBadgeIDs.Add(reader("BadgeID").ToString)
                            End While
                        End Using
                    End Using
                End Using
            End If
            Dim needed As Boolean = pendingBadgeIDs.Count > 0 Or listNewClocks.Count > 0
            If needed And bShow Then
                MessageBox.Show("Enrollment updates are waiting for " & pendingBadgeIDs.Count & " badge(s) and " & listNewClocks.Count & " new clock(s).", "Manage Enrollments")
            End If
            Return needed
        Catch ex As Exception
            logEnrollMessage("FPUpdatesNeeded: " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends the enrollment records for the clock to its setup download dldFile: the pending
    ''' badges, or all badges for a new clock or with bForce. vFilesAndFP also asks for the
    ''' fingerprint templates. Returns 0 or -1.
    ''' </summary>
    Public Function SetupDldEnrollmentsUpdates(ByVal dldFile As String, ByVal clockName As String, ByVal setupType As enrollmentUpdateType, ByVal bForce As Boolean) As Integer
        Try
            Dim clk As New Clock
            GetClock(clockName, "Name", clk)
            Dim newClock As Integer = listNewClocks.FindIndex(Function(c) c.ClockName = clockName)
            Dim allBadges As Boolean = bForce Or newClock >= 0
            Dim withFP As String = If(setupType = enrollmentUpdateType.vFilesAndFP, "1", "0")

            Using con As SQLiteConnection = OpenEnrollmentDB()
                Using sw As New StreamWriter(dldFile, True)
                    Using cmd As SQLiteCommand = con.CreateCommand
                        cmd.CommandText = "SELECT BadgeID, AllowPINEntry, DeleteBadge FROM Enrollments" & If(allBadges, "", " WHERE Pending <> 0") & " ORDER BY BadgeID"
                        Using reader As SQLiteDataReader = cmd.ExecuteReader
                            While reader.Read
                                sw.Write(enrollmentRecord & RS & reader("BadgeID").ToString & RS &
                                         If(reader("AllowPINEntry").ToString = checked.ToString, "1", "0") & RS &
                                         If(reader("DeleteBadge").ToString = checked.ToString, "1", "0") & RS & withFP & vbCrLf)
                            End While
                        End Using
                    End Using
                End Using
            End Using
            If newClock >= 0 Then listNewClocks.RemoveAt(newClock)
            logEnrollMessage("Enrollment updates added to " & dldFile & " for clock " & clockName)
            Return 0
        Catch ex As Exception
            logEnrollMessage("SetupDldEnrollmentsUpdates: " & ex.ToString)
            SetError(-1, "Unable to add the enrollment updates for clock " & clockName & ".")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Once every biometric clock has been sent the pending changes: deleted badges leave the
    ''' database and no change is pending any more.
    ''' </summary>
    Public Sub ClearPendingEnrollments()
        Using con As SQLiteConnection = OpenEnrollmentDB()
            Using cmd As SQLiteCommand = con.CreateCommand
                cmd.CommandText = "DELETE FROM Enrollments WHERE DeleteBadge = @checked"
                cmd.Parameters.AddWithValue("@checked", checked.ToString)
                cmd.ExecuteNonQuery()
                cmd.CommandText = "UPDATE Enrollments SET Pending = 0"
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
