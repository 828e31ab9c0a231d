' Manages the engine processes, script files and SQLite records for a set of clocks, and fills the
' module's shared lists from the database. Cleanup kills engine processes and deletes .sld and
' .stmp files, and the status writers copy a template from fileLoc into the engine's script
' directory, which the serial path then hands to WaitOnIxnoNor. The list loaders clear and refill
' shared collections such as ClockDBList and ScheduleDBList, and the record loaders fill a ByRef
' Clock or Schedule from a single row. Methods return -1 on failure after logging through
' debugWTL. Option Compare Text makes = and <> ignore case, while the String.Equals and EndsWith
' calls below stay case-sensitive.
Option Compare Text

Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices


Imports System.Data.SQLite

Partial Public Module General

    ' NOTE:  we are using the database to store the product so it is not limited to two Engins!!!



    '  This is the directory that we pick up all data files(.txt), *.sld files
    '  Reset and Queries from the Engine, and Firmware updates.


    ' Specific command strings to Clock



    Public Const MIGRATED_SUFFIX As String = " (migrated)"


    ''' <summary>
    ''' A parm of AEE selects the Ethernet engine process and any other value the serial one.
    ''' </summary>
    Public Function removeProcess(ByRef parm As Integer) As Integer

        Dim procName As String
        Dim processID As Integer

        ' Any failure, such as access denied while listing processes, is logged as Critical and
        ' turned into -1.
        Try


            If (parm = AEE) Then

                procName = procNameAEE

            Else

                procName = procNameAES

            End If

            ' One ProcessStartInfo is reused, and only its Arguments change for each matching
            ' process.
            Dim myProcess As New ProcessStartInfo()

            myProcess.FileName = "taskkill.exe"

            Dim procList() As Process = Process.GetProcessesByName(procName)

            For Each theProcess As Process In procList

                processID = theProcess.Id

                ' Each process is killed by its own id with /f, so every instance of the engine's
                ' process name is ended, not only the first.
                myProcess.Arguments = "/pid " & processID.ToString() & " /f "

                ' Process.Start launches taskkill and does not wait for it, so the engine may
                ' still be running when this method returns.
                Process.Start(myProcess)
            Next

            myProcess = Nothing

            ' No matching processes is not an error: the loop is skipped and 0 is returned.
            Return 0

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString())
            Return -1
        End Try

    End Function
    ' Overload to remove the scripts in the Scripts directory
    ' param
    '   scriptDir - the script directory
    ' return
    '   number of files removed
    '   -1 - error
    '
    Public Function removeScripts(ByVal scriptDir As String) As Integer

        Dim file As String
        Dim total As Integer

        Try

            total = 0

            ' A missing directory is not an error and returns a count of 0.
            If (Directory.Exists(scriptDir)) Then

                For Each file In Directory.GetFiles(scriptDir)

                    ' EndsWith here is case-sensitive, so a file ending in ".SLD" is left in
                    ' place. For example, a.sld, b.stmp and c.txt give a count of 2.
                    If file.EndsWith(".sld") Or file.EndsWith(".stmp") Then

                        IO.File.Delete(file)
                        total += 1

                    End If
                Next


            End If

            ' The count only covers files actually deleted, and a delete that throws part way
            ' returns -1 even though earlier files are already gone.
            Return total

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString())
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Clears the .sld and .stmp files from the script directory held in the engine's stored
    ''' configuration rather than from a given path, and for the serial engine also from its modem
    ''' script directory.
    ''' </summary>
    Public Function removeScripts(ByRef parm As Integer) As Integer


        Dim file As String
        Dim path As String

        Dim emptyDir As String = ""
        Dim engineInfo As GalveLor.EngineInfo = Nothing
        Dim engineConfig As GalveLor.IxnoNorConfig = Nothing
        Dim scriptList() As String
        Dim serialConfig As GalveLor.IxnoNorSerialConfig

        Try

            ' Only ENGINE_TYPE_ETHERNET selects the Ethernet engine, and every other value looks
            ' up the serial engine by name.
            If parm = GalveLor.IxnoNorEngineType.ENGINE_TYPE_ETHERNET Then
                engineInfo = GetIxnoNorEngineInfo(strEthernetEngineName)
            Else
                engineInfo = GetIxnoNorEngineInfo(strSerialEngineName)
            End If

            If engineInfo Is Nothing Then

                debugWTL(DebugLevels.Critical, "Error (removeScripts): unable to retrieve engine information")
                Return -1

            End If


            ' The script paths come from the configuration row keyed by the engine's EngineID, so
            ' the engine must already be registered.
            engineConfig = GetIxnoNorConfiguration(engineInfo.EngineID)

            If engineConfig Is Nothing Then
                debugWTL(DebugLevels.Critical, "Error (removeScripts): unable to retrieve engine configuration")
                Return -1

            End If

            path = engineConfig.ScriptPath
            ' Directory.GetFiles throws when ScriptPath is missing, which ends in the -1 return
            ' below.
            scriptList = Directory.GetFiles(path)

            For Each file In scriptList

                If file.EndsWith(".sld") Or file.EndsWith(".stmp") Then
                    IO.File.Delete(file)
                End If

            Next


            ' Only ENGINE_TYPE_SERIAL also clears the modem script directory, so any other
            ' non-Ethernet value clears the serial engine's main directory alone.
            If parm = GalveLor.IxnoNorEngineType.ENGINE_TYPE_SERIAL Then

                ' The configuration returned for this engine must actually be an
                ' IxnoNorSerialConfig. Otherwise this conversion throws and the method returns
                ' -1 after the main script directory has already been emptied.
                serialConfig = engineConfig
                path = serialConfig.ModemScriptPath

                scriptList = Directory.GetFiles(path)

                For Each file In scriptList
                    If file.EndsWith(".sld") Or file.EndsWith(".stmp") Then
                        IO.File.Delete(file)
                    End If
                Next


            End If


            ' Unlike the path overload, success returns 0 and not the number of files deleted.
            Return 0

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString())
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Overwrites the given Clock's settings with the module's def* values, so a new or reset clock
    ''' starts from the same baseline.
    ''' </summary>
    Public Function defaultClockVal(ByRef clkS As Clock) As Integer

        ' ClockID and the Cloud* fields are not assigned and keep whatever values the Clock
        ' already had.
        clkS.ClockName = defClockName
        clkS.ClockSerial = defClockSerial
        clkS.CustomerNo = defCustomerNo
        clkS.CommType = defCommType
        clkS.IP = defIP
        clkS.MacAddr = defMacAddr
        clkS.PortNo = defPortNo
        clkS.PhoneNo = defPhoneNo
        clkS.WelcomeMessage = defWelcomeMessage
        clkS.TimeFormat = defTimeFormat
        clkS.DateFormat = defDateFormat
        clkS.DateFormat = defDateFormat
        clkS.Language = defLanguage
        clkS.LunchKey = defLunchKey
        clkS.TransfersKey = defTransfersKey
        clkS.TransfersDept = defTransfersDept
        clkS.TransfersJob = defTransfersJob
        clkS.TipsAndGR = defTipsAndGR
        clkS.TipsOnly = defTipsOnly
        clkS.TipsPlusGR = defTipsPlusGR
        clkS.CurrencySymbol = defCurrencySymbol
        clkS.ProximityCardFile = defProximityCardFile
        clkS.Biometrics = defBiometrics
        clkS.BarcodeString = defBarcodeString

        clkS.FirmwareFile = defFirmwareFile
        clkS.LastPunch = defLastPunch
        clkS.Enrollment = defEnrollment
        clkS.DeptLength = defDeptLength
        clkS.JobLength = defJobLength
        clkS.TimeZone = defTimeZone
        clkS.Password = defPassword
        clkS.PinEntry = defPinEntry
        clkS.RepunchInterval = defRepunchInterval
        ' TerminalInfo has no default constant and is reset to an empty string.
        clkS.TerminalInfo = ""
        clkS.HostSearchEnabled = defHostSearchEnable

    End Function
    ''' <summary>
    ''' Builds one multi-line text of every listed Clock field and writes it to the debug log at
    ''' Info level.
    ''' </summary>
    Public Function debugShowClock(ByRef c As Clock) As Integer

        Dim msg As String
        msg = ""

        msg = msg & "Clock ID = " & c.ClockID & vbNewLine
        msg = msg & "Clock Name = " & c.ClockName & vbNewLine
        msg = msg & "Clock Serial = " & c.ClockSerial & vbNewLine
        msg = msg & "Customer No = " & c.CustomerNo & vbNewLine
        msg = msg & "Comm Type = " & c.CommType & vbNewLine
        msg = msg & "IP = " & c.IP & vbNewLine
        msg = msg & "MacAddr = " & c.MacAddr & vbNewLine
        msg = msg & "Port No = " & c.PortNo & vbNewLine
        msg = msg & "Phone No = " & c.PhoneNo & vbNewLine
        msg = msg & "Welcome Message = " & c.WelcomeMessage & vbNewLine
        msg = msg & "Time Format = " & c.TimeFormat.ToString & vbNewLine
        msg = msg & "Date Format = " & c.DateFormat.ToString & vbNewLine
        msg = msg & "Language = " & c.Language & vbNewLine
        msg = msg & "Lunch Key = " & c.LunchKey.ToString & vbNewLine

        msg = msg & "Transfers Key = " & c.TransfersKey.ToString & vbNewLine
        msg = msg & "Transfers Dept = " & c.TransfersDept.ToString & vbNewLine
        msg = msg & "Transfers Job = " & c.TransfersJob.ToString & vbNewLine
        msg = msg & "Tips and GR = " & c.TipsAndGR.ToString & vbNewLine
        msg = msg & "Tips Only = " & c.TipsOnly.ToString & vbNewLine
        msg = msg & "Tips Plus GR = " & c.TipsPlusGR.ToString & vbNewLine

        msg = msg & "Currency = " & c.CurrencySymbol & vbNewLine
        msg = msg & "Proximity = " & c.ProximityCardFile & vbNewLine
        msg = msg & "Biometrics = " & c.Biometrics.ToString & vbNewLine
        msg = msg & "Bar Code = " & c.BarcodeString & vbNewLine

        msg = msg & "Firmware = " & c.FirmwareFile & vbNewLine
        msg = msg & "Last Punch = " & c.LastPunch & vbNewLine
        msg = msg & "Enrollment = " & c.Enrollment & vbNewLine
        msg = msg & "Dept Length = " & c.DeptLength & vbNewLine
        msg = msg & "Job Length = " & c.JobLength & vbNewLine
        msg = msg & "Time Zone = " & c.TimeZone & vbNewLine
        ' The password is masked, so only its presence shows in the log: any non-empty value
        ' prints as eight asterisks.
        msg = msg & "Password = " & If(String.IsNullOrEmpty(c.Password), "", "********") & vbNewLine
        msg = msg & "Pin Entry = " & c.PinEntry & vbNewLine
        msg = msg & "Repunch Interval = " & c.RepunchInterval.ToString & vbNewLine
        ' The Cloud* fields read by GetClockDBRecord are not part of this dump.
        msg = msg & "Terminal Info = " & c.TerminalInfo.ToString & vbNewLine
        msg = msg & "Host Search Enabled = " & c.HostSearchEnabled.ToString & vbNewLine

        debugWTL(DebugLevels.Info, msg)

    End Function

    ''' <summary>
    ''' Copies the named template from fileLoc into the AEE script directory as &lt;clock&gt;.sld,
    ''' for the Ethernet engine to pick up.
    ''' </summary>
    Public Function PutStatusScript(ByRef clock As String, Optional ByRef scriptType As String = "TermStatus") As Integer

        Dim file As String
        Dim inFile As String
        Dim infilestr As StreamReader

        Dim outfilestr As StreamWriter
        Dim fullString As String
        Dim count As Integer

        Try

            ' The template is read from fileLoc under the scriptType name, "TermStatus" by
            ' default, with no extension added.
            inFile = fileLoc + "\" + scriptType
            count = 0

            ' The shared ClockList is reset to a one-element array as a side effect of every call.
            ReDim ClockList(0)


            ' An empty AEEScriptPath setting stops the method before any file is created.
            If String.IsNullOrEmpty(My.Settings.AEEScriptPath) Then
                Return -1
            End If

            ' For a clock name of "Front" the output is <AEEScriptPath>\Front.sld.
            file = My.Settings.AEEScriptPath + "\" + clock + ".sld"


            ' Passing False opens the file for overwrite, so any earlier script of that name is
            ' truncated.
            outfilestr = New IO.StreamWriter(file, False)

            ' Open and then write the section into the file
            If Not IO.File.Exists(file) Then
                IO.File.Delete(file)
            Else
                infilestr = IO.File.OpenText(inFile)

                ' Lines are copied one at a time through the module-level strLine, and each is
                ' written with a CRLF ending whatever the template used.
                While infilestr.Peek <> -1

                    strLine = infilestr.ReadLine
                    fullString = strLine + vbCrLf

                    outfilestr.Write(fullString)

                End While
                infilestr.Close()

                outfilestr.Close()

            End If

            Return 0

        Catch ex As Exception
            ' Failures are logged at Info level, unlike the Critical level used by the cleanup
            ' methods.
            debugWTL(DebugLevels.Info, ex.ToString())
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Writes a serial status script for one clock from a template, picking the modem or
    ''' direct-connect directory, then waits on the serial engine through WaitOnIxnoNor.
    ''' </summary>
    Public Function PutSerialStatusScript(ByRef clock As Clock, Optional ByRef scriptType As String = "QueryModem.script", Optional ByRef delaySeconds As Integer = 0) As Integer

        Dim file As String
        Dim inFile As String
        Dim infilestr As StreamReader
        Dim result As Integer
        Dim optionSelected As Boolean = False


        Dim outfilestr As StreamWriter

        Dim scriptHeader As String
        Dim fullString As String = ""

        Dim count As Integer
        Dim retScripts As Collections.ArrayList = Nothing

        Dim action As String = "Put Serial Status Script"

        optionSelected = False
        fullString = ""

        Try

            ' As in PutStatusScript, the template comes from fileLoc, here "QueryModem.script" by
            ' default.
            inFile = fileLoc + "\" + scriptType
            count = 0

            ' When checkProcess(AES) returns 0, the serial engine is started first. If it cannot be
            ' started, nothing is written and -1 is returned.
            If checkProcess(AES) = 0 Then

                If Not StartIxnoNorEngine(strSerialEngineName) Then
                    Call SetError(-1, "Unable to start Serial engine")
                    Return -1

                End If
            End If

            ' ClockList is reset here as well, after the engine check, so an early return before
            ' this leaves it unchanged.
            ReDim ClockList(0)

            result = 0

            ' Both AES script directories must be set even though only one is used for a given
            ' clock.
            If String.IsNullOrEmpty(My.Settings.AESModemScripts) Then
                Call SetError(-1, "Configuration for AES is not complete. Please Go to Advanced Settings and Configure AES.")
                Return -1
            End If

            If String.IsNullOrEmpty(My.Settings.AESDirConScripts) Then
                Call SetError(-1, "Configuration for AES is not complete. Please Go to Advanced Settings and Configure AES.")
                Return -1

            End If


            ' Option Compare Text makes this test ignore case, so a CommType of "m" also takes the
            ' modem branch.
            If clock.CommType = "M" Then

                file = My.Settings.AESModemScripts + "\" + clock.ClockID
                ' The modem script starts with a dial line of "-n", two spaces and the phone
                ' number, so a PhoneNo of 123 gives "-n  123". Direct-connect scripts have no
                ' header.
                scriptHeader = "-n  " & clock.PhoneNo
            Else
                ' The output file is named by ClockID alone with no extension, in either
                ' directory.
                file = My.Settings.AESDirConScripts + "\" + clock.ClockID
                scriptHeader = ""
            End If

            ' Open and then write the section into the file

            If IO.File.Exists(file) Then
                ' Any earlier script for this clock is removed first so the engine never sees a
                ' stale one.
                IO.File.Delete(file)
            End If

            outfilestr = New IO.StreamWriter(file, False)

            If (scriptHeader <> "") Then
                outfilestr.Write(scriptHeader + vbCrLf)
            End If

            ' A missing template throws here, after the output file was already created with at
            ' most its header.
            infilestr = IO.File.OpenText(inFile)

            While infilestr.Peek <> -1

                strLine = infilestr.ReadLine
                fullString = strLine + vbCrLf

                outfilestr.Write(fullString)

            End While
            ' Both streams must be closed before WaitOnIxnoNor is called, so the engine finds
            ' the complete script on disk rather than a partly flushed one.
            infilestr.Close()
            outfilestr.Close()


            ' WaitOnIxnoNor's result is the method's result, and delaySeconds is passed through
            ' unchanged.
            Return WaitOnIxnoNor(file, clock, delaySeconds)

        Catch ex As Exception
            ' The user message asks for the script file to be removed because a failure during
            ' writing can leave a partial script in the engine's directory.
            debugWTL(DebugLevels.Critical, "PutSerialStatusScript: File system Error writing Modem Script")
            debugWTL(DebugLevels.Critical, ex.ToString())
            Call SetError(-1, "Error sending serial script." + vbNewLine + "Close and Delete Script file in Serial script directory")

            Return -1
        End Try

    End Function

    ' param DB List
    '   Feed a array or vector, return the clocks attached in a array
    ' return
    '   0 - if successful
    '   -1 - Error in attempting to get the clock list
    '
    Public Function GetClockDBList() As Integer


        Dim biometrics As Integer
        Dim count As Integer = 0
        Dim index As Integer
        Dim clockName As String

        Try

            ' All nine shared lists are cleared first, so repeated calls rebuild them rather than
            ' append, and an error part way leaves them partly filled.
            ClockDBList.Clear()
            ClockDBComm.Clear()
            ClockDBName.Clear()
            ClockDBSerial.Clear()
            ClockDBBiometrics.Clear()
            ClockDBBiometricsByName.Clear()
            ClockDbNameAllClocks.Clear()
            ClockDBListAllClocks.Clear()
            ClockDBNameEthernetOnly.Clear()

            index = 0

            Using connection As New SQLiteConnection("Data Source=" + General.connString)

                connection.Open()

                Using command As SQLiteCommand = connection.CreateCommand

                    ' Rows come in ClockID order, so every list below follows that order.
                    command.CommandText = "Select ClockID, ClockName, ClockSerial, CommType, Biometrics from Clocks ORDER BY ClockID"

                    Using reader As SQLiteDataReader = command.ExecuteReader()


                        While reader.Read()

                            ' The AllClocks lists take every row, and a migrated clock ("M") gets
                            ' MIGRATED_SUFFIX on its name.
                            ClockDBListAllClocks.Add(reader("ClockId").ToString())

                            If reader("CommType").ToString().Equals("M") Then

                                ClockDbNameAllClocks.Add(reader("ClockName").ToString() & MIGRATED_SUFFIX)

                            Else

                                ClockDbNameAllClocks.Add(reader("ClockName").ToString())

                            End If

                            ' Only clocks with CommType "E" go into the Ethernet-only name list.
                            If reader("CommType").ToString().Equals("E") Then

                                ClockDBNameEthernetOnly.Add(reader("ClockName").ToString())

                            End If


                            ' The five parallel lists ClockDBList, ClockDBName, ClockDBSerial,
                            ' ClockDBComm and ClockDBBiometrics skip migrated clocks and share one
                            ' index per clock. For rows (1,A,E), (2,B,M), (3,C,S), the AllClocks
                            ' ids are 1,2,3 with names A, "B (migrated)", C, the Ethernet list
                            ' holds A, and ClockDBList holds 1,3.
                            If Not reader("CommType").ToString().Equals("M") Then

                                clockName = reader("ClockName").ToString()
                                ' The column value is converted to Integer here, so a NULL
                                ' Biometrics throws and the method returns -1.
                                biometrics = reader("Biometrics")
                                ClockDBList.Add(reader("ClockID").ToString())
                                ClockDBName.Add(reader("ClockName").ToString())
                                ClockDBSerial.Add(reader("ClockSerial").ToString())
                                ClockDBComm.Add(reader("CommType").ToString())
                                ClockDBBiometrics.Add(biometrics)

                                ' ClockDBBiometricsByName only holds clocks with biometrics, so
                                ' its positions do not line up with the parallel lists.
                                If biometrics <> NOBIOMETRICS Then
                                    ClockDBBiometricsByName.Add(clockName)
                                End If

                            End If
                            ' index counts every row read, migrated ones included, so only an
                            ' empty Clocks table reaches the -1 below.
                            index = index + 1

                        End While

                    End Using

                End Using

            End Using

            If index = 0 Then

                Return -1

            Else

                ' count is never raised, so a table with rows returns 0.
                Return count

            End If

        Catch ex As SQLiteException

            ' Both handlers show a message box, log at Info level and return -1. The SQLite
            ' handler comes first because it is the more specific type.
            System.Windows.Forms.MessageBox.Show("Error exception getting Clock DB List")

            debugWTL(DebugLevels.Info, ex.ToString())

            count = -1

            Return count

        Catch ex As Exception

            System.Windows.Forms.MessageBox.Show("Error exception getting Clock DB List")

            debugWTL(DebugLevels.Info, ex.ToString())

            count = -1

            Return count

        End Try

    End Function

    ''' <summary>
    ''' Loads every schedule name from the database at dbFilePath, sorted by name, into the shared
    ''' ScheduleDBList array.
    ''' </summary>
    Public Function GetScheduleDBList(ByVal dbFilePath As String) As Integer

        Dim index As Integer
        Dim count As Integer = 0
        Dim connString As String

        Try
            index = 0

            connString = "Data Source=" & dbFilePath

            Using connection As New SQLiteConnection()

                ' This method uses the file path it was given, not the module's connString used
                ' for the Clocks table.
                connection.ConnectionString = "Data Source=" & dbFilePath

                connection.Open()

                Using command As SQLiteCommand = connection.CreateCommand

                    command.CommandText = "Select ScheduleName from Schedules ORDER BY ScheduleName"

                    Using reader As SQLiteDataReader = command.ExecuteReader()
                        ' The array is emptied before reading, so an empty table leaves a
                        ' zero-length array rather than the previous names.
                        Array.Resize(ScheduleDBList, 0)

                        While reader.Read()

                            ' The array grows by one element per row with ReDim Preserve, which
                            ' copies the existing names each time.
                            ReDim Preserve ScheduleDBList(index)

                            ScheduleDBList(index) = reader("ScheduleName").ToString

                            index = index + 1

                        End While

                        ' Returning here still disposes the reader, command and connection through
                        ' the enclosing Using blocks. An empty Schedules table gives -1, and any
                        ' rows give 0.
                        If index = 0 Then

                            Return -1

                        Else

                            Return count

                        End If

                    End Using

                End Using

            End Using

        Catch ex As SQLiteException

            ' A database without a Schedules table raises an SQLiteException here, which is shown
            ' to the user and returns -1.
            System.Windows.Forms.MessageBox.Show("Error getting clock schedule")

            debugWTL(DebugLevels.Info, ex.ToString())

            count = -1

            Return count

        Catch ex As Exception

            System.Windows.Forms.MessageBox.Show("Error getting clock schedule")

            debugWTL(DebugLevels.Info, ex.ToString())

            count = -1

            Return count

        End Try

    End Function

    ''' <summary>
    ''' Fills the given Clock from the Clocks row whose ClockID matches clock.ClockID, returning 0
    ''' when a row is found and -1 otherwise.
    ''' </summary>
    Public Function GetClockDBRecord(ByRef clock As Clock) As Integer
        Dim localRetCode As Integer = 0

        Try
            Using connection As New SQLiteConnection("Data Source=" + General.connString)

                connection.Open()

                Using command As SQLiteCommand = connection.CreateCommand

                    command.CommandText = "SELECT * from Clocks WHERE ClockID=@ClockID"
                    ' The id is bound as a parameter, so its value is never spliced into the SQL
                    ' text.
                    command.Parameters.AddWithValue("@ClockID", clock.ClockID)

                    Using reader As SQLiteDataReader = command.ExecuteReader

                        ' Only the first matching row is read, and HasRows then tells whether the
                        ' query matched anything at all.
                        reader.Read()

                        If reader.HasRows Then

                            clock.ClockName = reader("ClockName").ToString()
                            clock.ClockSerial = reader("ClockSerial").ToString()
                            clock.CustomerNo = reader("CustomerNo").ToString()
                            clock.CommType = reader("CommType").ToString()
                            clock.IP = reader("IP").ToString()
                            clock.MacAddr = reader("MacAddr").ToString()
                            clock.PortNo = reader("PortNo").ToString()
                            clock.PhoneNo = reader("PhoneNo").ToString()
                            clock.WelcomeMessage = reader("WelcomeMessage").ToString()
                            ' These columns are converted to the Clock's member types, so a NULL
                            ' or unconvertible value throws and returns -1, leaving the fields
                            ' assigned before it already changed.
                            clock.TimeFormat = reader("TimeFormat")
                            clock.DateFormat = reader("DateFormat")
                            clock.LunchKey = reader("LunchKey")
                            clock.TransfersKey = reader("TransfersKey")
                            clock.TransfersDept = reader("TransfersDept")
                            clock.TransfersJob = reader("TransfersJob")
                            clock.TipsAndGR = reader("TipsAndGR")
                            clock.TipsOnly = reader("TipsOnly")
                            clock.TipsPlusGR = reader("TipsPlusGR")
                            clock.CurrencySymbol = reader("CurrencySymbol").ToString()
                            clock.ProximityCardFile = reader("ProximityCardFile").ToString()
                            clock.Biometrics = reader("Biometrics")
                            clock.BarcodeString = reader("BarcodeString").ToString()
                            clock.FirmwareFile = reader("FirmwareFile").ToString()
                            clock.LastPunch = reader("LastPunch")
                            clock.Enrollment = reader("Enrollment")
                            clock.DeptLength = reader("DeptLength")
                            clock.JobLength = reader("JobLength")
                            clock.TimeZone = reader("TimeZone").ToString()
                            clock.Password = reader("Password").ToString()
                            clock.PinEntry = reader("PinEntry")

                            clock.RepunchInterval = reader("RepunchInterval")
                            clock.TerminalInfo = reader("TerminalInfo").ToString()

                            ' The column is named EnableHostSearch while the Clock member is
                            ' HostSearchEnabled.
                            clock.HostSearchEnabled = reader("EnableHostSearch")

                            ' The Cloud* fields are read as text and are loaded only here, not
                            ' reset by defaultClockVal.
                            clock.CloudMigrated = reader("CloudMigrated").ToString()
                            clock.CloudID = reader("CloudID").ToString()
                            clock.CloudRegCode = reader("CloudRegCode").ToString()
                            clock.CloudResponseMessage = reader("CloudResponseMessage").ToString()

                            localRetCode = 0

                        Else

                            ' With no matching row the Clock is left untouched and -1 is returned.
                            localRetCode = -1

                        End If

                    End Using

                End Using

            End Using

            Return localRetCode

        Catch ex As Exception

            debugWTL(DebugLevels.Info, ex.ToString())

            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Looks up a schedule by its name in the database at dbFilePath and overwrites the given
    ''' Schedule with that row, returning 0 only when a row is found.
    ''' </summary>
    Public Function GetScheduleDBRecordByName(ByRef schedule As Schedule, ByVal dbFilePath As String) As Integer

        Dim localRetCode As Integer


        ' Starting at -1 means an empty result and an error both give -1, and only a read row sets
        ' 0.
        localRetCode = -1

        Try

            Using connection As New SQLiteConnection()

                connection.ConnectionString = "Data Source=" & dbFilePath

                connection.Open()

                Using command As SQLiteCommand = connection.CreateCommand

                    command.CommandText = "SELECT * from Schedules WHERE ScheduleName=@ScheduleName"
                    ' Doubled single quotes in the name are collapsed before binding, so "Bob''s"
                    ' is searched as "Bob's". The parameter needs the literal value, not
                    ' SQL-escaped text.
                    command.Parameters.AddWithValue("@ScheduleName", schedule.ScheduleName.Replace("''", "'"))

                    Using reader As SQLiteDataReader = command.ExecuteReader

                        ' Only the first matching row is used. HasRows reports whether any row
                        ' matched.
                        reader.Read()

                        If reader.HasRows Then

                            schedule.ScheduleName = reader("ScheduleName").ToString()
                            schedule.ScheduleType = reader("ScheduleType").ToString()
                            schedule.ScheduleTime = reader("ScheduleTime").ToString()
                            schedule.ScheduleDate = reader("ScheduleDate").ToString()
                            ' The day-of-week flags and intervals are converted to the Schedule's
                            ' member types, so a NULL in any of them throws and the method returns
                            ' -1.
                            schedule.DowM = reader("DowM")
                            schedule.DowT = reader("DowT")
                            schedule.DowW = reader("DowW")
                            schedule.DowTh = reader("DowTh")
                            schedule.DowF = reader("DowF")
                            schedule.DowSa = reader("DowSa")
                            schedule.DowSu = reader("DowSu")
                            schedule.EveryDay = reader("EveryDay")
                            schedule.WeekDays = reader("WeekDays")
                            schedule.DayInterval = reader("DayInterval")
                            schedule.WeekInterval = reader("WeekInterval")

                            localRetCode = 0

                        End If

                    End Using

                End Using

            End Using

            ' The name is collapsed on return even when no row matched, so the caller always gets
            ' the unescaped form. An exception skips this step.
            schedule.ScheduleName = schedule.ScheduleName.Replace("''", "'")

            Return localRetCode

        Catch ex As SQLiteException

            ' Both handlers log at Info level and return -1 without showing a message box, unlike
            ' the list loaders.
            debugWTL(DebugLevels.Info, ex.ToString())


            localRetCode = -1

            Return localRetCode


        Catch ex As Exception

            debugWTL(DebugLevels.Info, ex.ToString())


            localRetCode = -1

            Return localRetCode

        End Try

    End Function

End Module
