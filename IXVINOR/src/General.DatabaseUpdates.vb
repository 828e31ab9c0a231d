' Stores and edits clock and schedule rows in a local SQLite database, and finds a clock by
' looking an identifier up in module-level lists. Each write opens its own connection from
' connString, calls backupDB first, and returns the affected row count or -1 on failure, usually
' after logging and showing a dialog. Adding a clock is a chain: the row is inserted, an optional
' firmware check runs, and DeleteDBRecord removes the row again if the check fails. Only
' UpdateClockDBRecord runs inside a transaction. GetClock depends on the ID list and the name or
' serial lists sharing index positions. Option Compare Text makes every String = comparison here
' ignore case.
Option Compare Text

Imports PRIRORIO.TCMSetup.Registry
Imports IXVINOR.cServiceUtils
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.IO
Imports System.ServiceProcess
Imports System.Reflection
Imports Microsoft.Win32.TaskScheduler

Partial Public Module General

    '******************************
    ' Timeclock Peripherals
    '******************************

    '*****************************
    ' MODULE GLOBALS
    '*****************************

    ''' <summary>
    ''' Returns -1 for an unknown type or any exception, 1 when the ID is found but GetClockDBRecord
    ''' fails, and 0 otherwise. A miss also returns 0 and leaves clock untouched, so callers must
    ''' check clock itself to tell a miss from a hit. Under Option Compare Text, identifier matching
    ''' ignores case.
    ''' </summary>
    Public Function GetClock(ByRef identifier As String, ByRef type As String, ByRef clock As Clock) As Integer
        ' The New list is replaced by one of the module lists below. Since List is a reference
        ' type, idList then points at that list and nothing is copied.
        Dim idList As New List(Of String)
        ' After the loop, ix holds the zero-based position of the first match. An identifier equal
        ' to the third entry leaves ix = 2.
        Dim ix As Integer = 0
        Try
            ' Under Option Compare Text these type tests ignore case, so "clockid" also selects
            ' ClockDBList.
            If type = "ClockID" Then
                idList = ClockDBList
            ElseIf type = "Name" Then
                idList = ClockDBName
            ElseIf type = strSerialEngineName Then
                idList = ClockDBSerial
            ElseIf type = "NameAllClocks" Then
                idList = ClockDbNameAllClocks
            Else

                ' An unrecognised type returns -1 quietly, with none of the dialog or logging the
                ' exception path gives.
                Return -1
            End If

            Dim blnFound As Boolean = False
            ' A list that was never filled is Nothing, and this loop then throws. The handler
            ' below turns that into -1 with a dialog.
            For Each clck As String In idList
                ' The loop stops at the first match, so a duplicate later in the list is never
                ' reached and its position is never used.
                If identifier = clck Then
                    blnFound = True
                    Exit For
                End If
                ' ix advances only on a mismatch, so it stays on the matching entry when the loop
                ' exits.
                ix += 1
            Next
            ' A miss returns here before clock.ClockID is written.
            If blnFound = False Then Return 0
            ' Equals is an ordinal, case-sensitive match, while the checks above use Option
            ' Compare Text. Callers must pass exactly "NameAllClocks" so that both tests choose
            ' the same pair of lists.
            If (type.Equals("NameAllClocks")) Then
                ' A match in ClockDbNameAllClocks is mapped through the parallel
                ' ClockDBListAllClocks, not ClockDBList.
                clock.ClockID = ClockDBListAllClocks(ix)
            Else
                ' The index comes from whichever list matched. A name or serial at position 3
                ' yields ClockDBList(3), so a shorter or reordered ID list returns the wrong clock
                ' or throws.
                clock.ClockID = ClockDBList.Item(ix)
            End If
            ' GetClockDBRecord loads the rest of the record from ClockID. Because clock is ByRef,
            ' the caller sees the new ClockID even when that load fails and 1 is returned.
            If GetClockDBRecord(clock) = False Then Return 1
            Return 0
        Catch ex As Exception
            ' The dialog appears for any exception, including a list that is Nothing, and the full
            ' exception is logged at the Errors level.
            MessageBox.Show("Error getting clock from DB")
            debugWTL(DebugLevels.Errors, ex.ToString)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the rows inserted, or -1 after a database error, another exception, or a failed
    ''' firmware check. Passing bCheckFirmware = False skips the check and keeps the row.
    ''' </summary>
    Public Function AddNewClockDBRecord(ByVal newclock As Clock, Optional bSilent As Boolean = False, Optional bCheckFirmware As Boolean = True) As Integer
        Dim result As Integer
        Dim errcode As SQLiteErrorCode = 0
        Dim m_dbConnection As SQLiteConnection
        Dim sql As String
        ' The name is kept before any database or firmware work runs, so it can be restored onto
        ' newclock after the insert.
        Dim strName As String = newclock.ClockName

        Try
            ' A backup is taken before every write. The update and delete functions below follow
            ' the same order.
            backupDB()
            result = 0

            m_dbConnection = New SQLiteConnection
            Using (m_dbConnection)
                ' connString is appended directly after "Data Source=", so it has to be a bare
                ' database path.
                m_dbConnection.ConnectionString = "Data Source=" & connString
                m_dbConnection.Open()
                ' Insert values into table
                Using command As SQLiteCommand = m_dbConnection.CreateCommand
                    ' Text fields are bound as parameters, while numeric and flag fields go into
                    ' the SQL as their string form. The 34 columns and 34 values must stay in the
                    ' same order. The four cloud columns are not listed, so a new row leaves them
                    ' NULL. ClockID is the primary key in the schema createDB makes, so inserting
                    ' an existing ClockID raises a SQLiteException and goes to the first handler.
                    command.CommandText = "Insert into Clocks (ClockID, ClockName, ClockSerial, CustomerNo," &
                        "CommType, IP, MacAddr, PortNo, PhoneNo, WelcomeMessage, TimeFormat, DateFormat, LunchKey, " &
                        "TransfersKey, TransfersDept, TransfersJob, TipsAndGR, TipsOnly, TipsPlusGR, CurrencySymbol, " &
                        "ProximityCardFile, Biometrics, BarcodeString, FirmwareFile, LastPunch, Enrollment, DeptLength, " &
                        "JobLength, TimeZone, Password, PinEntry, RepunchInterval, TerminalInfo, EnableHostSearch " &
                        ") values (@ClockID,@ClockName,@ClockSerial," &
                        "@CustomerNo,@CommType,@IP,@MacAddr,@PortNo,@PhoneNo,@WelcomeMessage," &
                        newclock.TimeFormat & "," & newclock.DateFormat & "," & newclock.LunchKey & "," & newclock.TransfersKey &
                        "," & newclock.TransfersDept & "," & newclock.TransfersJob & "," & newclock.TipsAndGR & "," & newclock.TipsOnly &
                        "," & newclock.TipsPlusGR & ",@CurrencySymbol,@ProximityCardFile," & newclock.Biometrics &
                        ",@BarcodeString" & ",@FirmwareFile," & newclock.LastPunch & "," & newclock.Enrollment &
                        "," & newclock.DeptLength & "," & newclock.JobLength & ",@TimeZone,@Password," & newclock.PinEntry & "," & newclock.RepunchInterval & ",@TerminalInfo," &
                        newclock.HostSearchEnabled & ")"
                    ' A null string property is stored as an empty string, not NULL. The same
                    ' applies to every parameter here.
                    command.Parameters.AddWithValue("@ClockID", If(newclock.ClockID, ""))
                    command.Parameters.AddWithValue("@ClockName", If(newclock.ClockName, ""))
                    command.Parameters.AddWithValue("@ClockSerial", If(newclock.ClockSerial, ""))
                    command.Parameters.AddWithValue("@CustomerNo", If(newclock.CustomerNo, ""))
                    command.Parameters.AddWithValue("@CommType", If(newclock.CommType, ""))
                    command.Parameters.AddWithValue("@IP", If(newclock.IP, ""))
                    command.Parameters.AddWithValue("@MacAddr", If(newclock.MacAddr, ""))
                    command.Parameters.AddWithValue("@PortNo", If(newclock.PortNo, ""))
                    command.Parameters.AddWithValue("@PhoneNo", If(newclock.PhoneNo, ""))
                    command.Parameters.AddWithValue("@WelcomeMessage", If(newclock.WelcomeMessage, ""))
                    command.Parameters.AddWithValue("@CurrencySymbol", If(newclock.CurrencySymbol, ""))
                    command.Parameters.AddWithValue("@ProximityCardFile", If(newclock.ProximityCardFile, ""))
                    command.Parameters.AddWithValue("@BarcodeString", If(newclock.BarcodeString, ""))
                    command.Parameters.AddWithValue("@FirmwareFile", If(newclock.FirmwareFile, ""))
                    command.Parameters.AddWithValue("@TimeZone", If(newclock.TimeZone, ""))
                    command.Parameters.AddWithValue("@Password", If(newclock.Password, ""))
                    command.Parameters.AddWithValue("@TerminalInfo", If(newclock.TerminalInfo, ""))

                    ' For a single-row insert the count is 1, and that becomes the function's
                    ' result on success.
                    result = command.ExecuteNonQuery()
                End Using
            End Using
            ' This puts back the name captured on entry, so the firmware check and the messages
            ' below use the name the caller supplied.
            newclock.ClockName = strName
            'Some clocks don't get a firmware check, mobile clocks, etc.
            Dim ret As Integer
            ' The check runs after both Using blocks, so the connection is already closed when the
            ' firmware work starts.
            If bCheckFirmware Then
                ret = RunCheckForFirmwareUpdate(newclock, False)
            Else
                ret = 3
            End If

            ' Only 2 (firmware updated) and 3 (check skipped) keep the new row. Any other result
            ' deletes it by ClockID, so the insert has to happen before the check.
            If ret <> 2 And ret <> 3 Then
                ' bSilent covers only the outcome messages. The exception handlers below still
                ' show dialogs.
                If Not bSilent Then
                    ' LastErrorMessage is module state. When it is set, it replaces the generic
                    ' firmware message in the failure dialog.
                    If String.IsNullOrEmpty(LastErrorMessage) Then
                        MessageBox.Show("ERROR: Unable to update clock '" & newclock.ClockName & "' firmware. Cannot add clock.", "Add New Clock", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        MessageBox.Show(LastErrorMessage & vbCrLf & "Cannot add clock.", "Add New Clock", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
                ' This undoes the insert with a separate delete, not a transaction, and
                ' DeleteDBRecord takes its own backup first.
                DeleteDBRecord(newclock)
                ' The caller sees -1 here even though the insert itself succeeded.
                result = -1
            ElseIf ret = 2 Then
                ' Code 2 means firmware was updated. The row stays, and result keeps the insert
                ' count.
                If Not bSilent Then MessageBox.Show("Successfully updated clock '" & newclock.ClockName & "' firmware." & vbCrLf & vbCrLf & "Please run Timeclock Setup to set up the clock.", "Add New Clock")
            Else
                ' This branch is reached only for 3, which is also what a skipped check produces.
                If Not bSilent Then MessageBox.Show("Clock successfully added." & vbCrLf & "Please run Timeclock Setup to set up the clock.", "Add New Clock")
            End If
            ' On success this is the number of inserted rows from ExecuteNonQuery, normally 1.
            Return result
        Catch ex As SQLiteException
            ' SQLite failures report the clock name, while the general handler below gives only a
            ' fixed message. Both return -1.
            debugWTL(DebugLevels.Critical, ex.ToString)
            MessageBox.Show("Database error: Unable to add clock " & newclock.ClockName & vbCrLf & "See log file", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            result = -1
            Return result
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
            MessageBox.Show("Clock Insert exception. See log file", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            result = -1
            Return result
        End Try

    End Function

    ''' <summary>
    ''' Returns the rows inserted or -1. ScheduleName is the primary key in createDB's schema, so
    ''' adding a name that already exists fails with -1.
    ''' </summary>
    Public Function AddNewScheduleDBRecord(ByVal newschedule As Schedule) As Integer
        Dim result As Integer
        Dim errcode As SQLiteErrorCode = 0
        Dim m_dbConnection As SQLiteConnection
        Try
            ' backupDB's return value is not checked, so the insert goes ahead whether or not the
            ' archive copy was made. Every write here follows the same pattern.
            backupDB()
            result = 0

            m_dbConnection = New SQLiteConnection
            Using (m_dbConnection)
                m_dbConnection.ConnectionString = "Data Source=" & connString
                m_dbConnection.Open()
                ' Insert values into table
                Using command As SQLiteCommand = m_dbConnection.CreateCommand
                    ' The 15 columns line up with 4 bound text values followed by 11 numeric
                    ' values written into the SQL text in the same order.
                    command.CommandText = "Insert into Schedules (ScheduleName, ScheduleType, ScheduleTime, ScheduleDate," &
                    "DowM, DowT, DowW, DowTh, DowF, DowSa, DowSu, EveryDay, WeekDays, DayInterval, WeekInterval) values (" &
                    "@ScheduleName,@ScheduleType,@ScheduleTime,@ScheduleDate," &
                    newschedule.DowM & "," & newschedule.DowT & "," & newschedule.DowW & "," & newschedule.DowTh & "," & newschedule.DowF & "," &
                    newschedule.DowSa & "," & newschedule.DowSu & "," & newschedule.EveryDay & "," & newschedule.WeekDays & "," & newschedule.DayInterval & "," &
                    newschedule.WeekInterval & ")"
                    ' A null text property is stored as an empty string, so a later lookup by name
                    ' must use "" rather than NULL.
                    command.Parameters.AddWithValue("@ScheduleName", If(newschedule.ScheduleName, ""))
                    command.Parameters.AddWithValue("@ScheduleType", If(newschedule.ScheduleType, ""))
                    command.Parameters.AddWithValue("@ScheduleTime", If(newschedule.ScheduleTime, ""))
                    command.Parameters.AddWithValue("@ScheduleDate", If(newschedule.ScheduleDate, ""))

                    result = command.ExecuteNonQuery()
                End Using
            End Using
            Return result
        Catch ex As SQLiteException
            ' A duplicate name or other SQLite failure is only logged and shows no dialog. Other
            ' exceptions do show one.
            debugWTL(DebugLevels.Critical, ex.ToString)
            result = -1
            Return result
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
            MessageBox.Show("Schedule Insert exception")
            result = -1
            Return result
        End Try

    End Function

    ''' <summary>
    ''' Only the last character is tested, so "zz0" returns 1. An empty string leaves strChar as
    ''' Chr(0) and returns 0. Nothing passed in throws at str.Length, because that call sits outside
    ''' any handler.
    ''' </summary>
    Public Function CheckHex(ByVal str As String) As Integer

        ' Chr(0) is the default Char, and it is not one of the listed digits.
        Dim strChar As Char
        Dim numChar As Integer = str.Length
        If numChar > 0 Then
            strChar = str(numChar - 1)
        End If
        ' Returns 1 when the last character is a hex digit in either case, otherwise 0.
        Select Case strChar
            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "a", "b", "c", "d", "e", "f", "A", "B", "C", "D", "E", "F"
                Return 1
            Case Else
                Return 0
        End Select
    End Function


#Region "Update and Delete"

    ''' <summary>
    ''' Rewrites every column except ClockID on the row whose ClockID matches. Returns the rows
    ''' changed, or -1.
    ''' </summary>
    Public Function UpdateClockDBRecord(ByRef clock As Clock) As Integer
        Dim result As Integer = 0
        Dim errcode As SQLiteErrorCode = 0
        Dim m_dbConnection As SQLiteConnection
        Dim transaction As SQLiteTransaction
        Dim sql As String

        Try

            ' As with the inserts, a failed backup does not stop the update.
            backupDB()
            result = 0

            ' Here the connection string goes through the constructor. The other functions set
            ' ConnectionString after New, and both forms open the same file.
            m_dbConnection = New SQLiteConnection("Data Source=" & connString)
            Using (m_dbConnection)
                m_dbConnection.Open()
                'Begin transaction

                transaction = m_dbConnection.BeginTransaction()

                ' If anything throws before Commit, disposing the transaction rolls the update
                ' back. This keeps a half-applied update from being stored.
                Using (transaction)
                    Using cmd As SQLiteCommand = m_dbConnection.CreateCommand
                        ' Unlike the insert, this also writes the four cloud columns. A clock
                        ' whose cloud properties are Nothing turns any NULLs left by the insert
                        ' into empty strings.
                        cmd.CommandText = "UPDATE Clocks SET ClockName = @ClockName,ClockSerial = @ClockSerial,CustomerNo = @CustomerNo,CommType = @CommType" &
                        ",IP = @IP,MacAddr = " &
                        "@MacAddr,PortNo = @PortNo" &
                        ",PhoneNo = @PhoneNo,WelcomeMessage = @WelcomeMessage,TimeFormat = " & clock.TimeFormat & ",DateFormat = " & clock.DateFormat & ",LunchKey = " & clock.LunchKey & ",TransfersKey = " & clock.TransfersKey &
                        ",TransfersDept = " & clock.TransfersDept & ",TransfersJob = " & clock.TransfersJob & ",TipsAndGR = " & clock.TipsAndGR & ",TipsOnly = " & clock.TipsOnly & ",TipsPlusGR = " & clock.TipsPlusGR & ",CurrencySymbol = @CurrencySymbol,ProximityCardFile = @ProximityCardFile" &
                        ",Biometrics = " & clock.Biometrics & ",BarcodeString = @BarcodeString,FirmwareFile = @FirmwareFile,LastPunch = " & clock.LastPunch & "," &
                        "Enrollment = " & clock.Enrollment & ",DeptLength = " & clock.DeptLength & ",JobLength = " & clock.JobLength & ",TimeZone = @TimeZone,Password = @Password,PinEntry = " & clock.PinEntry &
                        ",RepunchInterval = " & clock.RepunchInterval & ",TerminalInfo = @TerminalInfo,EnableHostSearch = " & clock.HostSearchEnabled &
                        ",CloudMigrated = @CloudMigrated,CloudID = @CloudID,CloudRegCode = @CloudRegCode,CloudResponseMessage = @CloudResponseMessage " &
                        "WHERE ClockID = @ClockID"
                        cmd.Parameters.AddWithValue("@ClockName", If(clock.ClockName, ""))
                        cmd.Parameters.AddWithValue("@ClockSerial", If(clock.ClockSerial, ""))
                        cmd.Parameters.AddWithValue("@CustomerNo", If(clock.CustomerNo, ""))
                        cmd.Parameters.AddWithValue("@CommType", If(clock.CommType, ""))
                        cmd.Parameters.AddWithValue("@IP", If(clock.IP, ""))
                        cmd.Parameters.AddWithValue("@MacAddr", If(clock.MacAddr, ""))
                        cmd.Parameters.AddWithValue("@PortNo", If(clock.PortNo, ""))
                        cmd.Parameters.AddWithValue("@PhoneNo", If(clock.PhoneNo, ""))
                        cmd.Parameters.AddWithValue("@WelcomeMessage", If(clock.WelcomeMessage, ""))
                        cmd.Parameters.AddWithValue("@CurrencySymbol", If(clock.CurrencySymbol, ""))
                        cmd.Parameters.AddWithValue("@ProximityCardFile", If(clock.ProximityCardFile, ""))
                        cmd.Parameters.AddWithValue("@BarcodeString", If(clock.BarcodeString, ""))
                        cmd.Parameters.AddWithValue("@FirmwareFile", If(clock.FirmwareFile, ""))
                        cmd.Parameters.AddWithValue("@TimeZone", If(clock.TimeZone, ""))
                        cmd.Parameters.AddWithValue("@Password", If(clock.Password, ""))
                        cmd.Parameters.AddWithValue("@TerminalInfo", If(clock.TerminalInfo, ""))
                        cmd.Parameters.AddWithValue("@CloudMigrated", If(clock.CloudMigrated, ""))
                        cmd.Parameters.AddWithValue("@CloudID", If(clock.CloudID, ""))
                        cmd.Parameters.AddWithValue("@CloudRegCode", If(clock.CloudRegCode, ""))
                        cmd.Parameters.AddWithValue("@CloudResponseMessage", If(clock.CloudResponseMessage, ""))
                        ' ClockID appears only in the WHERE clause, so this function can never
                        ' change a clock's ID.
                        cmd.Parameters.AddWithValue("@ClockID", If(clock.ClockID, ""))
                        ' An unknown ClockID matches no row, so this returns 0 rather than -1.
                        result = cmd.ExecuteNonQuery()
                    End Using
                    ' Commit is reached only after ExecuteNonQuery returns. Any exception skips
                    ' it, and the Using block's disposal of the transaction undoes the change.
                    transaction.Commit()
                End Using
            End Using
            Return result
        Catch ex As SQLiteException
            ' SQLite errors show a dialog and are logged. Other exceptions are only logged. Both
            ' return -1.
            debugWTL(DebugLevels.Errors, ex.ToString)
            MessageBox.Show("Clock Update Error")
            Return -1
        Catch ex As Exception
            debugWTL(DebugLevels.Errors, ex.ToString)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' ScheduleName both sets the name and selects the row. A schedule given a new name matches no
    ''' row, so this returns 0 and nothing is renamed.
    ''' </summary>
    Public Function UpdateScheduleDBRecord(ByRef schedule As Schedule) As Integer
        Dim result As Integer = 0
        Dim errcode As SQLiteErrorCode = 0
        Dim m_dbConnection As SQLiteConnection

        Try
            ' The backup is taken before the update, so the archive holds the schedule's previous
            ' values.
            backupDB()
            result = 0
            m_dbConnection = New SQLiteConnection
            Using (m_dbConnection)
                m_dbConnection.ConnectionString = "Data Source=" & connString
                m_dbConnection.Open()
                Using cmd As SQLiteCommand = m_dbConnection.CreateCommand
                    ' SQLite table names ignore case, so "schedules" refers to the Schedules table
                    ' that createDB makes.
                    cmd.CommandText = "UPDATE schedules SET ScheduleName = @ScheduleName,ScheduleType = @ScheduleType,ScheduleTime = " &
                    "@ScheduleTime,ScheduleDate = @ScheduleDate" &
                    ",DowM = " & schedule.DowM & ",DowT = " & schedule.DowT &
                    ",DowW = " & schedule.DowW & ",DowTh = " & schedule.DowTh & ",DowF = " & schedule.DowF & ",DowSa = " & schedule.DowSa &
                    ",DowSu = " & schedule.DowSu & ",EveryDay = " & schedule.EveryDay & ",WeekDays = " & schedule.WeekDays & ",DayInterval = " & schedule.DayInterval &
                    ",WeekInterval = " & schedule.WeekInterval & " " &
                    "WHERE ScheduleName = @ScheduleName"
                    ' One @ScheduleName parameter serves both the SET and the WHERE, so the two
                    ' can never differ.
                    cmd.Parameters.AddWithValue("@ScheduleName", If(schedule.ScheduleName, ""))
                    cmd.Parameters.AddWithValue("@ScheduleType", If(schedule.ScheduleType, ""))
                    cmd.Parameters.AddWithValue("@ScheduleTime", If(schedule.ScheduleTime, ""))
                    cmd.Parameters.AddWithValue("@ScheduleDate", If(schedule.ScheduleDate, ""))

                    ' A name that is not in the table changes nothing and returns 0, not -1.
                    result = cmd.ExecuteNonQuery()
                End Using
            End Using
            Return result
        Catch ex As SQLiteException
            ' A SQLite failure here shows a dialog but is not written to the log. Other exceptions
            ' are logged without a dialog.
            MessageBox.Show("Schedule Update Exception")
            Return -1
        Catch ex As Exception
            debugWTL(DebugLevels.Errors, ex.ToString)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the number of rows deleted, which is 0 when the ClockID is absent, or -1 on error.
    ''' </summary>
    Public Function DeleteDBRecord(ByRef clock As Clock) As Integer
        ' The clock is passed ByRef, but only its ClockID is read.
        Dim result As Integer
        Dim errcode As SQLiteErrorCode = 0
        Dim m_dbConnection As SQLiteConnection

        Try
            ' When called as the rollback in AddNewClockDBRecord, this backup runs after the
            ' insert, so that archive copy still holds the new row.
            backupDB()
            result = 0
            m_dbConnection = New SQLiteConnection
            Using (m_dbConnection)
                m_dbConnection.ConnectionString = "Data Source=" & connString
                m_dbConnection.Open()
                Using command As SQLiteCommand = m_dbConnection.CreateCommand
                    ' With ClockID as the primary key in createDB's schema, at most one row is
                    ' removed.
                    command.CommandText = "DELETE FROM Clocks WHERE ClockID = @ClockID"
                    command.Parameters.AddWithValue("@ClockID", If(clock.ClockID, ""))
                    result = command.ExecuteNonQuery()
                End Using
            End Using
            Return result
        Catch ex As SQLiteException
            debugWTL(DebugLevels.Errors, ex.ToString)
            MessageBox.Show("Clock Delete Exception")
            result = -1
            Return result
        Catch ex As Exception
            debugWTL(DebugLevels.Errors, ex.ToString)
            MessageBox.Show("Clock Delete Exception")
            result = -1
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Deletes by ScheduleName alone. The other fields of schedule are ignored.
    ''' </summary>
    Public Function DeleteScheduleDBRecord(ByRef schedule As Schedule) As Integer
        Dim result As Integer
        Dim errcode As SQLiteErrorCode = 0
        Dim m_dbConnection As SQLiteConnection

        Try
            ' A failed backup is only logged inside backupDB, and the delete goes ahead.
            backupDB()
            result = 0
            m_dbConnection = New SQLiteConnection
            Using (m_dbConnection)
                m_dbConnection.ConnectionString = "Data Source=" & connString
                m_dbConnection.Open()
                Using command As SQLiteCommand = m_dbConnection.CreateCommand
                    ' The name comparison here is done by SQLite. Option Compare Text does not
                    ' apply inside the SQL.
                    command.CommandText = "DELETE FROM schedules WHERE ScheduleName = @ScheduleName"
                    command.Parameters.AddWithValue("@ScheduleName", If(schedule.ScheduleName, ""))
                    result = command.ExecuteNonQuery()

                    ' One deleted row is reported as 0. A name that matched nothing also returns
                    ' 0, and duplicate names return their count, for example 2.
                    If result = 1 Then
                        result = 0
                    End If
                End Using
            End Using
            Return result
        Catch ex As SQLiteException
            ' Both handlers log the exception, show the same dialog, and return -1, so callers
            ' cannot tell the two failure kinds apart.
            debugWTL(DebugLevels.Errors, ex.ToString)
            MessageBox.Show("Schedule Delete Exception")
            result = -1
            Return result
        Catch ex As Exception
            debugWTL(DebugLevels.Errors, ex.ToString)
            MessageBox.Show("Schedule Delete Exception")
            result = -1
            Return result
        End Try
    End Function

#End Region
End Module
