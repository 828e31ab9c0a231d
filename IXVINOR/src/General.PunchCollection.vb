' Collects time-clock punch data files from the Ethernet and serial engine data directories and
' turns each punch, transfer, tips and receipts line into a seven-column CSV row. The rows are
' appended to a shared punch.adp file, each parsed data file is archived under a time-stamped
' name, and punch.adp is uploaded. SendADP runs the whole cycle: it checks the service, rebuilds
' the enrollment data, splits the chosen clocks by communication type, polls serial clocks,
' registers Ethernet clocks, parses both data directories and finally uploads. ProcessRawPunch
' applies the same line layout to files already in the raw punch directory, where SendADP moves
' each file before parsing it, but it never uploads. Both append to the same punch.adp, which gets
' its header only when created and is archived only after an upload returns 0. Option Compare Text
' makes every = and <> string comparison here case-insensitive, while Contains and IndexOf stay
' case-sensitive.
Option Compare Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Net.Mail
Imports System.ServiceProcess
Imports System.Data.SQLite
Partial Public Module General

    ''' <summary>
    ''' Returns 0 when every step succeeded and -1 when any step reported an error, and punchesSent
    ''' comes back True only when this call's upload returned 0. Most failures only set the result
    ''' to -1 and let collection continue, so later clocks and files are still handled. A stopped
    ''' service, a data file that is gone after its move, and any exception return -1 at once.
    ''' </summary>
    Public Function SendADP(ByRef punchesSent As Boolean) As Integer

        Dim ArchiveDir As String
        Dim RawPunchDir As String
        Dim AEEData As String

        Dim ToADPFile As String

        Dim ADPRawPunchHeading As String

        'positions and lengths of the fields in a punch record
        Dim rawPunchTimeLoc As Integer
        Dim rawPunchTimeLen As Integer
        Dim SwfCardIDLoc As Integer
        Dim CardLen As Integer
        Dim deptLength As Integer
        Dim jobLength As Integer
        Dim deptOffset As Integer
        Dim jobOffset As Integer
        Dim SwfTypeLoc As Integer
        Dim SwfTypeLen As Integer
        Dim SwfTrIdLen As Integer

        Dim Records As Integer

        Dim punchLines() As String
        Dim PunchTime() As String
        Dim ClockId As String
        Dim CardId As String
        Dim lastTipsCardId As String

        Dim FVal As String
        Dim FDeptNo As String
        Dim FJobNo As String

        Dim MsgCode As String
        Dim SreasonPUNCH As String
        Dim SreasonLP As String
        Dim SreasonTR4 As String
        Dim SreasonDEPT As String
        Dim SreasonJOB As String
        Dim SreasonTips As String
        Dim SreasonBIZDate As String
        Dim SreasonAMT As String
        Dim SreasonGRSRcpts As String
        Dim SwfTypeG As String
        Dim SwfTypeW As String
        Dim swfType As String

        Dim ADPPunchTime As String
        Dim codeLoc As Integer
        Dim fieldLoc As Integer
        Dim deptLoc As Integer
        Dim jobLoc As Integer

        Dim loopctr As Integer

        Dim allClockIDs As ArrayList
        Dim allDialUpClocks As ArrayList
        Dim serialClocksToPoll As ArrayList
        Dim allEthernetClocks As ArrayList

        Dim clk As General.Clock
        Dim serialEngineInfo As GalveLor.EngineInfo
        Dim ethernetEngineInfo As GalveLor.EngineInfo
        Dim serialConfig As GalveLor.IxnoNorSerialConfig
        Dim ethernetConfig As GalveLor.IxnoNorEnetConfig
        Dim serialStorage As GalveLor.IxnoNorClockFileStorage
        Dim ethernetStorage As GalveLor.IxnoNorClockFileStorage

        Dim doSerialProcess As Boolean
        Dim doEthernetProcess As Boolean
        Dim ethernetClockCommFailed As Boolean
        Dim res As Integer
        Dim reg As Integer
        Dim uploadStatus As Integer
        Dim fileUp As ADPFileUp.HttpFile
        Dim clock As Clock
        Dim sResponse As String
        Dim i As Integer

        Dim PunchDataDir As String
        Dim PunchFileName As String
        Dim PunchFilePath As String
        Dim newFileName As String
        Dim fileCtr As Integer
        Dim myClock As General.Clock
        Dim clockSelected As Boolean

        Dim ADPOut As StreamWriter
        Dim objParseFile As StreamReader
        Dim dataLine As String
        Dim curTime As DateTime
        Dim sentTime As DateTime
        Dim sentFileName As String

        Dim FullPunchFileName As String
        Dim drFilesFound As DirectoryInfo
        Dim dnFilesFound() As FileInfo
        Dim dn As FileInfo

        ' The function name serves as the running result: error paths below set it to -1 and the
        ' final Return hands back whatever it holds, so it must start at 0.
        SendADP = 0

        ArchiveDir = Application.StartupPath & strArchive
        ' RawPunchDir is built from strRawPunch. It is the directory data files are moved into
        ' before parsing, and it must end with a path separator because file names are appended to
        ' it directly.
        RawPunchDir = Application.StartupPath & strRawPunch

        AEEData = My.Settings.AEEDataPath

        ' This is the full path of the punch file. It collects records across
        ' data files and across calls, and it is moved away only after a successful upload.
        ToADPFile = Application.StartupPath & "\Files\ToADP\punch.adp"

        ' Written only as the first line of a newly created punch.adp. Every row built below has
        ' exactly seven comma-separated fields to match it: for a punch line,
        ' "time,clock,card,SC,,," gives the code followed by three empty fields.
        ADPRawPunchHeading = "PUNCHTIME,DCTADDRESS,BADGE,TIMEPUNCHCODE,DEFINEDFIELD11,DEFINEDFIELD16,DEFINEDFIELD17"

        ' Field positions are zero-based Substring indexes into a raw line: the raw time is the 12
        ' characters from index 9, the card ID is the 9 characters from index 29, and the card
        ' type flag is the single character at index 27. deptLength and jobLength are only
        ' defaults, replaced by each clock's own lengths before its file is parsed.
        rawPunchTimeLoc = 9
        rawPunchTimeLen = 12
        ClockId = ""
        SwfCardIDLoc = 29
        CardLen = 9
        deptLength = 9
        jobLength = 8
        CardId = ""
        lastTipsCardId = ""
        ' Dept and job offsets count from the start of their tags: "**DEPT**" is 8 characters, so
        ' an offset of 15 starts the field 7 characters after the tag ends. "**JOB**" is 7
        ' characters, so 14 also lands 7 characters after its end.
        deptOffset = 15
        jobOffset = 14
        SwfTypeLoc = 27
        SwfTypeLen = 1
        SwfTrIdLen = 7

        ' Only lines containing MsgCode are parsed. Each code written to a row is read at the
        ' tag's index plus 2, which skips the leading "**", with a length equal to the tag name: 2
        ' for "SC" or "LP", 3 for "TR4", 4 for "TIPS" and 7 for "GRRCPTS". The code column
        ' therefore repeats the tag name.
        MsgCode = "PN00"
        SreasonPUNCH = "**SC**"
        SreasonLP = "**LP**"
        SreasonTR4 = "**TR4**"
        SreasonDEPT = "**DEPT**"
        SreasonJOB = "**JOB**"
        SreasonTips = "**TIPS**"
        SreasonBIZDate = "**DATE**"
        SreasonAMT = "**AMT**"
        SreasonGRSRcpts = "**GRRCPTS**"
        SwfTypeG = "G"
        SwfTypeW = "W"
        FJobNo = "1"
        FDeptNo = "0000"
        FVal = ""

        Try
            res = 0
            doSerialProcess = False
            doEthernetProcess = False
            clk = Nothing
            allDialUpClocks = New ArrayList
            allEthernetClocks = New ArrayList
            serialClocksToPoll = New ArrayList
            allClockIDs = New ArrayList
            sResponse = ""
            ethernetEngineInfo = Nothing
            serialEngineInfo = Nothing
            ethernetConfig = Nothing
            serialConfig = Nothing
            ethernetStorage = Nothing
            serialStorage = Nothing

            putMsg(".....COLLECTION STARTED", "", False)
            ' Cleared at the start of every call so the caller sees True only for an upload made
            ' by this call.
            punchesSent = False

            ' Without the service nothing is polled, parsed or uploaded, and this is the one check
            ' that stops collection before any file is touched.
            If IsGalveLorRunning(False) = False Then
                sendADP_CommError("ERROR: IxnoNor Service is not running while collection attempted", "Collect/Send", True)
                Return -1
            End If

            calledFromComMgr = ComMgrRunning

            ManageEnrollments.calledFromCollectingPunches = True

            ' buildMasterEnrollmentDB fills allClockIDs, which is checked against the dial-up
            ' clocks further down; a nonzero result is only logged and collection goes on.
            If ManageEnrollments.buildMasterEnrollmentDB(allClockIDs) <> 0 Then

                debugWTL(DebugLevels.Critical, "SendADP ERROR: function buildMasterEnrollmentDB() had errors.")

            End If

            ' The loop below reads ClockDBComm, ClockDBList and ClockDBBiometrics with the same
            ' index, so the three are treated as parallel lists describing the same clock.
            GetClockDBList()

            ' A non-Nothing selectedClocks limits collection to the named clocks and is also used
            ' later to filter data files, while Nothing means every clock in the database. In both
            ' branches comm type "D" or "M" marks a dial-up clock and "E" an Ethernet clock; any
            ' other type is left out of both lists.
            If Not selectedClocks Is Nothing Then

                For Each element As String In selectedClocks

                    ' Selected entries are clock names, so this lookup is by "Name", while later
                    ' lookups use "ClockID".
                    GetClock(element, "Name", clk)
                    If clk.CommType = "D" Or clk.CommType = "M" Then 'DialUp Clock
                        ' Biometric dial-up clocks are left out of PollSerial but stay in
                        ' allDialUpClocks, so their data files are still read from the serial
                        ' directory.
                        If clk.Biometrics = NOBIOMETRICS Then
                            serialClocksToPoll.Add(clk.ClockID)
                        End If

                        doSerialProcess = True
                        allDialUpClocks.Add(clk.ClockID)

                    ElseIf clk.CommType = "E" Then

                        doEthernetProcess = True
                        allEthernetClocks.Add(clk.ClockID)

                    End If

                Next

            Else

                For i = 0 To ClockDBComm.Count - 1

                    If ClockDBComm(i) = "D" Or ClockDBComm(i) = "M" Then 'DialUp Clock

                        doSerialProcess = True
                        allDialUpClocks.Add(ClockDBList(i))

                        If ClockDBBiometrics(i) = NOBIOMETRICS Then

                            serialClocksToPoll.Add(ClockDBList(i))

                        End If

                    ElseIf ClockDBComm(i) = "E" Then

                        doEthernetProcess = True

                        allEthernetClocks.Add(ClockDBList(i))

                    End If

                Next

            End If

            ' Each ID in allClockIDs that also belongs to a dial-up clock is reported as a
            ' communication failure and sets the result to -1. Polling still goes ahead
            ' afterwards.
            If allDialUpClocks.Count <> 0 And allClockIDs.Count <> 0 Then

                For i = 0 To allClockIDs.Count - 1

                    If allDialUpClocks.Contains(allClockIDs(i)) Then

                        sendADP_CommError("Failed to communicate with clockID " & allClockIDs(i).ToString, "", True)
                        SendADP = -1

                    End If

                Next

            End If

            'Connect and Poll Serial Clocks sequentially
            If doSerialProcess And allDialUpClocks.Count > 0 Then

                ' The engine is found by name and its storage by EngineID; the storage's
                ' DataDirectory is what the second pass reads.
                serialEngineInfo = GetIxnoNorEngineInfo(strSerialEngineName)

                If Not serialEngineInfo Is Nothing Then

                    serialStorage = GetIxnoNorDataStorage(serialEngineInfo.EngineID)

                End If

                ' Clearing doSerialProcess keeps the second pass from reading serialStorage
                ' while it is Nothing.
                If serialStorage Is Nothing Then

                    sendADP_CommError("ERROR: Unable to retrieve Serial engine configuration. Continuing anyway.", "Collect/Send", True)
                    doSerialProcess = False
                    SendADP = -1

                Else

                    ' Only non-biometric dial-up clocks are polled. A nonzero result is reported,
                    ' but the serial data directory is still read in the second pass.
                    res = PollSerial(serialClocksToPoll)

                    If Not res = 0 Then

                        sendADP_CommError("ERROR: Polling 1 or more serial clocks failed. Continuing anyway.", "Collect/Send", True)
                        SendADP = -1

                    End If

                End If

            End If

            ' One flag covers every Ethernet clock, so failures from any number of clocks produce
            ' a single error message after the loop.
            ethernetClockCommFailed = False

            If doEthernetProcess And allEthernetClocks.Count > 0 Then

                ethernetEngineInfo = GetIxnoNorEngineInfo(strEthernetEngineName)

                If Not ethernetEngineInfo Is Nothing Then

                    ethernetStorage = GetIxnoNorDataStorage(ethernetEngineInfo.EngineID)

                End If

                ' Clearing doEthernetProcess keeps the first pass away from ethernetStorage. Clocks
                ' are still sent the register command below.
                If ethernetStorage Is Nothing Then

                    sendADP_CommError("ERROR: Unable to retrieve Ethernet engine configuration. Continuing anyway.", "Collect/Send", True)
                    SendADP = -1
                    doEthernetProcess = False

                End If

                ' Each Ethernet clock is looked up by ID, and the "SR11" command is sent with
                ' REGISTER_CLOCK only when GetClock returns 1. A nonzero reply from
                ' sendCommandAndWait marks communication as failed, but the remaining clocks are
                ' still contacted.
                For i = 0 To allEthernetClocks.Count - 1

                    clock = Nothing

                    reg = GetClock(allEthernetClocks(i).ToString, "ClockID", clock)

                    If reg = 1 Then

                        reg = sendCommandAndWait(clock, "SR11", sResponse, 3, REGISTER_CLOCK, False)

                        If Not reg = 0 Then

                            ethernetClockCommFailed = True

                        End If

                    End If

                Next

                If ethernetClockCommFailed = True Then

                    sendADP_CommError("ERROR: Failed to communicate with 1 or more Ethernet clocks. Continuing anyway.", "Collect/Send", True)
                    SendADP = -1

                End If

            End If

            'first pass: Ethernet engine data directory, second pass: Serial engine data directory
            loopctr = 0
            ' The Ethernet directory is read first, then the serial one. A pass whose process flag
            ' is False leaves PunchDataDir as Nothing and skips the directory scan.
            For loopctr = 0 To 1

                ' Reset on each pass so a directory from the first pass is not read again in the
                ' second.
                PunchDataDir = Nothing

                If loopctr = 0 Then

                    If doEthernetProcess Then

                        ' When checkProcess(AEE) returns 0, the Ethernet engine is started. If that
                        ' fails, the error is reported and the data directory is still read.
                        If checkProcess(AEE) = 0 Then

                            If Not StartIxnoNorEngine(strEthernetEngineName) Then

                                sendADP_CommError("ERROR: Unable to start Ethernet engine for collection. Continuing anyway.", "Collect/Send", True)
                                SendADP = -1

                            End If

                        End If

                        ' ethernetStorage is not Nothing here, because doEthernetProcess was
                        ' cleared when the storage could not be retrieved.
                        PunchDataDir = ethernetStorage.DataDirectory

                    End If

                Else

                    If doSerialProcess Then

                        ' serialStorage is likewise not Nothing here, because doSerialProcess was
                        ' cleared when it could not be retrieved.
                        PunchDataDir = serialStorage.DataDirectory

                    End If

                End If

                If Not PunchDataDir Is Nothing Then

                    drFilesFound = New DirectoryInfo(PunchDataDir)
                    ' Only files matching "*.dat" are seen; files that appear after this listing
                    ' wait for the next call.
                    dnFilesFound = drFilesFound.GetFiles("*.dat")

                    ' Each directory starts with one-element arrays. The first record of a file
                    ' shrinks them back to one element and each further record grows them by one,
                    ' so after a file with records the arrays hold just that file's rows for the
                    ' sort and write below.
                    ReDim Preserve punchLines(0)
                    ReDim Preserve PunchTime(0)

                    PunchFilePath = String.Empty

                    For Each dn In dnFilesFound

                        FullPunchFileName = dn.FullName

                        ' The file is checked again because it may have gone between the directory
                        ' listing and this point.
                        If File.Exists(FullPunchFileName) Then

                            PunchFileName = String.Empty
                            PunchFileName = Path.GetFileName(FullPunchFileName)

                            ' String.Contains is case-sensitive, so only that exact spelling is
                            ' skipped, and the skipped file stays in the data directory.
                            If PunchFileName.Contains("SerialScript.dat") Then
                                Continue For
                            End If

                            myClock = Nothing

                            ' The clock ID comes from the file name. A file whose clock is not
                            ' found is reported and skipped without being moved, so it stays in
                            ' the data directory and is found again on every later call.
                            If GetClock(ClockIDFromFileName(PunchFileName), "ClockID", myClock) = 1 Then

                                ' The clock's own dept and job field lengths replace the defaults
                                ' and stay in effect for later files until another clock overrides
                                ' them.
                                deptLength = myClock.DeptLength
                                jobLength = myClock.JobLength

                                clockSelected = False

                                ' When selectedClocks is set, a file is processed only if its
                                ' clock's name is among the selected names, compared
                                ' case-insensitively, and an empty selection skips every file.
                                ' Skipped files are not moved and remain for a later call.
                                If Not selectedClocks Is Nothing Then

                                    If selectedClocks.Count = 0 Then
                                        Continue For
                                    End If

                                    For Each selName As String In selectedClocks
                                        If selName = myClock.ClockName Then
                                            clockSelected = True
                                        End If
                                    Next

                                    If Not clockSelected Then
                                        Continue For
                                    End If

                                End If

                            Else

                                sendADP_CommError("SendADP: Data file '" & PunchFileName & "' exists, but there is no related clock in the clock database. Data file not processed.", "", True)
                                SendADP = -1
                                Continue For

                            End If

                            ' This clock ID fills the second column of every row from this file.
                            ClockId = myClock.ClockID

                            ' move the data file into the raw punch directory under a unique name
                            PunchFilePath = RawPunchDir & PunchFileName
                            ' Finds a free name in the raw punch directory. If "123.dat" is
                            ' already there, the last 4 characters (".dat") are cut off and
                            ' "123_0.dat", "123_1.dat" and so on are tried until one is free.
                            ' fileCtr restarts at 0 for every file.
                            fileCtr = 0
                            While File.Exists(PunchFilePath)
                                newFileName = PunchFileName.Substring(0, PunchFileName.Length - 4) & "_" & fileCtr.ToString & ".dat"
                                PunchFilePath = RawPunchDir & newFileName
                                fileCtr = fileCtr + 1
                            End While

                            ' The file leaves the engine directory before it is parsed. If parsing
                            ' then throws, the file stays in the raw punch directory, which is the
                            ' directory ProcessRawPunch scans.
                            File.Move(FullPunchFileName, PunchFilePath)
                            debugWTL(DebugLevels.Info, "Move " & FullPunchFileName & " to " & PunchFilePath)

                            ' A missing file after the move ends the whole call with -1. Rows
                            ' already written to punch.adp from earlier files stay there for a
                            ' later upload.
                            If Not File.Exists(PunchFilePath) Then
                                Console.Write("Fatal: Input File Missing")
                                sendADP_CommError("Fatal: Input File Missing - " & PunchFilePath, "", True)
                                Return -1
                            End If

                            ' read each file for individual punch records
                            Records = 0
                            ' The reader is closed after the file's last line, or in the Catch
                            ' block if parsing throws.
                            objParseFile = New StreamReader(PunchFilePath)

                            While Not objParseFile.EndOfStream

                                If objParseFile.Peek() <> -1 Then

                                    dataLine = objParseFile.ReadLine()

                                    ' Blank lines are skipped before any field is read.
                                    If String.IsNullOrEmpty(dataLine) Then
                                        Continue While
                                    End If

                                    ' An Action line is skipped even though it contains MsgCode,
                                    ' so it adds no record.
                                    If dataLine.Contains(MsgCode) Then

                                        'skip the Actions
                                        If dataLine.Contains("<Action>") Then
                                            Continue While
                                        End If

                                        debugWTL(DebugLevels.Info, dataLine)

                                        ' Each accepted line adds one slot to both arrays, keeping
                                        ' PunchTime and punchLines the same length.
                                        ReDim Preserve punchLines(Records)
                                        ReDim Preserve PunchTime(Records)

                                        ' Starts empty, so a line that matches none of the tags
                                        ' below still counts as a record and is written as an
                                        ' empty line.
                                        punchLines(Records) = ""

                                        ' Receipts lines take no card ID from their own text. For
                                        ' other lines the 9-character card ID is read; when the
                                        ' clock has no proximity card file and the type flag is G
                                        ' or W in either case, only its last five characters are
                                        ' kept behind "0000", so "123456789" becomes "000056789".
                                        If Not dataLine.Contains(SreasonGRSRcpts) Then

                                            CardId = dataLine.Substring(SwfCardIDLoc, CardLen)

                                            If String.IsNullOrEmpty(myClock.ProximityCardFile) Then
                                                swfType = dataLine.Substring(SwfTypeLoc, SwfTypeLen)
                                                If swfType = SwfTypeG Or swfType = SwfTypeW Then
                                                    CardId = "0000" & CardId.Substring(4, 5)
                                                End If
                                            End If

                                        End If

                                        ' The sort key is the 12-character raw time. "**SC**" is
                                        ' looked for first and "**LP**" only when SC is absent,
                                        ' and the row ends with three empty fields. Any punch line
                                        ' clears lastTipsCardId, so later receipts lines do not
                                        ' reuse an older tips card.
                                        If dataLine.Contains(SreasonPUNCH) Or dataLine.Contains(SreasonLP) Then
                                            lastTipsCardId = ""
                                            codeLoc = -1
                                            codeLoc = dataLine.IndexOf(SreasonPUNCH)
                                            If codeLoc = -1 Then
                                                codeLoc = dataLine.IndexOf(SreasonLP)
                                            End If

                                            ADPPunchTime = dataLine.Substring(rawPunchTimeLoc, rawPunchTimeLen)
                                            PunchTime(Records) = ADPPunchTime

                                            punchLines(Records) = myFormatDate(ADPPunchTime) & ","
                                            punchLines(Records) = punchLines(Records) & ClockId & "," & CardId & "," & dataLine.Substring(codeLoc + 2, 2) & ",,,"
                                        End If

                                        'TR4 Record
                                        If dataLine.Contains(SreasonTR4) Then
                                            lastTipsCardId = ""
                                            codeLoc = -1
                                            codeLoc = dataLine.IndexOf(SreasonTR4)

                                            ADPPunchTime = dataLine.Substring(rawPunchTimeLoc, rawPunchTimeLen)
                                            PunchTime(Records) = ADPPunchTime

                                            punchLines(Records) = myFormatDate(ADPPunchTime) & ","
                                            punchLines(Records) = punchLines(Records) & ClockId & "," & CardId & "," & dataLine.Substring(codeLoc + 2, 3) & ",,"

                                            If dataLine.Contains(SreasonDEPT) Then
                                                deptLoc = dataLine.IndexOf(SreasonDEPT) + deptOffset
                                                punchLines(Records) = punchLines(Records) & dataLine.Substring(deptLoc, deptLength) & ","
                                            Else
                                                punchLines(Records) = punchLines(Records) & ","
                                            End If

                                            If dataLine.Contains(SreasonJOB) Then
                                                jobLoc = dataLine.IndexOf(SreasonJOB) + jobOffset
                                                punchLines(Records) = punchLines(Records) & dataLine.Substring(jobLoc, jobLength)
                                            End If
                                        End If

                                        ' Tips lines are keyed by business date instead of raw
                                        ' time: 6 characters from 17 past the start of "**DATE**",
                                        ' which is 9 characters after the tag ends. The amount is
                                        ' 7 characters from 14 past the start of "**AMT**". The
                                        ' card ID is remembered for the receipts lines that
                                        ' follow.
                                        If dataLine.Contains(SreasonTips) Then
                                            lastTipsCardId = ""
                                            codeLoc = -1
                                            codeLoc = dataLine.IndexOf(SreasonTips)
                                            fieldLoc = dataLine.IndexOf(SreasonBIZDate)

                                            ADPPunchTime = dataLine.Substring(fieldLoc + 17, 6)
                                            PunchTime(Records) = ADPPunchTime

                                            punchLines(Records) = myFormatDate(ADPPunchTime) & ","

                                            lastTipsCardId = CardId
                                            punchLines(Records) = punchLines(Records) & ClockId & "," & CardId & "," & dataLine.Substring(codeLoc + 2, 4) & ","

                                            fieldLoc = dataLine.IndexOf(SreasonAMT)
                                            punchLines(Records) = punchLines(Records) & dataLine.Substring(fieldLoc + 14, 7) & ",,"
                                        End If

                                        ' A line can match several tags. Each block rebuilds
                                        ' punchLines(Records) from scratch, so the last matching
                                        ' block decides the output, and receipts come last.
                                        If dataLine.Contains(SreasonGRSRcpts) Then
                                            codeLoc = -1
                                            codeLoc = dataLine.IndexOf(SreasonGRSRcpts)
                                            fieldLoc = dataLine.IndexOf(SreasonBIZDate)

                                            ADPPunchTime = dataLine.Substring(fieldLoc + 17, 6)
                                            PunchTime(Records) = ADPPunchTime

                                            punchLines(Records) = myFormatDate(ADPPunchTime) & ","
                                            ' Receipts lines carry no card ID of their own.
                                            ' lastTipsCardId holds the card from the last tips line
                                            ' and is cleared by any punch or TR4 line. It is not
                                            ' cleared between files, so the value can come from an
                                            ' earlier file.
                                            punchLines(Records) = punchLines(Records) & ClockId & "," & lastTipsCardId & "," & dataLine.Substring(codeLoc + 2, 7) & ","

                                            ' Receipts amounts are read from the same offset after
                                            ' "**AMT**" as tips amounts, but they are 9 characters
                                            ' long instead of 7.
                                            fieldLoc = dataLine.IndexOf(SreasonAMT)
                                            punchLines(Records) = punchLines(Records) & dataLine.Substring(fieldLoc + 14, 9) & ",,"
                                        End If

                                        debugWTL(DebugLevels.Info, punchLines(Records))

                                        ' Counted even when no tag matched, so Records always
                                        ' equals the number of accepted MsgCode lines.
                                        Records = Records + 1

                                    End If

                                End If

                            End While

                            myClock = Nothing
                            ' Closed here because the data file is moved to the archive below.
                            objParseFile.Close()

                            ' Keys are compared as strings: the 12-character raw time for punch
                            ' and TR4 lines, and the 6-character business date for tips and
                            ' receipts lines. Each punchLines entry moves with its key, so the two
                            ' arrays stay paired.
                            Array.Sort(PunchTime, punchLines)

                            'write Punches to 'punch.adp' file
                            If Records > 0 Then

                                ' An existing punch.adp is appended to without a new header, so it
                                ' collects rows from every file and every call until a successful
                                ' upload moves it away.
                                If File.Exists(ToADPFile) Then
                                    ADPOut = New StreamWriter(ToADPFile, True)
                                Else
                                    ADPOut = New StreamWriter(ToADPFile, False)
                                    ADPOut.Write(ADPRawPunchHeading)
                                    ADPOut.WriteLine()
                                End If

                                debugWTL(DebugLevels.Info, "Parsed Records: " & Records)
                                ' Only the first Records entries are written, in sorted order.
                                For i = 0 To Records - 1
                                    ADPOut.Write(punchLines(i))
                                    ADPOut.WriteLine()

                                    debugWTL(DebugLevels.Info, punchLines(i))
                                Next

                                ADPOut.Close()

                            End If

                            'move the processed data file to the archive and rename it with a time stamp
                            PunchFileName = Path.GetFileName(PunchFilePath)

                            curTime = DateTime.Now
                            ' Every parsed file is archived, even one with no records. The name is
                            ' "ADP", then the time as two-digit day, abbreviated month name,
                            ' two-digit year and 24-hour hours, minutes and seconds, then "_" and
                            ' the raw punch file name, all joined directly to strArchiveRawPunch.
                            File.Move(PunchFilePath, Application.StartupPath & strArchiveRawPunch & "ADP" & curTime.ToString("ddMMMyyHHmmss") & "_" & PunchFileName)

                        End If

                    Next

                End If

            Next

            'send the punch file
            fileUp = New ADPFileUp.HttpFile
            uploadStatus = 0

            ' punch.adp is uploaded whenever it exists, so rows left from an earlier call whose
            ' upload failed are sent together with this call's rows.
            If File.Exists(ToADPFile) Then

                uploadStatus = fileUp.UploadPunchFile(ToADPFile)
                debugWTL(DebugLevels.Critical, "FileUp Upload Status =" & uploadStatus)

                ' Only status 0 counts as success: the confirmation is kept in myConf, punch.adp
                ' is archived so the next call starts a new file with a header, and the comm error
                ' flag is cleared. Any other status leaves punch.adp in place for the next
                ' attempt.
                If uploadStatus = 0 Then

                    punchesSent = True
                    myConf = fileUp.Confirmation
                    debugWTL(DebugLevels.Critical, "FileUp Confirmation =" & myConf)

                    sentTime = DateTime.Now
                    sentFileName = String.Empty
                    sentFileName = Path.GetFileName(ToADPFile)
                    ' The archived name follows the raw file pattern: "ADP", the time stamp, "_"
                    ' and "punch.adp", placed under strArchiveToPRIRORIO.
                    File.Move(ToADPFile, Application.StartupPath & strArchiveToPRIRORIO & "ADP" & sentTime.ToString("ddMMMyyHHmmss") & "_" & sentFileName)
                    sentTime = Nothing

                    SetCommErrorFlag(False)

                Else

                    sendADP_CommError("FileUP transfer failed.", "", True)
                    SendADP = -1

                End If

            End If

            fileUp = Nothing

            Return SendADP

        Catch ex As Exception

            ' Any exception from parsing, writing or moving ends the call with -1 after the full
            ' exception is logged. Files already moved stay where they are, so a file stopped
            ' mid-parse remains in the raw punch directory.
            debugWTL(DebugLevels.Critical, ex.ToString)

            If Not objParseFile Is Nothing Then objParseFile.Close()

            sendADP_CommError("SendADP: Fatal File Exception.", "", True)

            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Parses every "*.dat" file in the raw punch directory with the same line layout as SendADP,
    ''' appends the rows to the same punch.adp, and archives each file that yielded at least one
    ''' record. It differs from SendADP in reading the card ID at index 31, applying no clock
    ''' selection, not skipping Action lines and not uploading. Returns 0 after all files, or -1
    ''' when an exception stops the loop.
    ''' </summary>
    Private Function ProcessRawPunch() As Integer

        Dim DirForRawPunches As String
        Dim ArchiveDir As String
        Dim ClockId As String
        Dim CardId As String
        Dim lastTipsCardId As String

        Dim ADPRawPunchHeading As String

        'positions and lengths of the fields in a punch record
        Dim rawPunchTimeLoc As Integer
        Dim rawPunchTimeLen As Integer
        Dim SwfCardIDLoc As Integer
        Dim CardLen As Integer
        Dim deptLength As Integer
        Dim jobLength As Integer
        Dim deptOffset As Integer
        Dim jobOffset As Integer
        Dim SwfTypeLoc As Integer
        Dim SwfTypeLen As Integer
        Dim SwfTrIdLen As Integer

        Dim Records As Integer

        Dim FVal As String
        Dim FDeptNo As String
        Dim FJobNo As String

        Dim MsgCode As String
        Dim SreasonPUNCH As String
        Dim SreasonLP As String
        Dim SreasonTR4 As String
        Dim SreasonDEPT As String
        Dim SreasonJOB As String
        Dim SreasonTips As String
        Dim SreasonBIZDate As String
        Dim SreasonAMT As String
        Dim SreasonGRSRcpts As String
        Dim SwfTypeG As String
        Dim SwfTypeW As String
        Dim swfType As String

        Dim ADPPunchTime As String
        Dim codeLoc As Integer
        Dim fieldLoc As Integer
        Dim deptLoc As Integer
        Dim jobLoc As Integer

        Dim ADPOut As StreamWriter
        Dim ADPFName As String

        Dim PunchFileName As String
        Dim objParseFile As StreamReader
        Dim dataLine As String
        Dim punchLines() As String
        Dim PunchTime() As String
        Dim i As Integer

        Dim curTime As DateTime

        Dim FullPunchFileName As String

        ArchiveDir = Application.StartupPath & strArchive
        ' This is the same directory SendADP moves files into before parsing them.
        DirForRawPunches = Application.StartupPath & strRawPunch

        ' Same punch.adp path as SendADP, so rows appended here are sent by SendADP's next upload.
        ADPFName = Application.StartupPath & "\Files\ToADP\punch.adp"

        ADPRawPunchHeading = "PUNCHTIME,DCTADDRESS,BADGE,TIMEPUNCHCODE,DEFINEDFIELD11,DEFINEDFIELD16,DEFINEDFIELD17"

        rawPunchTimeLoc = 9
        rawPunchTimeLen = 12
        ClockId = ""
        ' The card ID here starts at index 31, two characters later than in SendADP; every other
        ' position matches.
        SwfCardIDLoc = 31
        CardLen = 9
        deptLength = 9
        jobLength = 8
        CardId = ""
        lastTipsCardId = ""
        deptOffset = 15
        jobOffset = 14
        SwfTypeLoc = 27
        SwfTypeLen = 1
        SwfTrIdLen = 7

        MsgCode = "PN00"
        SreasonPUNCH = "**SC**"
        SreasonLP = "**LP**"
        SreasonTR4 = "**TR4**"
        SreasonDEPT = "**DEPT**"
        SreasonJOB = "**JOB**"
        SreasonTips = "**TIPS**"
        SreasonBIZDate = "**DATE**"
        SreasonAMT = "**AMT**"
        SreasonGRSRcpts = "**GRRCPTS**"
        SwfTypeG = "G"
        SwfTypeW = "W"
        FJobNo = "1"
        FDeptNo = "0000"
        FVal = ""

        Try

            Dim rawPunchDirInfo As New System.IO.DirectoryInfo(DirForRawPunches)

            Dim ClockPunchFiles() As System.IO.FileInfo

            ClockPunchFiles = rawPunchDirInfo.GetFiles("*.dat")

            ' Same array handling as in SendADP: one element to start, shrunk back on each file's
            ' first record.
            ReDim Preserve punchLines(0)
            ReDim Preserve PunchTime(0)

            FullPunchFileName = String.Empty

            For Each punchFile As FileInfo In ClockPunchFiles

                If System.IO.File.Exists(punchFile.FullName) Then

                    PunchFileName = String.Empty
                    ' punchFile.Name is already only the file name, so GetFileName returns it
                    ' unchanged.
                    PunchFileName = IO.Path.GetFileName(punchFile.Name)

                    ' A fresh Clock is made for each file. The ID taken from the file name is set
                    ' first so that GetClock looks it up, and a file whose name yields no ID is
                    ' skipped and left in place.
                    Dim myClock As New Clock
                    myClock.ClockID = ClockIDFromFileName(PunchFileName)
                    If Not String.IsNullOrEmpty(myClock.ClockID) Then

                        GetClock(myClock.ClockID, "ClockID", myClock)

                        ' Rows from this file carry this ID in their second column.
                        ClockId = myClock.ClockID

                        FullPunchFileName = punchFile.FullName

                        ' read each file for individual punch records
                        Records = 0
                        objParseFile = New StreamReader(FullPunchFileName)

                        While Not objParseFile.EndOfStream

                            If objParseFile.Peek() <> -1 Then

                                dataLine = objParseFile.ReadLine()

                                ' Blank lines fail this test and are skipped. Unlike in SendADP,
                                ' lines containing "<Action>" are parsed as records here.
                                If dataLine.Contains(MsgCode) Then

                                    debugWTL(DebugLevels.Info, dataLine)

                                    ReDim Preserve punchLines(Records)
                                    ReDim Preserve PunchTime(Records)

                                    punchLines(Records) = ""

                                    ' The card ID rules are the same as in SendADP but read from
                                    ' index 31, so "123456789" becomes "000056789" for G or W
                                    ' types when the clock has no proximity card file.
                                    If Not dataLine.Contains(SreasonGRSRcpts) Then

                                        CardId = dataLine.Substring(SwfCardIDLoc, CardLen)

                                        If String.IsNullOrEmpty(myClock.ProximityCardFile) Then
                                            swfType = dataLine.Substring(SwfTypeLoc, SwfTypeLen)
                                            If swfType = SwfTypeG Or swfType = SwfTypeW Then
                                                CardId = "0000" & CardId.Substring(4, 5)
                                            End If
                                        End If

                                    End If

                                    ' Punch and LP rows are built as in SendADP: the raw
                                    ' 12-character time is the sort key, the code has two
                                    ' characters, and three empty fields end the row.
                                    If dataLine.Contains(SreasonPUNCH) Or dataLine.Contains(SreasonLP) Then
                                        lastTipsCardId = ""
                                        codeLoc = -1
                                        codeLoc = dataLine.IndexOf(SreasonPUNCH)
                                        If codeLoc = -1 Then
                                            codeLoc = dataLine.IndexOf(SreasonLP)
                                        End If

                                        ADPPunchTime = dataLine.Substring(rawPunchTimeLoc, rawPunchTimeLen)
                                        PunchTime(Records) = ADPPunchTime

                                        punchLines(Records) = myFormatDate(ADPPunchTime) & ","
                                        punchLines(Records) = punchLines(Records) & ClockId & "," & CardId & "," & dataLine.Substring(codeLoc + 2, 2) & ",,,"
                                    End If

                                    'TR4 Record
                                    If dataLine.Contains(SreasonTR4) Then
                                        ' Dept and job use the fixed lengths 9 and 8 set at the
                                        ' top; this method does not take them from the clock.
                                        lastTipsCardId = ""
                                        codeLoc = -1
                                        codeLoc = dataLine.IndexOf(SreasonTR4)

                                        ADPPunchTime = dataLine.Substring(rawPunchTimeLoc, rawPunchTimeLen)
                                        PunchTime(Records) = ADPPunchTime

                                        punchLines(Records) = myFormatDate(ADPPunchTime) & ","
                                        punchLines(Records) = punchLines(Records) & ClockId & "," & CardId & "," & dataLine.Substring(codeLoc + 2, 3) & ",,"

                                        If dataLine.Contains(SreasonDEPT) Then
                                            deptLoc = dataLine.IndexOf(SreasonDEPT) + deptOffset
                                            punchLines(Records) = punchLines(Records) & dataLine.Substring(deptLoc, deptLength) & ","
                                        Else
                                            punchLines(Records) = punchLines(Records) & ","
                                        End If

                                        If dataLine.Contains(SreasonJOB) Then
                                            jobLoc = dataLine.IndexOf(SreasonJOB) + jobOffset
                                            punchLines(Records) = punchLines(Records) & dataLine.Substring(jobLoc, jobLength)
                                        End If
                                    End If

                                    ' Tips rows are keyed by the 6-character business date after
                                    ' "**DATE**" and carry a 7-character amount. The card ID is
                                    ' kept for the receipts lines that follow.
                                    If dataLine.Contains(SreasonTips) Then
                                        lastTipsCardId = ""
                                        codeLoc = -1
                                        codeLoc = dataLine.IndexOf(SreasonTips)
                                        fieldLoc = dataLine.IndexOf(SreasonBIZDate)

                                        ADPPunchTime = dataLine.Substring(fieldLoc + 17, 6)
                                        PunchTime(Records) = ADPPunchTime

                                        punchLines(Records) = myFormatDate(ADPPunchTime) & ","

                                        lastTipsCardId = CardId
                                        punchLines(Records) = punchLines(Records) & ClockId & "," & CardId & "," & dataLine.Substring(codeLoc + 2, 4) & ","

                                        fieldLoc = dataLine.IndexOf(SreasonAMT)
                                        punchLines(Records) = punchLines(Records) & dataLine.Substring(fieldLoc + 14, 7) & ",,"
                                    End If

                                    ' Receipts lines use the card from the last tips line and a
                                    ' 9-character amount. lastTipsCardId is declared once for the
                                    ' method, so it can carry across files.
                                    If dataLine.Contains(SreasonGRSRcpts) Then
                                        codeLoc = -1
                                        codeLoc = dataLine.IndexOf(SreasonGRSRcpts)
                                        fieldLoc = dataLine.IndexOf(SreasonBIZDate)

                                        ADPPunchTime = dataLine.Substring(fieldLoc + 17, 6)
                                        PunchTime(Records) = ADPPunchTime

                                        punchLines(Records) = myFormatDate(ADPPunchTime) & ","
                                        punchLines(Records) = punchLines(Records) & ClockId & "," & lastTipsCardId & "," & dataLine.Substring(codeLoc + 2, 7) & ","

                                        fieldLoc = dataLine.IndexOf(SreasonAMT)
                                        punchLines(Records) = punchLines(Records) & dataLine.Substring(fieldLoc + 14, 9) & ",,"
                                    End If

                                    debugWTL(DebugLevels.Info, punchLines(Records))

                                    ' Counted for every MsgCode line, so a line matching no tag is
                                    ' written as an empty line.
                                    Records = Records + 1

                                End If

                            End If

                        End While

                        myClock = Nothing

                        ' Closed before the sort and before the file is moved to the archive.
                        objParseFile.Close()

                        ' Pairs each row with its key as in SendADP: raw times for punch and TR4
                        ' rows, business dates for tips and receipts rows.
                        Array.Sort(PunchTime, punchLines)

                        'write Punches to 'punch.adp' file
                        If Records > 0 Then

                            ' Appends without a header when punch.adp exists, so these rows join
                            ' any rows SendADP left waiting for upload.
                            If IO.File.Exists(ADPFName) Then

                                ADPOut = New StreamWriter(ADPFName, True)

                            Else

                                ADPOut = New StreamWriter(ADPFName, False)
                                ADPOut.Write(ADPRawPunchHeading)
                                ADPOut.WriteLine()

                            End If

                            debugWTL(DebugLevels.Info, "Parsed Records: " & Records)
                            For i = 0 To Records - 1

                                ADPOut.Write(punchLines(i))
                                ADPOut.WriteLine()

                                debugWTL(DebugLevels.Info, punchLines(i))
                            Next

                            ADPOut.Close()

                            'move the processed data file to the archive and rename it with a time stamp
                            PunchFileName = IO.Path.GetFileName(FullPunchFileName)

                            curTime = DateTime.Now
                            ' The move sits inside the Records check, so a file with no MsgCode
                            ' records is neither archived nor deleted and is parsed again on every
                            ' call.
                            File.Move(FullPunchFileName, Application.StartupPath & strArchiveRawPunch & "ADP" & curTime.ToString("ddMMMyyHHmmss") & "_" & PunchFileName)

                        End If

                    End If

                End If

            Next

            ' Reached after every listed file has been handled; files skipped above do not change
            ' the result.
            ProcessRawPunch = 0
            Exit Function

        Catch ex As Exception

            ' An exception ends the loop with -1 after logging. Files already archived stay
            ' archived, and the file being parsed stays in the raw punch directory for a later
            ' call.
            debugWTL(DebugLevels.Critical, ex.ToString)

            If Not objParseFile Is Nothing Then objParseFile.Close()

            sendADP_CommError("ProcessRawPunch: Fatal File Exception.", "", True)

            ProcessRawPunch = -1
            Exit Function

        End Try

    End Function

End Module
