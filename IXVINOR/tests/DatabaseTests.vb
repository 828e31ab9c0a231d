Imports System.Data.SQLite

''' <summary>
''' The clock database jobs. Under the test runner the program folder (Application.StartupPath,
''' General.appPath) is the runner's, so the database and its backups are made there and removed
''' afterwards.
''' </summary>
<Collection("Program folder")>
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' Database backups are written here. The constructor creates the folder, and the backup test
    ''' counts its files.
    ''' </summary>
    Private ReadOnly archiveDir As String = General.appPath & General.strArchiveDB

    Public Sub New()
        ' Cleanup runs first, so a database left by an earlier run can't send InitDB down its
        ' upgrade path.
        Cleanup()
        Directory.CreateDirectory(archiveDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cleanup()
    End Sub

    Friend Shared Sub Cleanup()
        ' File.Delete does not throw when the file is missing, but Directory.Delete does, so only
        ' the folders are checked first.
        File.Delete(General.GetDBSource())
        If Directory.Exists(General.appPath & General.strFiles) Then Directory.Delete(General.appPath & General.strFiles, True)
        If Directory.Exists(General.languagePath) Then Directory.Delete(General.languagePath, True)
        File.Delete(General.logFile)
    End Sub

    Private Shared Function Columns(table As String) As List(Of String)
        Dim names As New List(Of String)
        Using con As New SQLiteConnection("Data Source=" & General.GetDBSource())
            con.Open()
            Using cmd = con.CreateCommand
                ' SQLite returns one row per column, with its name in "name". An unknown table
                ' yields no rows, so the list comes back empty.
                cmd.CommandText = "PRAGMA table_info(" & table & ")"
                Using r = cmd.ExecuteReader
                    While r.Read
                        names.Add(r("name").ToString)
                    End While
                End Using
            End Using
        End Using
        Return names
    End Function

    <Fact>
    Public Sub InitDB_CreatesTheTables_AndUpgradesAnOlderFile()
        Assert.Equal(0, General.InitDB())
        Assert.Contains("CloudResponseMessage", Columns("Clocks"))
        Assert.Contains("WeekInterval", Columns("Schedules"))

        ' The new file is replaced by one holding only the first five columns and one row, so that
        ' InitDB has columns to add.
        File.Delete(General.GetDBSource())
        Using con As New SQLiteConnection("Data Source=" & General.GetDBSource())
            con.Open()
            Using cmd = con.CreateCommand
                cmd.CommandText = "CREATE TABLE Clocks(ClockID TEXT PRIMARY KEY, ClockName TEXT, ClockSerial TEXT, CommType TEXT, Biometrics INTEGER)"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "INSERT INTO Clocks VALUES ('OLD1', 'Lobby', '42', 'E', 0)"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Assert.Equal(0, General.InitDB())
        Dim cols = Columns("Clocks")
        For Each added In {"TerminalInfo", "EnableHostSearch", "CloudMigrated", "CloudID", "CloudRegCode", "CloudResponseMessage"}
            Assert.Contains(added, cols)
        Next
        ' A second run finds every column and changes nothing; the old row stays.
        Assert.Equal(0, General.InitDB())
        ' The row inserted before the upgrade is still readable by name after two InitDB runs.
        General.GetClockDBList()
        Assert.Equal({"Lobby"}, General.ClockDBName.ToArray)
    End Sub

    <Fact>
    Public Sub ClockRecords_AreAddedReadChangedAndDeleted_EachWriteBackedUpFirst()
        Assert.Equal(0, General.InitDB())
        ' The count is taken after InitDB, so only the three writes below change it.
        Dim backupsBefore = Directory.GetFiles(archiveDir).Length

        Dim clk As New General.Clock
        General.defaultClockVal(clk)
        clk.ClockID = "TST00001"
        clk.ClockName = "Front Desk"
        clk.ClockSerial = "000123"
        clk.CommType = "E"
        Assert.Equal(1, General.AddNewClockDBRecord(clk, True, False))

        General.GetClockDBList()
        Dim got As New General.Clock
        ' Names match regardless of case: "front desk" finds the record stored as "Front Desk".
        Assert.Equal(1, General.GetClock("front desk", "Name", got))
        Assert.Equal("TST00001", got.ClockID)
        Assert.Equal("000123", got.ClockSerial)
        ' defaultClockVal filled in the time zone, and it went to the database unchanged.
        Assert.Equal(General.defTimeZone, got.TimeZone)

        got.WelcomeMessage = "Welcome"
        got.RepunchInterval = 5
        Assert.Equal(1, General.UpdateClockDBRecord(got))
        Dim again As New General.Clock
        again.ClockID = "TST00001"
        ' GetClockDBRecord looks up by ClockID and returns 0 when found, while GetClock returns 1
        ' for a match.
        Assert.Equal(0, General.GetClockDBRecord(again))
        Assert.Equal("Welcome", again.WelcomeMessage)
        Assert.Equal(5, again.RepunchInterval)

        Assert.Equal(1, General.DeleteDBRecord(again))
        General.GetClockDBList()
        Assert.Empty(General.ClockDBList)
        ' A name with no record gives 0.
        Assert.Equal(0, General.GetClock("Front Desk", "Name", New General.Clock))

        ' add, change and delete each copied the database to the archive first
        Assert.Equal(backupsBefore + 3, Directory.GetFiles(archiveDir).Length)
    End Sub

    <Fact>
    Public Sub GetClock_ByAnUnknownKind_IsRefused()
        ' An unknown lookup kind gives -1, not the 0 of an unknown name.
        Assert.Equal(-1, General.GetClock("Front Desk", "Colour", New General.Clock))
    End Sub
End Class
