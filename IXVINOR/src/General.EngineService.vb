' Keeps a local SQLite database, serial-port registry settings and the engines behind the GalveLor
' service working together, and reports failures as return codes rather than exceptions. InitDB
' either builds a new database through createDB and then archives it with backupDB, or adds any
' missing columns to an existing Clocks table. getComReg and setComReg move one port's settings
' between the registry and the shared comConfig, and getComPortsReg fills the shared comList.
' Engine work first turns an engine name into its EngineInfo through GetIxnoNorEngines, then opens
' a fresh client for each single call and closes it afterwards. Option Compare Text makes every =
' string comparison here case-insensitive, including the engine-name and process-name matches.
Option Compare Text

Imports Microsoft.Win32
Imports System.Data.SQLite

Partial Public Module General

    ''' <summary>
    ''' Returns 0 on success and -1 on any failure, which is logged. When the database file is
    ''' missing, createDB builds it with the full current schema, and no column checks are needed.
    ''' </summary>
    Public Function InitDB() As Integer
        Dim cmd As SQLiteCommand
        Dim reader As SQLiteDataReader
        Dim con As New SQLiteConnection
        Dim bTerminalFound As Boolean = False
        Dim bHostSearchFound As Boolean = False
        Dim bCloudFound As Boolean = False

        Try
            If Not IO.File.Exists(GetDBSource()) Then
                If createDB() = -1 Then
                    Return -1
                Else
                    ' The result of backupDB is not checked, so a failed archive copy still leaves
                    ' InitDB returning 0.
                    backupDB()
                    Return 0
                End If

            Else
                con.ConnectionString = "Data Source=" + GetDBSource() + ";"
                con.Open()
                cmd = con.CreateCommand()

                cmd.CommandText = "PRAGMA table_info(Clocks)"
                reader = cmd.ExecuteReader
                While reader.Read
                    If String.Equals(reader.Item("name").ToString, "TerminalInfo", StringComparison.InvariantCultureIgnoreCase) Then
                        bTerminalFound = True
                    End If

                    If String.Equals(reader.Item("name").ToString, "EnableHostSearch", StringComparison.InvariantCultureIgnoreCase) Then
                        bHostSearchFound = True
                    End If

                    If String.Equals(reader.Item("name").ToString, "CloudMigrated", StringComparison.InvariantCultureIgnoreCase) Then
                        bCloudFound = True
                    End If
                End While

                ' The reader is disposed before the same command runs the ALTER statements,
                ' because a command with an open reader cannot run another statement.
                reader.Dispose()

                If Not bTerminalFound Then
                    cmd.CommandText = "ALTER TABLE Clocks ADD COLUMN TerminalInfo TEXT"
                    cmd.ExecuteNonQuery()
                End If

                If Not bHostSearchFound Then
                    ' When the column is added, SQLite gives the -1 default to every Clocks row
                    ' that already exists.
                    cmd.CommandText = "ALTER TABLE Clocks ADD COLUMN EnableHostSearch INTEGER DEFAULT -1"
                    cmd.ExecuteNonQuery()
                End If

                ' All four cloud columns are added together, and only the presence of
                ' CloudMigrated decides it. If CloudMigrated is missing but one of the others
                ' exists, that ALTER throws and the outer Catch returns -1.
                If Not bCloudFound Then
                    cmd.CommandText = "ALTER TABLE Clocks ADD COLUMN CloudMigrated TEXT"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "ALTER TABLE Clocks ADD COLUMN CloudID TEXT"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "ALTER TABLE Clocks ADD COLUMN CloudRegCode TEXT"
                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "ALTER TABLE Clocks ADD COLUMN CloudResponseMessage TEXT"
                    cmd.ExecuteNonQuery()
                End If

                cmd.Dispose()
                con.Close()

            End If

            Return 0

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "Error initializing database.")
            debugWTL(DebugLevels.Info, ex.ToString)
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Returns 0 once both tables exist. A SQLiteException, for example when a table already
    ''' exists, is logged and shown in a message box, and the function returns -1. Other exception
    ''' types are not caught here and reach the caller's handler instead.
    ''' </summary>
    Public Function createDB() As Integer

        Dim con As SQLiteConnection
        Dim rowsaffected As Integer
        Dim cmd1, cmd2 As SQLiteCommand
        Try
            con = New SQLiteConnection()
            ' Using disposes the connection when the block ends, whether the tables are created or
            ' an exception is thrown.
            Using con

                'create main database
                con.ConnectionString = "Data Source=" + appPath + "/IXVINOR.db3;"
                con.Open()
                con.Close()
                con.ConnectionString = "Data Source=" + GetDBSource() + ";"
                con.Open()

                cmd1 = con.CreateCommand()
                Using cmd1
                    ' This schema already holds every column that InitDB adds by migration, so a
                    ' database created here passes InitDB's column checks unchanged.
                    cmd1.CommandText = "CREATE TABLE Clocks(ClockID TEXT PRIMARY KEY, ClockName TEXT,ClockSerial TEXT,CustomerNo TEXT,CommType TEXT,IP TEXT" + _
                        ",MacAddr TEXT,PortNo TEXT,PhoneNo TEXT,WelcomeMessage TEXT,TimeFormat INTEGER,DateFormat INTEGER,LunchKey INTEGER,TransfersKey INTEGER,TransfersDept INTEGER,TransfersJob INTEGER,TipsAndGR INTEGER,TipsOnly INTEGER,TipsPlusGR INTEGER,CurrencySymbol TEXT" + _
                        ",ProximityCardFile TEXT,Biometrics INTEGER,BarcodeString TEXT,FirmwareFile TEXT,LastPunch INTEGER" + _
                        ",Enrollment INTEGER,DeptLength INTEGER,JobLength INTEGER,TimeZone TEXT,Password Text,PinEntry INTEGER" + _
                        ",RepunchInterval INTEGER,TerminalInfo Text,EnableHostSearch INTEGER DEFAULT -1,CloudMigrated TEXT,CloudID TEXT,CloudRegCode TEXT,CloudResponseMessage TEXT)"

                    rowsaffected = cmd1.ExecuteNonQuery()
                    debugWTL(DebugLevels.Critical, "Clocks Rows = " & rowsaffected)
                End Using

                cmd2 = con.CreateCommand()
                Using cmd2
                    cmd2.CommandText = "CREATE TABLE Schedules(ScheduleName TEXT PRIMARY KEY, ScheduleType TEXT" + _
                               ",ScheduleTime TEXT,ScheduleDate TEXT,DowM Integer,DowT Integer,DowW Integer" + _
                               ",DowTh Integer,DowF Integer,DowSa Integer,DowSu Integer,EveryDay INTEGER" + _
                               ",WeekDays INTEGER,DayInterval INTEGER,WeekInterval INTEGER)"
                    rowsaffected = cmd2.ExecuteNonQuery()
                    debugWTL(DebugLevels.Critical, "Schedule Rows = " & rowsaffected)
                End Using

            End Using
            Return 0


        Catch ex As SQLiteException
            debugWTL(DebugLevels.Critical, "cannot Create Data Base.")
            debugWTL(DebugLevels.Info, ex.ToString)
            System.Windows.Forms.MessageBox.Show("cannot Create Data Base.")
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Copies the database file into the archive folder under a name stamped with the time, then
    ''' records the date of the backup in the registry. Returns 0 when there is no database to copy,
    ''' and -1 on any error.
    ''' </summary>
    Public Function backupDB() As Integer

        ' This local appPath hides the module-level appPath that createDB uses, so here the path
        ' is always the application's startup folder.
        Dim appPath As String = System.Windows.Forms.Application.StartupPath
        Dim DBArchiveFolder As String = System.Windows.Forms.Application.StartupPath + strArchiveDB
        Dim registryKeyPath = "Software\PRIRORIO\TCM"
        Dim registryValueName As String = "DBbackup"
        Dim keyValueData As String = ""
        Dim dtNow As DateTime
        Dim regKey As RegistryKey

        Try
            dtNow = Now
            If Not System.IO.File.Exists(appPath + "\IXVINOR.db3") Then

                Return 0
            End If


            ' The stamp has a resolution of one second, with two-digit day, abbreviated month
            ' name, two-digit year, hour, minute and second. A second backup within the same
            ' second would produce an existing file name and make File.Copy throw. The 2-second
            ' pause moves the stamp past that second.
            If (System.IO.File.Exists(DBArchiveFolder + "IXVINOR_" & dtNow.ToString("ddMMMyyHHmmss") & ".db3")) Then
                System.Threading.Thread.Sleep(2000)
                dtNow = Now
            End If

            System.IO.File.Copy(appPath + "\IXVINOR.db3", DBArchiveFolder + "IXVINOR_" & dtNow.ToString("ddMMMyyHHmmss") & ".db3")

            regKey = My.Computer.Registry.LocalMachine.OpenSubKey(registryKeyPath, True)

            ' Only the day, month and year part of the same dtNow is stored, so the registry value
            ' always matches the date in the archive file name.
            keyValueData = dtNow.ToString("ddMMMyy")

            regKey.SetValue(registryValueName, keyValueData)


            Return 0
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Reads a single comma-separated registry value and splits it into comList. An empty value
    ''' produces one empty entry. A missing key returns -1 and leaves comList untouched.
    ''' </summary>
    Public Function getComPortsReg() As Integer
        Dim rkey As RegistryKey
        Dim ports As String
        Try

            rkey = My.Computer.Registry.LocalMachine.OpenSubKey(regKeyPrefixSer, True)
            If rkey Is Nothing Then
                Return -1
            End If
            ' A missing value makes GetValue return Nothing, so ToString throws here and the Catch
            ' returns -1.
            ports = rkey.GetValue(regValueComPorts).ToString()
            comList = ports.Split(",")

            Return 0
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
            Return -1
        End Try
    End Function

    Public Function getComIxnoNorDB(ByRef port As String) As Integer
        Dim comSerialKey As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "JalvaDex\\IxnoNor")
        Return -1

    End Function

    ''' <summary>
    ''' Fills the shared comConfig from this port's subkey. The key is opened read-only, and port is
    ''' not changed even though it is passed ByRef.
    ''' </summary>
    Public Function getComReg(ByRef port As String) As Integer
        Dim rkey As RegistryKey

        Try
            rkey = My.Computer.Registry.LocalMachine.OpenSubKey(regKeyPrefixSer + "\" + port)
            If rkey Is Nothing Then
                Return -1
            End If
            ' Fields are filled one by one, so if a later value is missing, comConfig holds a mix
            ' of this port's data and the previous contents, and -1 is returned.
            comConfig.name = port
            comConfig.autoans = rkey.GetValue(regValueAutoAns).ToString()
            comConfig.init1 = rkey.GetValue(regValueInit1).ToString()
            comConfig.initdone = rkey.GetValue(regValueInitDone).ToString()
            comConfig.modem = rkey.GetValue(regValueModem).ToString()
            comConfig.settings = rkey.GetValue(regValueSettings).ToString()

            Return 0

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes the shared comConfig back under this port's subkey. If the subkey is missing,
    ''' CreateSubKey makes it. Call getComReg, or otherwise fill comConfig, first, because whatever
    ''' comConfig holds is what gets written.
    ''' </summary>
    Public Function setComReg(ByVal port As String) As Integer
        Dim rkey As RegistryKey

        Try
            rkey = My.Computer.Registry.LocalMachine.OpenSubKey(regKeyPrefixSer + "\" + port, True)
            If rkey Is Nothing Then
                ' CreateSubKey also opens an existing key, and it returns the key writable, so the
                ' SetValue calls below can succeed.
                rkey = My.Computer.Registry.LocalMachine.CreateSubKey(regKeyPrefixSer + "\" + port)
            End If

            If rkey Is Nothing Then
                Return -1
            End If

            rkey.SetValue(regValueAutoAns, comConfig.autoans)
            rkey.SetValue(regValueInit1, comConfig.init1)
            rkey.SetValue(regValueInitDone, comConfig.initdone)
            rkey.SetValue(regValueModem, comConfig.modem)
            rkey.SetValue(regValueSettings, comConfig.settings)

            Return 0

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Checks to determine if the GalveLor is running
    ''' </summary>
    ''' <returns>Returns true if the service check is disabled or the GalveLor is running; Otherwise, false is returned</returns>
    Public Function IsGalveLorRunning(ByVal bDisplay As Boolean) As Boolean
        Try
            ' Creating a ServiceController does not check that the service exists. An unknown
            ' service name only fails when Status is read, and the Catch reports that failure as
            ' "could not be found".
            Dim sc As New System.ServiceProcess.ServiceController(strGalveLorName)

            ' When the service check is switched off, this returns True before Status is ever
            ' read, so a service that is absent or stopped is not reported.
            If Not CheckAEServiceRunning Then
                Return True
            End If

            If sc.Status <> System.ServiceProcess.ServiceControllerStatus.Running Then
                If bDisplay Then
                    MessageBox.Show("The IxnoNor service is not running." + vbCrLf + "Please start the IxnoNor service", "TCM", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return False
            End If

            Return True
        Catch ex As Exception
            If bDisplay Then
                MessageBox.Show("The IxnoNor service could not be found", "TCM", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing, never an empty array, when the service is down or the call fails. Callers
    ''' can therefore treat Nothing as "engines unknown".
    ''' </summary>
    Public Function GetIxnoNorEngines() As GalveLor.EngineInfo()
        Try
            Dim engines As GalveLor.EngineInfo()
            Dim client As GalveLor.GalveLorClient

            ' If GalveLor is not running...
            If (Not IsGalveLorRunning(False)) Then
                Return Nothing
            End If

            client = New GalveLor.GalveLorClient()
            client.Open()
            engines = client.GetEngines()
            client.Close()

            Return engines
        Catch err As System.ServiceProcess.TimeoutException
            ' Timeout using the WCF service.
            debugWTL(DebugLevels.Critical, "Timeout occured attempting to retrieve IxnoNor engine data")
            Return Nothing
        Catch err As Exception
            ' Handle the exception.
            debugWTL(DebugLevels.Critical, "Exception attempting to retrieve IxnoNor engine data. " & err.Message)
            Return Nothing
        End Try
    End Function   'GetIxnoNorEngines

    ''' <summary>
    ''' A linear scan that returns the first engine whose Name matches. Because of Option Compare
    ''' Text, "serial" matches "Serial". It returns Nothing when no engine matches or the list
    ''' cannot be fetched.
    ''' </summary>
    Public Function GetIxnoNorEngineInfo(ByVal name As String) As GalveLor.EngineInfo
        Dim engines As GalveLor.EngineInfo()
        Dim engInfo As GalveLor.EngineInfo

        Try
            engInfo = Nothing
            engines = GetIxnoNorEngines()

            If engines Is Nothing Then
                Return Nothing
            End If

            For i As Integer = 0 To engines.Count - 1
                If (engines(i).Name = name) Then
                    engInfo = engines(i)
                    Exit For
                End If
            Next

            Return engInfo
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "Exception attempting to retrieve IxnoNor engine information. " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the numeric engine selector into that engine's EngineID by looking it up by name, then
    ''' asks the service for the configuration. The service-running check happens again inside the
    ''' lookup and inside the service call, so one call here checks it three times.
    ''' </summary>
    Public Function GetIxnoNorConfiguration(ByVal eng As Integer) As GalveLor.IxnoNorConfig
        Dim engInfo As GalveLor.EngineInfo = Nothing
        Dim engName As String = Nothing

        Try
            If Not IsGalveLorRunning(False) Then
                Return Nothing
            End If

            ' Only AEE (Ethernet) and AES (Serial) are valid engine selectors.
            If (eng <> AEE) And (eng <> AES) Then
                debugWTL(DebugLevels.Critical, "Function GetIxnoNorConfiguration - Invalid engine identifier specified function call")
                Return Nothing
            End If

            If eng = AEE Then
                engName = strEthernetEngineName
            Else
                engName = strSerialEngineName
            End If

            engInfo = GetIxnoNorEngineInfo(engName)
            If engInfo IsNot Nothing Then
                Return GetIxnoNorConfiguration(engInfo.EngineID)
            Else
                debugWTL(DebugLevels.Critical, "Function GetIxnoNorConfiguration unable to retreive " & engName + " information. ")
                Return Nothing
            End If

        Catch ex As Exception
            ' Handle the exception.
            debugWTL(DebugLevels.Critical, "Exception attempting to retrieve engine configuration. " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the configuration for a known engine ID, or Nothing when the service is down or the
    ''' call throws.
    ''' </summary>
    Public Function GetIxnoNorConfiguration(ByVal engineID As String) As GalveLor.IxnoNorConfig
        Dim client As GalveLor.IxnoNorClient = Nothing
        Dim config As GalveLor.IxnoNorConfig = Nothing

        Try
            ' If GalveLor is not running...
            If (Not IsGalveLorRunning(False)) Then
                Return Nothing
            End If

            client = New GalveLor.IxnoNorClient()
            client.Open()
            config = client.GetEngineConfiguration(engineID)
            client.Close()

            Return config
        Catch err As Exception
            ' Handle the exception.
            If client IsNot Nothing Then client.Abort()
            debugWTL(DebugLevels.Critical, "Exception attempting to retrieve engine configuration. " & err.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the numeric GetIxnoNorConfiguration: it checks the selector, finds the engine by
    ''' name, then passes engConfig on to the overload keyed by engine ID.
    ''' </summary>
    Public Function SetIxnoNorConfiguration(ByVal eng As Integer, ByRef engConfig As GalveLor.IxnoNorConfig) As Boolean
        Dim engInfo As GalveLor.EngineInfo = Nothing
        Dim engName As String = Nothing
        Try
            If Not IsGalveLorRunning(False) Then
                Return False
            End If

            ' Only AEE (Ethernet) and AES (Serial) are valid engine selectors.
            If (eng <> AEE) And (eng <> AES) Then
                debugWTL(DebugLevels.Critical, "Function SetIxnoNorConfiguration - Invalid engine identifier specified function call")
                Return False
            End If

            If eng = AEE Then
                engName = strEthernetEngineName
            Else
                engName = strSerialEngineName
            End If

            engInfo = GetIxnoNorEngineInfo(engName)
            If engInfo IsNot Nothing Then
                Return SetIxnoNorConfiguration(engInfo.EngineID, engConfig)
            Else
                debugWTL(DebugLevels.Critical, "Function SetIxnoNorConfiguration unable to retreive " & engName + " information. ")
                Return False
            End If

        Catch ex As Exception
            ' Handle the exception.
            debugWTL(DebugLevels.Critical, "Exception attempting to set engine configuration. " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The service reports success as a non-negative status. A negative status gives False, and so
    ''' does a stopped service or an exception.
    ''' </summary>
    Public Function SetIxnoNorConfiguration(ByVal engineID As String, ByRef engConfig As GalveLor.IxnoNorConfig) As Boolean
        Dim bStatus As Boolean = False
        Dim client As GalveLor.IxnoNorClient

        Try
            ' If GalveLor is not running...
            If (Not IsGalveLorRunning(False)) Then
                Return bStatus
            End If

            client = New GalveLor.IxnoNorClient()
            client.Open()
            If client.SetEngineConfiguration(engineID, engConfig) >= 0 Then
                bStatus = True
            End If
            client.Close()

            Return bStatus
        Catch err As Exception
            ' Handle the exception.
            debugWTL(DebugLevels.Critical, "Exception attempting to set engine configuration. " & err.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns True only when the engine is found and its State is RUNNING. An engine that cannot
    ''' be found is reported as not running.
    ''' </summary>
    Public Function IsIxnoNorRunning(ByVal name As String) As Boolean

        Dim bRunning As Boolean = False
        Dim engInfo As GalveLor.EngineInfo = Nothing

        Try
            engInfo = GetIxnoNorEngineInfo(name)
            If engInfo Is Nothing Then
                Return False
            End If

            If engInfo.State = GalveLor.EngineStateType.RUNNING Then
                bRunning = True
            End If

            Return bRunning
        Catch ex As Exception
            ' Handle the exception.
            debugWTL(DebugLevels.Critical, "Exception attempting to retrieve engine running status. " & ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The engine is asked to disconnect its clocks only while it is running. An engine that cannot
    ''' be found also counts as not running, so that case returns True. Exceptions return False here
    ''' without being logged.
    ''' </summary>
    Public Function DisconnectIxnoNorClocks(ByVal name As String) As Boolean
        Dim engInfo As GalveLor.EngineInfo
        Dim iStatus As Integer
        Dim clientCmd As GalveLor.IxnoNorClient

        Try
            ' If the engine isn't running, then indicate success in disconnect
            If (Not IsIxnoNorRunning(name)) Then
                Return True
            End If

            engInfo = GetIxnoNorEngineInfo(name)
            If engInfo Is Nothing Then
                Return False
            End If

            clientCmd = New GalveLor.IxnoNorClient()
            clientCmd.Open()
            iStatus = clientCmd.SendEngineCommand(engInfo.EngineID, "DisconnectClock", Nothing)
            clientCmd.Close()

            If iStatus >= 0 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends Start, then after a 5-second wait checks the State again. True means the engine was
    ''' RUNNING before the call or is RUNNING after it. A negative command status returns False at
    ''' once, without waiting.
    ''' </summary>
    Public Function StartIxnoNorEngine(ByVal name As String) As Boolean
        Dim bStarted As Boolean = False
        Dim iStatus As Integer
        Dim engInfo As GalveLor.EngineInfo
        Dim clientCmd As GalveLor.IxnoNorClient

        Try
            ' If the engine is already running, then indicate success in start
            If (IsIxnoNorRunning(name)) Then
                Return True
            End If

            engInfo = GetIxnoNorEngineInfo(name)
            If engInfo Is Nothing Then
                Return False
            End If

            clientCmd = New GalveLor.IxnoNorClient()
            clientCmd.Open()
            ' A status of 0 or more only means the command was accepted. Whether the engine
            ' actually started is decided by the second lookup below.
            iStatus = clientCmd.SendEngineCommand(engInfo.EngineID, "Start", Nothing)
            clientCmd.Close()

            If iStatus >= 0 Then
                ' Wait 5 seconds since it takes some time for the engine to start
                System.Threading.Thread.Sleep(5000)

                ' Test to see if the engine has started
                engInfo = GetIxnoNorEngineInfo(name)
                If engInfo IsNot Nothing Then
                    If engInfo.State = GalveLor.EngineStateType.RUNNING Then
                        bStarted = True
                    End If
                End If

            End If

            Return bStarted
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "Exception attempting to start engine " + name + ". " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The same sequence as StartIxnoNorEngine, but in the other direction. After the wait, only
    ''' the STOPPED state counts as success, so an engine still in any other state after 5 seconds
    ''' makes this return False.
    ''' </summary>
    Public Function StopIxnoNorEngine(ByVal name As String) As Boolean
        Dim bStopped As Boolean = False
        Dim iStatus As Integer
        Dim engInfo As GalveLor.EngineInfo
        Dim clientCmd As GalveLor.IxnoNorClient

        Try
            ' If the engine is already off, then indicate success in stop
            If (Not IsIxnoNorRunning(name)) Then
                Return True
            End If

            engInfo = GetIxnoNorEngineInfo(name)
            If engInfo Is Nothing Then
                Return False
            End If

            clientCmd = New GalveLor.IxnoNorClient()
            clientCmd.Open()
            iStatus = clientCmd.SendEngineCommand(engInfo.EngineID, "Stop", Nothing)
            clientCmd.Close()

            If iStatus >= 0 Then
                ' Wait 5 seconds since it takes some time for the engine to stop
                System.Threading.Thread.Sleep(5000)

                ' Test to see if the engine has stopped
                engInfo = GetIxnoNorEngineInfo(name)
                If engInfo IsNot Nothing Then
                    If engInfo.State = GalveLor.EngineStateType.STOPPED Then
                        bStopped = True
                    End If
                End If

            End If

            Return bStopped
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "Exception attempting to stop engine " + name + ". " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' clkEngIDs is handed to the service as it stands. The function returns Nothing when the
    ''' engine name is unknown or the call fails.
    ''' </summary>
    Public Function GetEngineClocksInfo(ByVal engName As String, ByVal clkEngIDs As String()) As GalveLor.ClockInfo()
        ' This lookup runs outside the Try, but GetIxnoNorEngineInfo handles its own exceptions
        ' and returns Nothing.
        Dim info As GalveLor.EngineInfo = GetIxnoNorEngineInfo(engName)
        Dim client As GalveLor.IxnoNorClient
        Dim clock As GalveLor.ClockInfo() = Nothing

        Try
            ' If engine not found...
            If info Is Nothing Then
                Return Nothing
            End If

            client = New GalveLor.IxnoNorClient()
            client.Open()
            clock = client.GetEngineClocksInfo(info.EngineID, clkEngIDs)
            client.Close()

            Return clock
        Catch ex As Exception
            ' Handle the exception.
            debugWTL(DebugLevels.Critical, "Exception attempting to retrieve clock for engine " & engName & ". " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the engine by name inside the Try, so a failure there is logged the same way as a
    ''' failure in the service call.
    ''' </summary>
    Public Function GetEngineClockDetails(ByVal engName As String) As GalveLor.ClockDetails()
        Dim details As GalveLor.ClockDetails() = Nothing
        Dim client As GalveLor.IxnoNorClient


        Try
            ' If engine not found...
            Dim info As GalveLor.EngineInfo = GetIxnoNorEngineInfo(engName)
            If info Is Nothing Then
                Return Nothing
            End If

            client = New GalveLor.IxnoNorClient()
            client.Open()
            details = client.GetEngineClockDetails(info.EngineID, Nothing)
            client.Close()

            Return details
        Catch ex As Exception
            ' Handle the exception.
            debugWTL(DebugLevels.Critical, "Exception attempting to retrieve clock details for engine " & engName & ". " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the service's own Boolean result. The Return Nothing in the Catch converts to False
    ''' for this Boolean function.
    ''' </summary>
    Public Function SetEngineClockDetails(ByVal engineName As String, ByVal details As GalveLor.ClockDetails) As Boolean

        Try
            Dim client As GalveLor.IxnoNorClient

            Dim info As GalveLor.EngineInfo = GetIxnoNorEngineInfo(engineName)
            Dim retStatus As Boolean = False

            ' If we can't find the specified engine...
            If info Is Nothing Then
                Return False
            End If

            client = New GalveLor.IxnoNorClient()
            client.Open()
            retStatus = client.SetEngineClockDetails(info.EngineID, details)
            client.Close()

            Return retStatus
        Catch ex As Exception
            ' Handle the exception.
            debugWTL(DebugLevels.Critical, "Exception attempting to set clock details for engine " & engineName & ". " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the configuration functions, an unrecognised selector is not logged here. The
    ''' function simply returns Nothing.
    ''' </summary>
    Public Function GetIxnoNorDataStorage(ByVal eng As Integer) As GalveLor.IxnoNorClockFileStorage
        Dim engInfo As GalveLor.EngineInfo = Nothing
        Try
            If Not IsGalveLorRunning(False) Then
                Return Nothing
            End If

            ' Any value other than AEE or AES leaves engInfo as Nothing, and the function returns
            ' Nothing.
            If (eng = AEE) Then
                engInfo = GetIxnoNorEngineInfo(strEthernetEngineName)
            End If

            If (eng = AES) Then
                engInfo = GetIxnoNorEngineInfo(strSerialEngineName)
            End If

            If engInfo IsNot Nothing Then
                Return GetIxnoNorDataStorage(engInfo.EngineID)
            Else
                Return Nothing
            End If
        Catch err As Exception
            ' Handle the exception.
            debugWTL(DebugLevels.Critical, "Exception attempting to retrieve engine data storage. " & err.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the service for the storage settings of an engine already identified by ID, and returns
    ''' Nothing when the service is down or the call throws.
    ''' </summary>
    Public Function GetIxnoNorDataStorage(ByVal engineID As String) As GalveLor.IxnoNorClockFileStorage
        Dim client As GalveLor.IxnoNorClient
        Dim storage As GalveLor.IxnoNorClockFileStorage

        Try
            ' If GalveLor is not running...
            If (Not IsGalveLorRunning(False)) Then
                Return Nothing
            End If

            client = New GalveLor.IxnoNorClient()
            client.Open()
            storage = client.GetEngineStorageConfiguration(engineID)
            client.Close()

            Return storage
        Catch err As Exception
            ' Handle the exception.
            debugWTL(DebugLevels.Critical, "Exception attempting to retrieve engine data storage. " & err.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Codes: AEE (0) Ethernet engine, AES (1) Serial engine, TCM (2) this program's process,
    ''' TCM_MON_SCHED (3) scheduler monitor process, AEService (4) IxnoNor service; returns 1 if
    ''' running, 0 if not or for an unknown code, -1 on error.
    ''' </summary>
    Public Function checkProcess(ByRef parm As Integer) As Integer
        ' Both engine codes and the service code are answered through the service before any
        ' process search. Only the two process codes reach the search in GetProcesses.
        Dim ps As System.Diagnostics.Process()
        Dim p As System.Diagnostics.Process
        Dim pname As String = ""
        Dim procName As String
        Dim pid As Integer
        Dim found As Integer = 0

        Try
            If parm = AEE Then 'TCM Ethernet
                If IsIxnoNorRunning(strEthernetEngineName) Then
                    Return 1
                Else
                    Return 0
                End If
            ElseIf parm = AES Then 'TCM Serial
                If IsIxnoNorRunning(strSerialEngineName) Then
                    Return 1
                Else
                    Return 0
                End If
            ElseIf parm = AEService Then 'IxnoNor service
                If IsGalveLorRunning(False) Then
                    Return 1
                Else
                    Return 0
                End If
            ElseIf parm = General.TCM Then 'TCM
                pname = procNameTCM
            ElseIf parm = TCM_MON_SCHED Then
                pname = procNameTCMMonSched
            End If

            ' A code not handled above leaves pname empty, so the function returns 0 without
            ' listing any processes.
            If String.IsNullOrEmpty(pname) Then
                Return 0
            End If

            ps = System.Diagnostics.Process.GetProcesses

            For Each p In ps
                procName = p.ProcessName
                pid = p.Id

                ' ProcessName has no .exe extension, so the configured names must not have one
                ' either. Because of Option Compare Text the match ignores case, and the first
                ' match found is enough to return 1.
                If procName = pname Then
                    found = 1
                    Exit For
                End If
            Next

            Return found

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "Failure in IxnoNor Process check")
            debugWTL(DebugLevels.Info, ex.ToString)
            Return -1
        End Try

    End Function


End Module
