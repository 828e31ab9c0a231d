' Queries the clock engines for a time clock's presence, online state and configuration, and sets
' or clears a scheduler comm-error flag file. GetTCStatus reduces the record that GetTCDetails
' finds to NotFound, OffLine or OnLine, and WaitForClockAvailable repeats that check on a timer.
' GetClockStatus first makes sure the right engine is running, then sends a query script and waits
' for the clock's reply file to be rewritten. It then parses that file into the Clock passed by
' reference. Under Option Compare Text, = comparisons and Select Case string matches ignore case,
' while String.Compare, Contains and IndexOf keep their own rules.
Option Compare Text

Imports System.IO
Imports System.Security
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports Microsoft.Win32.TaskScheduler
Imports System.Threading
Imports IXVINOR.TCMUtilities
Imports IXVINOR.GalveLor
Imports System.Data.SQLite

Partial Public Module General

    ' Serial engine scripts:

    ' Calteto Engine Engine names

    Public Function WaitForClockAvailable(ByRef clock As Clock, timeout As Integer, Optional bMustBeOnline As Boolean = False) As TimeClockStatus
        ' Starting at NotFound means that a lookup which never finds the clock is reported as
        ' NotFound.
        Dim status As TimeClockStatus = TimeClockStatus.NotFound
        Dim bDone As Boolean = False
        ' The deadline is an absolute wall-clock time, and timeout is in seconds.
        Dim timeAllowed As DateTime = DateTime.Now + TimeSpan.FromSeconds(timeout)

        Try

            While Not bDone
                status = General.GetTCStatus(clock)
                ' Any result other than NotFound ends the wait, unless bMustBeOnline is set; then
                ' only OnLine ends it. An OffLine result keeps polling and is what gets returned
                ' if the deadline passes.
                If status <> TimeClockStatus.NotFound Then
                    If bMustBeOnline = False Then
                        bDone = True
                    Else
                        bDone = (status = TimeClockStatus.OnLine)
                    End If

                End If

                If bDone = False Then
                    ' The deadline is tested only after a poll, so at least one poll runs even
                    ' with timeout 0, and the wait can overrun by up to one 10-second sleep.
                    ' Example: timeout 25 polls at about 0, 10, 20 and 30 seconds and returns the
                    ' last result.
                    If DateTime.Now < timeAllowed Then
                        Thread.Sleep(10000)
                    Else
                        bDone = True
                    End If
                End If
            End While

            Return status

        Catch ex As Exception
            ' GetTCStatus handles its own errors, so this path logs as critical and reports
            ' NotFound, the same as no clock.
            debugWTL(DebugLevels.Critical, ex.ToString())
            Return TimeClockStatus.NotFound
        End Try

    End Function

    ''' <summary>
    ''' Looks up the engine-side record for a clock by serial number or by ClockID. It returns the
    ''' first matching record, or Nothing when none matches, the engine list is empty or an error
    ''' occurs.
    ''' </summary>
    Public Function GetTCDetails(ByRef clock As Clock, Optional bUseSN As Boolean = False) As ClockDetails
        Dim bMatch As Boolean = False
        Try
            Dim clockDetail As ClockDetails = Nothing

            Dim engineType As String
            ' Only "E" (ethernet) and "D" (direct serial) select an engine here; any other
            ' CommType, including "M", is rejected with a message box and Nothing.
            If (clock.CommType = "E") Then
                'ethernet
                engineType = strEthernetEngineName
            ElseIf clock.CommType = "D" Then
                'direct serial
                engineType = strSerialEngineName
            Else
                MessageBox.Show("Error Unsupported clock communication type.", "TCM", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End If

            Dim engineClocks() As ClockDetails = GetEngineClockDetails(engineType)
            If engineClocks Is Nothing Then Return clockDetail
            If engineClocks.Length = 0 Then Return clockDetail

            For Each clk As ClockDetails In engineClocks
                If bUseSN Then
                    ' Serial matching relies on CompareSerialNumbers, where 0 means equal; name
                    ' matching uses = and so ignores case.
                    If CompareSerialNumbers(clock.ClockSerial, clk.SerialNumber) = 0 Then
                        bMatch = True
                    End If
                Else
                    If clk.Name = clock.ClockID Then
                        bMatch = True
                    End If
                End If

                ' bMatch is never cleared, but the loop exits on the first match, so the first
                ' matching engine record wins.
                If bMatch Then
                    clockDetail = clk
                    Exit For
                End If
            Next

            Return clockDetail

        Catch ex As Exception
            ' Errors show a generic message and yield Nothing, which GetTCStatus turns into
            ' NotFound.
            MessageBox.Show("Error Reading Clock Details.")
            debugWTL(DebugLevels.Info, ex.ToString())
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps the engine's view of a clock to three states: no record gives NotFound, Offline or
    ''' Unknown gives OffLine, and every other engine status counts as OnLine.
    ''' </summary>
    Function GetTCStatus(ByRef clock As Clock, Optional bUseSN As Boolean = False) As TimeClockStatus
        Try
            Dim status As TimeClockStatus = TimeClockStatus.NotFound

            Dim TC As ClockDetails = GetTCDetails(clock, bUseSN)
            If TC IsNot Nothing Then

                ' Unknown is grouped with Offline rather than with NotFound, because the engine
                ' still holds a record for the clock.
                If TC.ClockStatus = ClockStatus.Offline Or TC.ClockStatus = ClockStatus.Unknown Then
                    status = TimeClockStatus.OffLine
                Else
                    status = TimeClockStatus.OnLine
                End If
            End If

            Return status

        Catch ex As Exception
            MessageBox.Show("Error Reading Clock Status.")
            debugWTL(DebugLevels.Info, ex.ToString())
        End Try
        Return TimeClockStatus.NotFound
    End Function

    ''' <summary>
    ''' Registers the FileUp component under this machine's name. It returns the component's numeric
    ''' result, or -1 when the Register call throws.
    ''' </summary>
    Function RegisterPRIRORIO() As Long
        Dim fileup As PRIRORIOFileUp.HttpFile

        ' The FileUp object is created outside the Try, so a failure to create it reaches the caller
        ' instead of returning -1.
        fileup = CreateObject("PRIRORIOFileUp.HttpFile")

        Try
            Dim retcode As Long = fileup.Register(System.Environment.MachineName)

            ' The return code is logged together with its text from the FileUpReturnCodes table.
            debugWTL(DebugLevels.Info, "FileUp Registration Return Code = " & retcode.ToString() & ": " & GetFileUpStatusString(retcode))

            fileup = Nothing
            Return retcode

        Catch ex As Exception
            debugWTL(DebugLevels.Info, ex.ToString())
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Codes that are not in FileUpReturnCodes yield "Unknown status" instead of a
    ''' KeyNotFoundException.
    ''' </summary>
    Private Function GetFileUpStatusString(fileUpStatus As Long) As String
        If FileUpReturnCodes.ContainsKey(fileUpStatus) Then
            Return FileUpReturnCodes(fileUpStatus)
        Else
            Return "Unknown status"
        End If

    End Function

    ''' <summary>
    ''' Identifies a clock through its engine and fills the Clock with ID, IP, MAC, customer number,
    ''' biometric mode and terminal info from the reply file. Returns 0 on ethernet success and -1
    ''' on any failure or exception. On the serial path it returns PutSerialStatusScript's value,
    ''' unless a serial mismatch forces -1. statusString and scriptType are neither read nor set in
    ''' this body.
    ''' </summary>
    Function GetClockStatus(ByRef clock As Clock, ByRef statusString As String, ByRef scriptType As String) As Integer

        Dim datFileName As String = Nothing
        Dim Ret As Integer = 0

        Dim OnlineList() As String = Nothing
        Dim engineClocks() As ClockInfo = Nothing

        Try
            ' "E" takes the ethernet path; every other CommType, including "D" and "M", falls to
            ' Case Else.
            Select Case clock.CommType
                Case "E"
                    'ethernet
                    If String.IsNullOrEmpty(My.Settings.AEEDataPath) Then
                        MessageBox.Show("Error: Missing Configuration Data for AEE. Data Path")
                    End If

                    If String.IsNullOrEmpty(My.Settings.AEEScriptPath) Then
                        MessageBox.Show("Error: Missing Configuration Data for AEE. Script Path")
                    End If

                    ' A stopped service ends the call with -1. The engine is launched only when
                    ' checkProcess reports zero AEE processes.
                    If IsGalveLorRunning(True) = False Then
                        MessageBox.Show("Error: IxnoNor service in not running")
                        Return -1
                    End If

                    If checkProcess(AEE) = 0 Then
                        If StartIxnoNorEngine(strEthernetEngineName) = False Then
                            MessageBox.Show("Error: Unable to start Ethernet engine")
                            Return -1
                        End If
                    End If

                    ' Nothing and an empty array are both reported as no clocks available.
                    engineClocks = GetEngineClocksInfo(strEthernetEngineName, Nothing)
                    If engineClocks Is Nothing Then
                        MessageBox.Show("No clocks are currently available.")
                        Return -1
                    End If

                    If engineClocks.Length = 0 Then
                        MessageBox.Show("No clocks are currently available.")
                        Return -1
                    End If

                    ' OnlineList collects the names of clocks whose status is neither Offline nor
                    ' Unknown, growing by one element per hit through ReDim Preserve.
                    Dim cnt As Integer = 0
                    For Each clkInfo As ClockInfo In engineClocks
                        If clkInfo.Status <> ClockStatus.Offline And clkInfo.Status <> ClockStatus.Unknown Then
                            ReDim Preserve OnlineList(cnt)
                            OnlineList(cnt) = clkInfo.Name
                            cnt = cnt + 1
                        End If
                    Next

                    ' compare online clocks to DB list
                    Dim NewOnlineList() As String = Nothing
                    Dim ndx As Integer = 0
                    Dim foundInDB = 0
                    Dim index As Integer
                    ' OnlineList stays Nothing when no clock qualifies, so Nothing, not a zero
                    ' length, signals the empty case.
                    If OnlineList Is Nothing Then
                        MessageBox.Show("No clocks are online to configure.")
                        Return -1
                    End If

                    ' Drops online names that already appear in ClockDBList. String.Compare with
                    ' two arguments is case-sensitive despite Option Compare Text.
                    For index = 0 To OnlineList.Length - 1
                        foundInDB = 0
                        For idx As Integer = 0 To ClockDBList.Count - 1
                            If String.Compare(OnlineList(index), ClockDBList(idx)) = 0 Then
                                foundInDB = 1
                            End If
                        Next
                        If foundInDB = 0 Then
                            ReDim Preserve NewOnlineList(ndx)
                            NewOnlineList(ndx) = OnlineList(index)
                            ndx = ndx + 1
                        End If
                    Next
                    If NewOnlineList Is Nothing Then
                        MessageBox.Show("No clocks are online to configure.")
                        Return -1
                    End If

                    ' issue clock queries 
                    ' build next set of scripts
                    For index = 0 To NewOnlineList.Length - 1
                        ' There is one reply file per clock per day. For clock "C01" it is
                        ' "<AEEDataPath>\C01_<ddMMMyy>.dat", with the month abbreviation taken
                        ' from the current culture.
                        datFileName = My.Settings.AEEDataPath & "\" & NewOnlineList(index).ToString() & "_" & DateTime.Now.ToString("ddMMMyy") & ".dat"
                        ' The write time before sending is the baseline, and any later change
                        ' means a reply was written. For a missing file GetLastWriteTime returns a
                        ' fixed 1601 value instead of throwing, so creating the file also counts
                        ' as a change.
                        Dim oldFileDate As DateTime = File.GetLastWriteTime(datFileName)
                        Dim pollCount As Integer = 0
                        Dim tNew As DateTime = oldFileDate
                        SendScript(NewOnlineList(index).ToString(), GetSerialNo)

                        ' Polls every 2 seconds and returns -1 once the fifth poll has run, about
                        ' 10 seconds after sending.
                        While oldFileDate = tNew
                            tNew = File.GetLastWriteTime(datFileName)
                            Thread.Sleep(2000)
                            pollCount = pollCount + 1
                            If pollCount > 4 Then
                                MessageBox.Show("Clock " & NewOnlineList(index).ToString() & " is not responding to serial number, check clock communication.")
                                Return -1
                            End If
                        End While
                        Dim oSR As StreamReader = File.OpenText(datFileName)
                        While oSR.Peek <> -1
                            strLine = oSR.ReadLine()
                            ' A marker at position 0 is skipped because of pos > 0. The serial is
                            ' the 12 characters starting 9 past the marker, minus leading zeros
                            ' and surrounding spaces; for example, "000012345678" becomes
                            ' "12345678".
                            Dim pos As Integer = strLine.IndexOf(strSerialNo)
                            If pos > 0 Then
                                strLine = strLine.Substring(pos + 9, 12)
                                strLine = strLine.TrimStart("0"c)
                                strLine = strLine.Trim()
                                Exit While
                            End If
                        End While
                        oSR.Close()
                        ' Without a marker line, strLine keeps whatever it last held and is
                        ' compared as it is. Exit For leaves index on the matched clock.
                        If CompareSerialNumbers(clock.ClockSerial, strLine) = 0 Then
                            Exit For
                        End If
                    Next

                    ' A For loop that runs to completion leaves index at NewOnlineList.Length,
                    ' which is how "not found" is detected here.
                    If index = NewOnlineList.Length Then
                        MessageBox.Show("Clock with Serial Number '" & clock.ClockSerial & "' cannot be found.")
                        Return -1
                    Else
                        clock.ClockID = NewOnlineList(index).ToString()
                    End If

                    ' The serial no should tell us the clock Id: send clock id to AEE
                    Dim oldCfgFileDate As DateTime = File.GetLastWriteTime(datFileName)
                    ' datFileName still names the reply file of the matched clock, so its
                    ' current write time is the baseline for the QueryConfig reply.
                    SendScript(NewOnlineList(index).ToString(), QueryConfig)

                    ' Uses the same five-poll, 2-second wait, this time for the QueryConfig reply
                    ' in the same file.
                    Dim cfgPollCount As Integer = 0
                    Dim tNew1 As DateTime = oldCfgFileDate
                    While oldCfgFileDate = tNew1
                        tNew1 = File.GetLastWriteTime(datFileName)
                        Thread.Sleep(2000)
                        cfgPollCount = cfgPollCount + 1
                        If cfgPollCount > 4 Then
                            MessageBox.Show("Clock " & NewOnlineList(index).ToString() & " is not responding to QueryConfig, check clock communication.")
                            Return -1
                        End If
                    End While

                    Dim index1 As Integer
                    'count the number of lines
                    Dim enetCfgLineCount As Integer = 0
                    ' Reads in two passes: the first counts strEnetcfg lines and the second stops
                    ' on the last one. This leaves strLine on the newest network config record and
                    ' the reader just past it for the record scan. With no such line the second
                    ' pass reads nothing, and strLine keeps the first pass's last line.
                    Dim oSR1 As StreamReader = File.OpenText(datFileName)
                    While oSR1.Peek <> -1
                        strLine = oSR1.ReadLine()
                        If strLine.Contains(strEnetcfg) Then
                            enetCfgLineCount = enetCfgLineCount + 1
                        End If
                    End While
                    oSR1.Close()
                    oSR1 = File.OpenText(datFileName)
                    Dim enetCfgLinesRead As Integer = 0
                    While enetCfgLinesRead < enetCfgLineCount
                        strLine = oSR1.ReadLine()
                        If strLine.Contains(strEnetcfg) Then
                            enetCfgLinesRead = enetCfgLinesRead + 1
                        End If
                    End While
                    ' The IP is the text from the end of strTerm up to, but not including, the
                    ' character before strHost. Example: strTerm of length 5 at 10 and strHost at
                    ' 30 give Substring(15, 14), characters 15 to 28.
                    Dim termpos As Integer = strLine.IndexOf(strTerm)
                    Dim hostpos As Integer = strLine.IndexOf(strHost)
                    If termpos > 0 And hostpos > termpos Then
                        clock.IP = strLine.Substring(termpos + strTerm.Length, hostpos - (termpos + strTerm.Length + 1))
                    Else
                        ' A misplaced pair only warns: clock.IP keeps its old value and the method
                        ' can still return 0.
                        MessageBox.Show("Cannot identify clock, response from clock improperly formatted.")
                    End If
                    ' The MAC is the 12 characters starting 4 past the strMAC marker; termpos is
                    ' reused for this search.
                    termpos = strLine.IndexOf(strMAC)
                    If termpos > 0 Then
                        clock.MacAddr = strLine.Substring(termpos + 4, 12)
                    End If
                    While oSR1.Peek <> -1
                        strLine = oSR1.ReadLine()
                        ' Each remaining line is tagged by 4 characters at REGISTER_CLOCK - 6. A
                        ' line too short for this throws, and the handler returns -1 after the
                        ' Clock may already be partly updated.
                        Dim recordTag As String = strLine.Substring(REGISTER_CLOCK - 6, 4)
                        Select Case recordTag
                            Case "SR12"
                                index1 = strLine.IndexOf(strCustomer)
                                ' The customer number is the 6 characters at REGISTER_CLOCK; the
                                ' strCustomer position in index1 is not used to find it.
                                clock.CustomerNo = strLine.Substring(REGISTER_CLOCK, 6)
                            Case "SR1A"
                                ' strNone is checked first, so a line holding both strNone and
                                ' strIdentify gives None. A line with no known keyword also falls
                                ' back to None.
                                If strLine.Contains(strNone) Then
                                    clock.Biometrics = BiometricMode.None
                                Else
                                    If strLine.Contains(strIdentify) Then
                                        clock.Biometrics = BiometricMode.Identify
                                    ElseIf strLine.Contains(strVerify) Then
                                        clock.Biometrics = BiometricMode.Verify
                                    Else
                                        clock.Biometrics = BiometricMode.None
                                    End If
                                End If

                            Case "SR00"
                                ' index can be reused here because ClockID has already been taken
                                ' from NewOnlineList. The vendor text must appear past position 0.
                                index = strLine.IndexOf("Calteto-Time Systems")
                                If index > 0 Then
                                    Dim TermInfoDelimiter As Char = RS
                                    'Get the first occurrence
                                    index = strLine.IndexOf(TermInfoDelimiter)
                                    ' Create a new string searching from the specified location.
                                    index1 = strLine.IndexOf(TermInfoDelimiter, index + 1)
                                    ' TerminalInfo is everything from the second RS delimiter
                                    ' to the end of the line, with the delimiters at both ends
                                    ' trimmed off.
                                    Dim info As String = strLine.Substring(index1)
                                    info = info.Trim(TermInfoDelimiter)
                                    clock.TerminalInfo = info
                                End If
                            Case Else               ' this is a safe no-processing condition
                        End Select

                    End While
                    oSR1.Close()
                    ' Success is returned even when the IP line was malformed.
                    Return 0

                Case Else
                    ' On the serial path each missing setting is fatal and logged, unlike the
                    ' warnings on the ethernet path.
                    If String.IsNullOrEmpty(My.Settings.AESPunchData) Then
                        MessageBox.Show("Error: Missing Configuration Data for AES. Data Path")
                        debugWTL(DebugLevels.Critical, "Missing Configuration Data for AES. Data Path")
                        Return -1
                    End If

                    If String.IsNullOrEmpty(My.Settings.AESModemScripts) Then
                        MessageBox.Show("Error: Missing Configuration Data for AES. Script Path")
                        debugWTL(DebugLevels.Critical, "Missing Configuration Data for AES. Script Path modem")
                        Return -1
                    End If

                    If String.IsNullOrEmpty(My.Settings.AESDirConScripts) Then
                        MessageBox.Show("Error: Missing Configuration Data for AES. Script Path")
                        debugWTL(DebugLevels.Critical, "Missing Configuration Data for AES. Script Path direct")
                        Return -1
                    End If

                    ' can only do one engine at a time
                    If checkProcess(AES) = 0 Then
                        ' The serial engine is started only when no AES process is running, and a
                        ' failed start returns -1.
                        If StartIxnoNorEngine(strSerialEngineName) = False Then
                            MessageBox.Show("Error: Unable to start Serial engine")
                            Return -1
                        End If
                    End If

                    ' issue clock queries 
                    ' build next set of scripts
                    Dim cName As String = clock.ClockID
                    ' Modem clocks ("M") have one undated reply file per clock; all other serial
                    ' clocks get a dated file per day, like the ethernet path.
                    If clock.CommType = "M" Then
                        datFileName = My.Settings.AESPunchData & "\" & cName & ".dat"
                    Else
                        datFileName = My.Settings.AESPunchData & "\" & cName & "_" & DateTime.Now.ToString("ddMMMyy") & ".dat"
                    End If

                    ' With no earlier reply file there is no write time to compare against.
                    ' Success is then judged only by the script call's return value, with no
                    ' polling.
                    Dim noPriorReplyFile As Integer = 0
                    Dim oldFileDate As DateTime
                    If Not System.IO.File.Exists(datFileName) Then
                        noPriorReplyFile = 1
                    Else
                        oldFileDate = File.GetLastWriteTime(datFileName)
                    End If

                    Dim tNew As DateTime = oldFileDate
                    Dim pollCount As Integer = 0
                    Dim enetCfgLineCount As Integer = 0

                    ' Sends QueryModem.script. Ret becomes the method's result unless a later
                    ' check sets -1, and it is only inspected here when there was no prior reply
                    ' file.
                    Ret = PutSerialStatusScript(clock, "QueryModem.script", defaultSerialScriptDelay)

                    If noPriorReplyFile = 1 Then
                        If Ret = -1 Then
                            MessageBox.Show("Clock: " & clock.ClockName & " Not responding." & vbCrLf & vbCrLf & "Check clock communications.")
                            debugWTL(DebugLevels.Critical, "Clock: " & clock.ClockName & " Not responding.")
                            ' pollCount is always 0 in this branch, since no polling took place.
                            debugWTL(DebugLevels.Critical, " delay = " & pollCount)
                            Return -1
                        End If
                    Else
                        ' With a prior file, waits for its write time to change, polling every 10
                        ' seconds and failing after five polls, about 50 seconds.
                        While oldFileDate = tNew
                            tNew = File.GetLastWriteTime(datFileName)
                            Thread.Sleep(10000)
                            pollCount = pollCount + 1
                            If pollCount > 4 Then
                                MessageBox.Show("Clock: " & clock.ClockName & " Not responding." & vbCrLf & vbCrLf & "Check clock communications.")
                                debugWTL(DebugLevels.Critical, "Clock: " & clock.ClockName & " Not responding.")
                                debugWTL(DebugLevels.Critical, " delay = " & pollCount)
                                Return -1
                            End If
                        End While
                    End If

                    'count the number of lines
                    Dim oSR As StreamReader = File.OpenText(datFileName)
                    ' This is the same two-pass scan as on the ethernet path: count the strEnetcfg
                    ' lines, then stop on the last one so the record scan starts after it.
                    While oSR.Peek <> -1
                        strLine = oSR.ReadLine()
                        If strLine.Contains(strEnetcfg) Then
                            enetCfgLineCount = enetCfgLineCount + 1
                        End If
                    End While
                    oSR.Close()
                    oSR = File.OpenText(datFileName)
                    Dim idx As Integer = 0
                    While idx < enetCfgLineCount
                        strLine = oSR.ReadLine()
                        If strLine.Contains(strEnetcfg) Then
                            idx = idx + 1
                        End If
                    End While
                    Dim pos As Integer = strLine.IndexOf(strTerm)
                    Dim idx1 As Integer = strLine.IndexOf(strHost)
                    ' The IP and MAC are extracted by the same offsets as on the ethernet path,
                    ' and a bad layout only warns.
                    If pos > 0 And idx1 > pos Then
                        clock.IP = strLine.Substring(pos + strTerm.Length, idx1 - (pos + strTerm.Length + 1))
                    Else
                        MessageBox.Show("Cannot identify clock, response from clock improperly formatted.")
                    End If
                    pos = strLine.IndexOf(strMAC)
                    If pos > 0 Then
                        clock.MacAddr = strLine.Substring(pos + 4, 12)
                    End If
                    While oSR.Peek <> -1
                        strLine = oSR.ReadLine()
                        Dim recordTag As String = strLine.Substring(REGISTER_CLOCK - 6, 4)
                        Select Case recordTag
                            Case "SR11"
                                ' On this path the serial check is made against the reply itself.
                                ' A mismatch shows a message and sets Ret to -1, but parsing
                                ' continues, so the Clock still receives the remaining fields.
                                pos = strLine.IndexOf(strSerialNo)
                                If pos > 0 Then
                                    strLine = strLine.Substring(pos + 9, 12)
                                    strLine = strLine.TrimStart("0"c)
                                    strLine = strLine.Trim()
                                    If CompareSerialNumbers(clock.ClockSerial, strLine) <> 0 Then
                                        MessageBox.Show("Clock with Serial Number '" & clock.ClockSerial & "' cannot be found.")
                                        Ret = -1
                                    End If
                                End If
                            Case "SR12"
                                idx = strLine.IndexOf(strCustomer)
                                clock.CustomerNo = strLine.Substring(REGISTER_CLOCK, 6)
                            Case "SR1A"
                                If strLine.Contains(strNone) Then
                                    clock.Biometrics = BiometricMode.None
                                Else
                                    If strLine.Contains(strIdentify) Then
                                        clock.Biometrics = BiometricMode.Identify
                                    ElseIf strLine.Contains(strVerify) Then
                                        clock.Biometrics = BiometricMode.Verify
                                    Else
                                        clock.Biometrics = BiometricMode.None
                                    End If
                                End If
                            Case "SR00"
                                idx = strLine.IndexOf("Calteto-Time Systems")
                                If idx > 0 Then
                                    Dim TermInfoDelimiter As Char = RS
                                    'Get the first occurrence
                                    idx = strLine.IndexOf(TermInfoDelimiter)
                                    ' Create a new string searching from the specified location.
                                    idx1 = strLine.IndexOf(TermInfoDelimiter, idx + 1)
                                    ' Example: for "a<RS>b<RS>info<RS>", the substring from the
                                    ' second RS is "<RS>info<RS>", which trims to "info".
                                    Dim info As String = strLine.Substring(idx1)
                                    info = info.Trim(TermInfoDelimiter)
                                    clock.TerminalInfo = info
                                End If
                            Case Else               ' this is a safe no-processing condition
                        End Select
                    End While
                    oSR.Close()
                    ' The reader is closed only on this normal path; an exception in the scan
                    ' skips the Close calls.
                    Return Ret
            End Select

        Catch ex As Exception
            debugWTL(DebugLevels.Info, ex.ToString())
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Records a pending comm-error notification as the existence of schedCommErrNotifyFlagFile.
    ''' True creates an empty file if none exists and False deletes it if present, so repeated calls
    ''' with the same value change nothing.
    ''' </summary>
    Sub SetCommErrorFlag(ByVal state As Boolean)
        Try

            ' lock table
            SyncLock lockObject
                ' Holding lockObject keeps the existence check and the create or delete together
                ' against other code that takes the same lock.
                If state = False Then 'Comm error is reset
                    If IO.File.Exists(schedCommErrNotifyFlagFile) = True Then
                        'Remove the notification flag file since comm error is reset
                        IO.File.Delete(schedCommErrNotifyFlagFile)
                    End If
                Else ' Set a comm error notification flag
                    If IO.File.Exists(schedCommErrNotifyFlagFile) = False Then
                        ' The new stream is closed at once, because only the file's existence
                        ' carries meaning.
                        Dim conNotifyFS As FileStream = IO.File.Create(schedCommErrNotifyFlagFile)
                        If Not (conNotifyFS Is Nothing) Then
                            conNotifyFS.Close()
                        End If
                    End If
                End If
            End SyncLock


        Catch ex As Exception
            ' Failures are logged and not rethrown, so callers cannot tell whether the flag
            ' changed.
            debugWTL(DebugLevels.Critical, "Unable to update the Comm Error Flag")
            debugWTL(DebugLevels.Errors, ex.ToString())
        End Try
    End Sub

End Module
