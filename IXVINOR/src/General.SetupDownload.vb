Option Compare Text

Imports TCMUtils
Imports System.IO

Partial Public Module General

#Region "Formatting Functions"
    Public Function myFormatDate(ByRef strDate As String) As String
        Dim formattedDate As String
        Dim strMonth, strDay, strYear, stringHour, stringMin As String
        Dim strSec As String
        Try
            formattedDate = ""

            ' Any length other than 6 or 12 returns an empty string, and so does any exception.
            If strDate.Length < 6 Then
                Return formattedDate

            ElseIf strDate.Length = 6 Then

                strMonth = strDate.Substring(0, 2)
                strDay = strDate.Substring(2, 2)
                strYear = strDate.Substring(4, 2)
                formattedDate = (strMonth + "/" + strDay + "/" + "20" + strYear + " " & "00" & ":" & "00" & ":" & "00")

            ElseIf strDate.Length = 12 Then

                strMonth = strDate.Substring(2, 2)
                strDay = strDate.Substring(4, 2)
                strYear = strDate.Substring(0, 2)

                formattedDate = (strMonth + "/" + strDay + "/" + "20" + strYear + " ")

                stringHour = strDate.Substring(6, 2)
                stringMin = strDate.Substring(8, 2)
                ' REGISTER_CLOCK is 10, which is where the seconds pair starts in a 12-character
                ' stamp. Build_L05C00_Cmd uses the same constant as the enrollment field index, so
                ' changing it moves both.
                strSec = strDate.Substring(REGISTER_CLOCK, 2)
                formattedDate = (formattedDate + stringHour + ":" + stringMin + ":" + strSec)

            Else
                formattedDate = ""
            End If
            Return formattedDate

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
            Return ""
        End Try
    End Function

#End Region

    Public Function PollSerial(Optional ByVal serialClockIDList As ArrayList = Nothing) As Integer
        ' Process is list of clocks with comm type 'M' or 'D'. 
        '  ... for each clock get a ClockAES object
        '  ... Put Serial status script into the AES Modem scripts folder

        Dim retVal As Integer = 0
        Dim Clk As Clock
        Dim ErrStr As String = String.Empty
        Dim idx As Integer
        Dim retDelay As Integer

        ' Both serial script folders must be configured, or nothing is queued and -1 is returned.
        If String.IsNullOrEmpty(My.Settings.AESModemScripts) = True _
          Then
            putMsg("Configuration for AES is not complete. Please Go to Advanced Settings and Configure AES.", "PollSerial", False)
            Return -1
        End If

        If String.IsNullOrEmpty(My.Settings.AESDirConScripts) = True Then
            putMsg("Configuration for AES is not complete. Please Go to Advanced Settings and Configure AES.", "PollSerial", False)
            Return -1
        End If

        'Get the list of serial clocks in the database. This was stored in ClockDB.INI as save from the TCM clock database. 
        ' See descriptiong of DB CLock list in Import and Export.
        GetClockDBList()

        'Gets fresh list of serial clocks and pokes the corresponding status pokes into the modem scripts folder. 
        For idx = 0 To ClockDBComm.Count - 1 Step 1
            ' The loop stops at the first clock whose record read or script write failed, and that
            ' code is returned.
            If retVal <> 0 Then Return retVal

            Clk = New Clock

            Clk.ClockID = ClockDBList(idx)

            'Only collect status for the requested clocks (all clocks when no list is given)
            If serialClockIDList Is Nothing OrElse serialClockIDList.Contains(Clk.ClockID) Then
                retVal = GetClockDBRecord(Clk)
                If retVal = 0 Then
                    'Note the ClockDBComm array contains the comm type from ClockDB.INI and not database.
                    If ClockDBComm(idx) = "M" Or ClockDBComm(idx) = "D" Then
                        retVal = PutSerialStatusScript(Clk, strPollSerial,
                                             defaultSerialScriptDelay)
                        If retVal <> 0 Then
                            putMsg("Failed to PutSerialStatusScript to clock '" _
                                      & Clk.ClockName & "'.", "PollSerial", False)
                        End If
                    End If
                Else
                    putMsg("Can't GetClockDBRecord for clock '" _
                              & Clk.ClockName & "'.", "PollSerial", False)
                End If

            End If
        Next idx
        Return retVal
    End Function

    Private Function GetFalconTerminalVersion(ByRef Clk As Clock) As String
        Dim falconTermVers As String
        Dim tokens() As String
        Dim stSep As Char()
        Dim tret As Integer

        ' A failed OS-version read is only logged. Parsing goes on with whatever TerminalInfo
        ' already holds.
        tret = GetTCOSVersions(Clk)
        If tret <> 0 Then
            putMsg("Can't get OS versions for clock '" & Clk.ClockID & "'.", "TerminalTypeFromTerminalInfo", False)
        End If

        ReDim stSep(-1)
        ' An empty separator array makes Split break on whitespace, so TerminalInfo must hold
        ' exactly two whitespace-separated tokens.
        tokens = Clk.TerminalInfo.Split(stSep, StringSplitOptions.RemoveEmptyEntries)

        If tokens.Length <> 2 Then
            putMsg("OsVersion Problem Clock. '" & Clk.ClockID & "'", "GetFalconTerminalVersion", False)
            falconTermVers = "2.05.16K" ' set to lowest cvformat version if OsVersionProblem issue.

        Else
            'Example: P8500CH_R_15-00-13-P_2.24.1/SYS-D_1.62.00-A_2.05.22T
            falconTermVers = tokens(1) ' get the OS version of the baseAppFw: 2.24.1/SYS-D_1.62.00-A_2.05.22T
            ' The text after the last '-' is kept: the -A value when the second token has more
            ' than one '-'.
            tokens = falconTermVers.Split("-")

            If tokens.Length = 2 Then
                falconTermVers = tokens(1) ' Remove System portion of the Terminal Version.
            Else
                putMsg("Phrasing error on Non-Falcon Titan 5 Application. Setting Falcon Terminal Version to -A value", "PollSerial", False)
                falconTermVers = tokens(tokens.Length - 1) ' There could be a development change where Titan 5 systems for other terminals could have unique B,C,or D-Applications
            End If
        End If
        Return falconTermVers
    End Function


    '------------------------------------------------------------------------------------
    ' Function:  TerminalTypeFromTerminalInfo
    '
    ' Description: Parses a clock type from text.  Since version can look like this
    '  BCM      "P7500CH_R_33-00-05-P,V04.00.00(V04.00.00) Base Version"
    '  Falcon   "P8500CH_R_15-00-13-P_2.24.1/SYS-D_1.62.00-A_2.05.22T"
    '  S700     "PSFC707913_V4.80C"
    Public Function TerminalTypeFromTerminalInfo(ByVal termInfo As String) As TerminalType

        Dim version As String
        Dim tret As Integer
        Dim index As Integer

        ' A missing terminal info string is treated as Falcon.
        If String.IsNullOrEmpty(termInfo) Then
            Return TerminalType.Falcon
        End If

        version = termInfo

        ' Clip off anything after a / character
        index = version.IndexOf("/")
        If (index >= 0) Then
            version = version.Substring(0, index)
        End If

        'If the version string starts with PSF, the terminal is S700
        TerminalTypeFromTerminalInfo = TerminalType.Falcon
        If Char.IsLetter(version(0)) Then
            ' The ordinal comparison ignores Option Compare Text. Only an uppercase PSF in first
            ' position means S700; BCM and Falcon versions also start with P. Anything else means
            ' Falcon.
            If version.StartsWith("PSF", StringComparison.Ordinal) Then
                TerminalTypeFromTerminalInfo = TerminalType.S700
            End If
        End If
        Return TerminalTypeFromTerminalInfo
    End Function

#Region "AES Download Definitions"

    Public Function GetDownloadTemplateFile(ByRef clock As Clock) As String

        Dim downTemplates() As String
        Dim templName As String
        Dim termType As TerminalType

        termType = General.TerminalTypeFromTerminalInfo(clock.TerminalInfo)

        If termType = TerminalType.S700 Then
            downTemplates = PRIRORIO_S700Downloads

        Else
            'Assume a terminal type of Falcon to use PRIRORIO Titan 5 templates. 
            ' Templates include templates for the F31,F34 and F49 terminals HH, accounting for different comm types.
            downTemplates = PRIRORIO_Downloads
        End If

        ' Biometrics indexes the template list for the terminal type. Values past its end abort
        ' with Nothing.
        If clock.Biometrics > downTemplates.Length - 1 Then
            General.SetError(-1, "Invalid Biometrics setting in clock. Download aborted")
            Return Nothing

        End If

        ' The template is fileLoc\<name>.dld. A missing file also returns Nothing after SetError.
        templName = fileLoc & "\" & downTemplates(clock.Biometrics) & ".dld"

        If File.Exists(templName) = False Then
            SetError(-1, "Missing download template." & vbCrLf & templName & vbCrLf & "Download aborted")
            Return Nothing
        End If
        Return templName
    End Function


#End Region

    Public Function Build_L05C00_Cmd(ByVal clock As Clock, _
                                ByVal inpStr As String) As String


        Dim useTransfer As Boolean = True
        Dim useEnroll As Boolean = True
        Dim useTips As Boolean = False

        Dim l05c As String
        Dim tparams As String()
        Dim termType As TerminalType
        Dim s As String

        Try
            termType = TerminalTypeFromTerminalInfo(clock.TerminalInfo)

            ' Parse inpString to determine what functions to insert into L05C00 command.
            ' If inpStr has passed in the full L05C00 statement than all functions are written to downloads
            ' Note: Breakpoint is included in Every L05C00 Command
            '   ... instral Picture set command, is changed due to possible changes in Transactions in GUI software.
            If inpStr.IndexOf(Chr(&H1C)) > 0 Then
                useTransfer = False
                useEnroll = False
                If inpStr.IndexOf("TRANSFER", 0, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    useTransfer = True
                ElseIf inpStr.IndexOf("ENROLL", 0, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    useEnroll = True
                ElseIf inpStr.IndexOf("TIPS", 0, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    useTips = True
                End If
            End If

            ' When no flag is set, the line is returned exactly as it came in.
            If useTransfer = False And useEnroll = False And useTips = False Then
                Return inpStr
            End If

            ' Fields are separated by character &H1E. Inside a field, character &H1C separates the
            ' key letter from its value.
            tparams = inpStr.Split(RS)

            ' This drops the empty last element that a trailing &H1E leaves behind. Without it,
            ' the rebuild at the end would write a doubled separator.
            If String.IsNullOrEmpty(tparams(tparams.Length - 1)) Then
                Array.Resize(tparams, tparams.Length - 1)
            End If

            ' Parse L05C00 and replace the correct data into the change key bytes. 
            If useTransfer = True Or termType = TerminalType.Falcon Then
                If tparams.Length < 8 Then
                    General.SetError(-1, "Missing parameters in L05C00 statement.")
                    Return Nothing
                End If

                ' Fields work in pairs: 1/2 is transfer, 3/4 is lunch, 5/6 is tips and 7/8 is last
                ' punch. When a key is off, its odd field becomes the key letter, &H1C and the
                ' disable-icon text.
                If clock.TransfersKey = 0 Then
                    tparams(1) = "A" & Chr(&H1C) & disbleIconStr
                    tparams(2) = noTransfer
                Else
                    ' If transfers are on but neither the job nor the dept flag is exactly 1,
                    ' field 2 keeps its template text.
                    If clock.TransfersJob = 1 And clock.TransfersDept = 0 Then
                        tparams(2) = TransferJob
                    End If
                    If clock.TransfersDept = 1 And clock.TransfersJob = 0 Then
                        tparams(2) = TransferDept
                    End If
                    If clock.TransfersJob = 1 And clock.TransfersDept = 1 Then
                        tparams(2) = TransferBoth
                    End If
                End If

                If clock.LunchKey = LUNCHKEYDISABLE Then
                    tparams(3) = "B" & Chr(&H1C) & disbleIconStr
                    tparams(4) = noLunch
                Else
                    tparams(4) = Lunch
                End If
                ' If Tips&GR is turned on then the following must be true
                '  Tips Only = 0, GR Only = 0 ... Tips = 0, GR = 1 ... Tips = 1 , GR = 1
                ' turn off L05C00 if Explicity non-used.
                If clock.TipsAndGR = 0 Then
                    tparams(5) = "C" & Chr(&H1C) & disbleIconStr
                    tparams(6) = noTips
                Else
                    ' TipsOnly wins over TipsAndGR. Any other combination with TipsAndGR not 0
                    ' aborts the whole line.
                    If clock.TipsOnly = 1 Then
                        tparams(6) = TipsOnly
                    ElseIf clock.TipsAndGR = 1 Then
                        tparams(6) = TipsandGR
                    Else
                        SetError(-1, "Database Error tips incorrectly configured.")
                        Return Nothing
                    End If
                End If
                ' This clears useTips so the S700 tips block below does not run a second time for
                ' this line.
                useTips = False
                If clock.LastPunch = LASTPUNCHDISABLE Then
                    tparams(7) = "D" & Chr(&H1C) & disbleIconStr
                    tparams(8) = noLastPunch
                Else
                    tparams(8) = LastPunch
                End If

                'TCM 3.1.2 software writes the enrollment requirement to the L05C00 action field
                ' Turned off for Titan 5 and S700 units
                ' If Enrollment requirement can be updated at the unit then leave the below outside key
                ' change in place.
                If tparams.Length > REGISTER_CLOCK And useEnroll = True Then
                    If Not clock.Enrollment = NOFINGER Then
                        ' Enrollment 2 maps to OneReqTwoOpt and 3 maps to TwoFingerReq. A value of
                        ' 0, or anything outside 1 to 3, leaves the field unchanged.
                        Select Case clock.Enrollment
                            Case ONEFINGER
                                tparams(REGISTER_CLOCK) = OneFingerReq
                            Case 2
                                tparams(REGISTER_CLOCK) = OneReqTwoOpt
                            Case TWOFINGER
                                tparams(REGISTER_CLOCK) = TwoFingerReq
                        End Select
                    End If
                End If
            End If

            'TCM 3.1.2 software writes the enrollment requirement to the L05C00 - Script Enroll... 
            ' in this option now writes the enrollment requirement to the Display field of L05C00
            ' Required for S700 units. Only write the option for TCM and not terminal.
            If termType = TerminalType.S700 And useEnroll = True Then
                If tparams.Length > 4 Then
                    ' S700 enrollment is only written when field 3 is the "FINGER ENROLL" key.
                    ' This match is case-sensitive.
                    If tparams(3).IndexOf("FINGER ENROLL") >= 0 Then
                        If Not clock.Enrollment = NOFINGER Then
                            Select Case clock.Enrollment
                                Case ONEFINGER
                                    tparams(4) = OneFingerReq
                                Case 2
                                    tparams(4) = OneReqTwoOpt
                                Case TWOFINGER
                                    tparams(4) = TwoFingerReq
                            End Select
                        End If
                    End If
                End If
            End If

            ' For S700 terminals rewrite the L05C00 statement which includes PRIRORIO tip requirements...
            If termType = TerminalType.S700 And useTips = True Then
                If tparams.Length > 6 Then
                    If clock.TipsAndGR = 0 Then
                        tparams(5) = "C" & Chr(&H1C) & disbleIconStr
                        tparams(6) = noTips
                    ElseIf clock.TipsOnly = 1 Then
                        tparams(6) = TipsOnly
                    ElseIf clock.TipsAndGR = 1 Then
                        tparams(6) = TipsandGR
                    Else
                        SetError(-1, "Database Error tips incorrectly configured.")
                        Return Nothing
                    End If
                End If
            End If
            l05c = Nothing
            ' Every field gets a trailing &H1E, so the result always ends with exactly one
            ' separator.
            For Each s In tparams
                l05c += s & RS
            Next

            If l05c.EndsWith(RS) = False Then
                l05c += RS
            End If

            Return l05c

        Catch ex As Exception
            ' On any error the caller gets Nothing and must treat it as a parse failure.
            SetError(-1, "Error Build_L05C00_Cmd: " & ex.Message)
            Return Nothing
        End Try

    End Function


    Public Function CreateSetupDownload(ByVal clock As Clock, _
                              ByRef dnFileName As String, _
                              ByRef auxScript As String, _
                              ByVal setupType As enrollmentUpdateType, _
                              Optional ByVal bForceEnrollementUpdate As Boolean = False) As Integer

        Dim scriptFileName As String = Nothing
        Dim tcDetails As GalveLor.ClockDetails

        Dim recType As String, dnFilePath As String, newBuff As String
        Dim termType As TerminalType
        Dim oldMssg As String, recordTail As String, newWelcome As String
        Dim sr As StreamReader = Nothing
        Dim oldFingerFields() As String = {"F00", "F90"}
        Dim newFingerField As String = "F37"
        Dim tdate As String = Nothing
        Dim sw As StreamWriter = Nothing

        Dim fis As FileInfo
        Dim tidx As Integer
        Dim tfound As Boolean
        Dim templateFile As String

        Dim passwdFileNum As String
        Dim osVersion As String
        Dim insert As Integer, msgEnd As Integer

        Dim fingerStr As String

        Try

            'blank output params
            dnFileName = Nothing
            auxScript = Nothing

            dnFilePath = ""

            ' Comm types other than E, M and D leave the path empty. Opening the writer then fails
            ' and lands in the catch, which returns -1.
            If clock.CommType = "E" Then
                dnFilePath = My.Settings.AEEDownloadPath.ToString & "\" & clock.ClockID & ".dld"
            ElseIf (clock.CommType = "M") Or (clock.CommType = "D") Then
                dnFilePath = My.Settings.AESDownloads.ToString & "\" & clock.ClockID & ".dld"
            End If

            termType = TerminalTypeFromTerminalInfo(clock.TerminalInfo)

            'Copy the previous downoad file to numbered file name if there are pending
            ' unsent dnld files in case we got more than 1 clock poll form the AEE.
            ' otherwise we will overwrite the file
            If System.IO.File.Exists(dnFilePath) Then
                tidx = 1
                While (System.IO.File.Exists(dnFilePath & "." & tidx.ToString))
                    tidx += 1
                End While
                fis = New System.IO.FileInfo(dnFilePath)
                fis.MoveTo(dnFilePath & "." & tidx.ToString)
            End If

            'read template entry from install file
            templateFile = GetDownloadTemplateFile(clock)
            If templateFile = Nothing Then
                Return -1
            End If

            ' Write L01C00 and L05C00 with local timezone info for this unit ...
            'determine the OS version
            'example: 2.19.04K
            passwdFileNum = "999"

            tcDetails = GetTCDetails(clock, False)
            If (tcDetails IsNot Nothing) Then
                If termType = TerminalType.Falcon Then
                    osVersion = "2.05.20T"
                Else
                    osVersion = "2.05.16K"
                End If

                If CompareVersions(tcDetails.OSVersion, osVersion) < 0 Then
                    passwdFileNum = "100" ' V8.8.1.0 PRIRORIO REquirements to write Passwords to Password 100 ... Required for Archived downloads to work >= 2.05.20T
                End If
            End If

            ' Open File to write the setup downloads
            sr = New StreamReader(templateFile, System.Text.Encoding.GetEncoding(WindowsWesternEuropeEncoding))
            sw = New StreamWriter(dnFilePath, False, System.Text.Encoding.GetEncoding(WindowsWesternEuropeEncoding))

            While Not sr.EndOfStream

                Dim strLine As String

                If sr.Peek <> -1 Then
                    strLine = sr.ReadLine()

                    'Do we want to modify(make replacements) any other detailRecords?
                    If Not strLine = "" And strLine.Length > 6 Then
                        recType = strLine.Substring(0, 6)
                        'CURRENCY SYMBOL DO NOT REMOVE***************************************
                        If strLine.Contains(repCur) Then
                            oldMssg = ""
                            tidx = strLine.IndexOf(repCur)
                            strLine = strLine.Replace(repCur, clock.CurrencySymbol)
                        End If
                        'PASSWORD DO NOT REMOVE*********************************************
                        If strLine.Contains(repPassword) Then
                            ' PSWD lines take the raw password. Other password slots are padded
                            ' with spaces to at least 7 characters.
                            If strLine.Contains("PSWD") Then
                                strLine = strLine.Replace(repPassword, clock.Password)
                            Else
                                strLine = strLine.Replace(repPassword, clock.Password.PadRight(7, " "c))
                            End If
                        End If
                        'Password File ...
                        If strLine.Contains(repPwFile) Then
                            strLine = strLine.Replace(repPwFile, passwdFileNum)
                        End If
                        'Dept Field Length
                        If strLine.Contains(repDeptFieldLength) Then
                            ' Field lengths are written as two digits, so 5 becomes "05".
                            strLine = strLine.Replace(repDeptFieldLength, clock.DeptLength.ToString("00"))
                        End If
                        'Job Field Length
                        If strLine.Contains(repJobFieldLength) Then
                            strLine = strLine.Replace(repJobFieldLength, clock.JobLength.ToString("00"))
                        End If


                        'Set TimeZone.
                        If strLine.Contains(repTimeZone) Then
                            Dim tz As String
                            ' The time zone is a fixed 80-character field starting 6 characters
                            ' after "6000B". The line must extend at least 80 characters past that
                            ' point, or Substring throws.
                            insert = strLine.IndexOf("6000B")
                            insert += 6

                            tz = strLine.Substring(insert, 80)
                            tz = tz.Replace(repTimeZone, clock.TimeZone)

                            ' Cutting to 80 keeps the line's later fields in place when a time
                            ' zone is longer than its placeholder.
                            If tz.Length > 80 Then
                                tz = tz.Substring(0, 80)
                            End If

                            strLine = strLine.Substring(0, insert) + tz + strLine.Substring(insert + 80, strLine.Length - (insert + 80))

                            debugWTL(DebugLevels.Critical, "Clock Comm Type = " & clock.CommType & vbNewLine)

                            ' The aux script is only chosen when a time-zone placeholder line
                            ' exists. If several such lines exist, the last one decides the
                            ' script.
                            If clock.CommType = "E" Then

                                debugWTL(DebugLevels.Critical, "Script: " & strSetTimeZoneScript & vbNewLine)
                                scriptFileName = fileLoc & "\" & strSetTimeZoneScript

                            Else

                                scriptFileName = fileLoc & "\" & strSetTimeZoneScriptSer
                                debugWTL(DebugLevels.Critical, "Script: " & strSetTimeZoneScriptSer & vbNewLine)

                            End If
                        End If


                        'GENERIC READER CONFIGURATION SECTION*************************************************************************************
                        newBuff = ""

                        Select Case recType

                            Case "L01C00" ' Confirm L01C00
                                ' Replace Time and Date fields...

                                newBuff = strLine.Substring(0, 13)
                                newBuff += clock.TimeFormat.ToString
                                newBuff += strLine.Substring(14, 1)
                                newBuff += clock.DateFormat.ToString
                                newBuff += strLine.Substring(16, strLine.Length - 16)

                                strLine = newBuff

                            Case "L05C00" ' Confirm L05C00
                                ' Rebuild the L05C00 command...
                                strLine = Build_L05C00_Cmd(clock, strLine)
                                ' On a parse failure, both streams are closed and -1 is returned.
                                ' Whatever was already written stays at the download path.
                                If strLine Is Nothing Then
                                    ' Error in Parsing the command
                                    '  ... do not write a setup dld
                                    ' cleanup and terminate
                                    sw.Close()
                                    sr.Close()
                                    Return -1
                                End If

                            Case "L02C00" ' Confirm L02C00

                                If clock.PinEntry = 0 Then

                                    'SN:6000 has changed the I frame message from "F90" to "F92" 
                                    '  F90 is now either F37 (for Indusrial) and F92 is retained for Commercial
                                    '   Revision 2.05.14T
                                    If strLine.Contains("Present Finger") Then 'Replace Present with Enroll Finger
                                        If termType = TerminalType.Falcon Then
                                            If strLine.Contains("F00") Then
                                                strLine = strLine.Replace("F00", "F37")
                                            ElseIf strLine.Contains("F90") Then ' Still support F90 data.
                                                strLine = strLine.Replace("F90", "F37")
                                            End If
                                        ElseIf termType = TerminalType.S700 Then 'replace the F90 fields with Scan Finger 
                                            If strLine.Contains("F90") Then 'Replace Present with Enroll Finger   
                                                strLine = strLine.Replace("F90", "F92")
                                            End If
                                        End If
                                    End If
                                End If

                                'This field is used to set the I-Frame message and disable finger fields on the ACU/FIM745 for AES
                                ' Change the possible field sizes ...
                                If strLine.Substring(7, 5) = "0100A" Then

                                    If Not clock.WelcomeMessage = "" Then
                                        insert = OccuranceOf(strLine, RS, 2)
                                        msgEnd = OccuranceOf(strLine, RS, 3)
                                        newBuff = strLine.Substring(0, insert + 1)

                                        'Write head of detail rec & write msg
                                        recordTail = strLine.Substring(msgEnd, strLine.Length - msgEnd)
                                        fingerStr = strLine.Substring(insert + 1, msgEnd - insert - 1)

                                        ' Only the tail of the old field beyond its first 60
                                        ' characters is kept as finger text after the welcome
                                        ' message.
                                        If fingerStr.Length > 60 Then
                                            fingerStr = fingerStr.Substring(60)
                                        End If

                                        newWelcome = clock.WelcomeMessage & fingerStr
                                        ' The result is cut or space-padded to 80. For example, a
                                        ' 25-character welcome plus a 20-character tail gets 35
                                        ' trailing spaces.
                                        If newWelcome.Length > 80 Then
                                            newBuff += newWelcome.Substring(0, 80)
                                        Else
                                            newBuff += newWelcome.PadRight(80, CChar(" "))
                                        End If
                                        strLine = newBuff + recordTail
                                    End If

                                End If

                            Case "L08C04"

                                'Trinary: IF breakreaders (else Punches) then SendRepunches (2 options) ELSE SendTimeout
                                Dim resetBreakReadersPos As Integer = 0
                                Dim resetPunchesPos As Integer = 0
                                Dim resetInterval As Integer = 0
                                Dim curResetInterval As String = ""

                                resetBreakReadersPos = strLine.IndexOf(RS)

                                resetPunchesPos = strLine.IndexOf(RS, resetBreakReadersPos + 1)

                                ' The reset interval is the text between the first and second
                                ' &H1E.
                                curResetInterval = strLine.Substring(resetBreakReadersPos + 1, resetPunchesPos - resetBreakReadersPos - 1)

                                ' The clock value is multiplied by 60, so 5 becomes "300".
                                resetInterval = clock.RepunchInterval * 60

                                ' Only this field is replaced.
                                strLine = strLine.Substring(0, resetBreakReadersPos + 1) & resetInterval.ToString & strLine.Substring(resetPunchesPos)


                            Case Else
                                'do nothing
                        End Select

                    End If
                Else
                    strLine = ""
                End If

                If strLine = "" Then
                    sw.WriteLine()
                Else
                    sw.Write(strLine & vbCrLf)
                    sw.Flush()
                End If
            End While

            sw.Close()
            sr.Close()

            'update the output parameters
            dnFileName = dnFilePath
            auxScript = scriptFileName

            ' Enrollment updates are appended only when the enrollment database file exists, the
            ' clock name is in the biometric list, and setupType asks for them.
            If System.IO.File.Exists(ManageEnrollments.enrollmentDBPath) = True And
                ClockDBBiometricsByName.Count > 0 And
                ClockDBBiometricsByName.Contains(clock.ClockName) = True Then
                If Not setupType = enrollmentUpdateType.noEnrollment Then
                    ' A failure here returns -1 even though dnFileName has already been set.
                    If ManageEnrollments.SetupDldEnrollmentsUpdates(dnFilePath, clock.ClockName, setupType, bForceEnrollementUpdate) <> 0 Then
                        Return -1
                    End If
                End If
            End If

            Return 0

        Catch ex As Exception
            ' Both streams are closed here because an exception can happen before the normal
            ' close. A partly written download stays on disk.
            If (sr IsNot Nothing) Then
                sr.Close()
            End If

            If (sw IsNot Nothing) Then
                sw.Close()
            End If

            debugWTL(DebugLevels.Critical, ex.ToString)
            SetError(-1, "Setup Download failed due to program exception")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the zero-based index of the nth occurrence of ch, or -1 when the string is empty or
    ''' has fewer than n occurrences. For example, ("a|b|c", "|"c, 2) returns 3.
    ''' </summary>
    Public Function OccuranceOf(ByVal aString As String, ByVal ch As Char, ByVal n As Integer) As Integer

        Dim index As Integer
        Dim count As Integer ' Ocurrance count

        If String.IsNullOrEmpty(aString) Then
            'Return Invalid Index
            Return -1
        End If

        count = 0
        index = 0
        ' Starting each search one past the last match keeps the same character from being counted
        ' twice.
        While (index >= 0) And (count < n)
            index = aString.IndexOf(ch, index)
            If (index >= 0) Then
                count += 1
                index += 1
            End If
        End While

        If n = count Then
            Return index - 1

        Else  'Ocurrance of location not found
            Return -1

        End If

    End Function

    Public Function SetupDownload(ByRef clock As Clock, _
                                  Optional ByVal setupType As enrollmentUpdateType = enrollmentUpdateType.noEnrollment) As Integer

        Dim downloadFileName As String = Nothing
        Dim scriptFileName As String = Nothing

        Try

            ' preliminary step: Check that the engine service for the clock's comm type is
            '  running. If not start it up.
            If clock.CommType = "E" Then
                If checkProcess(AEE) = 0 Then
                    If Not StartIxnoNorEngine(strEthernetEngineName) Then
                        General.SetError(-1, "Unable to start Ethernet engine")
                        Return -1
                    End If
                End If
            ElseIf (clock.CommType = "M") Or (clock.CommType = "D") Then
                If checkProcess(AES) = 0 Then
                    If Not StartIxnoNorEngine(strSerialEngineName) Then
                        General.SetError(-1, "Unable to start Serial engine")
                        Return -1
                    End If
                End If
            End If

            ' step1: create the setup download file. Note that any errors within this step
            ' are related to the configuration of the clock's setup template or the program's
            ' install directory. Therefore, there is really no recovery from this situation --- 
            ' rather, everything has to be fixed before the setup procedure is attempted again.
            If CreateSetupDownload(clock, downloadFileName, scriptFileName, setupType) <> 0 Then
                Return -1
            End If

            ' step2: actually download the file. If the clock accepted it, send the
            ' TCM parameters as well and return that result.
            If SendDownload(clock, downloadFileName, scriptFileName, "clock setup") = 0 Then

                Return TCMParamsDownload(clock)
            Else
                Return -1
            End If

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
            SetError(-1, "Setup Download failed due to program exception")
            Return -1
        End Try

    End Function


    Public Function TCMParamsDownload(ByRef clock As Clock, Optional ByVal bCreateOnly As Boolean = False, _
                                      Optional ByRef outputFile As String = Nothing) As Integer

        Dim tcmXmlParams As TCMXmlDnldParams = Nothing
        Dim tcmParamsXmlFileName As String = Nothing
        Dim tcmParamsDldFileName As String = Nothing
        Dim rv As Integer = -1


        Try

            tcmXmlParams = New TCMXmlDnldParams
            ' The parameter XML always uses the same temp file name, so calls running at the same
            ' time share that file.
            tcmParamsXmlFileName = System.IO.Path.Combine(System.IO.Path.GetTempPath(), defTCMXmlParamsFile)

            If tcmXmlParams.WriteParams(tcmParamsXmlFileName, clock) <> 0 Then
                Return -1
            End If

            Dim bdr = New AEDnld.ZZDownloadBuilder()
            If (String.IsNullOrEmpty(outputFile)) Then
                ' Without an explicit output file, the download goes to <download
                ' dir>\<ClockID>_TCMParams.dld.
                tcmParamsDldFileName = GetClockDownloadDir(clock) & "\" & clock.ClockID & "_TCMParams.dld"
            Else
                tcmParamsDldFileName = outputFile
            End If

            rv = bdr.CreateZZDownload(tcmParamsXmlFileName, tcmParamsDldFileName, "1234", "/ucs/tcmparams.xml")

            ' The temp XML is only deleted after a successful build. bCreateOnly builds the file
            ' without sending it.
            If rv = 0 Then
                File.Delete(tcmParamsXmlFileName)
                If bCreateOnly = False Then rv = SendDownload(clock, tcmParamsDldFileName, Nothing, "TCM  Settings")
            End If

            Return rv

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
            SetError(-1, "TCM parameter download failed due to program exception")
            Return -1
        End Try

    End Function


    Public Function GetClockScriptProblemDir(ByRef clock As Clock) As String

        Dim rv As String = Nothing

        If (clock.CommType = "E") Then
            rv = My.Settings.AEEScriptPath.ToString & "\Problem\"

        ElseIf (clock.CommType = "D") Then
            rv = My.Settings.AESDirConScripts.ToString & "\Problem\"

        ElseIf (clock.CommType = "M") Then
            rv = My.Settings.AESModemScripts.ToString & "\Problem\"

        Else
            SetError(-1, "Invalid comm type " & clock.CommType & " in GetScriptProblemDir.")
            debugWTL(DebugLevels.Critical, "Invalid comm type " & clock.CommType & " in GetScriptProblemDir.")
        End If

        Return rv

    End Function

    Public Function GetClockDownloadDir(ByRef clock As Clock) As String

        Dim rv As String = Nothing

        ' Modem and direct clocks share the AES downloads folder, while their script folders
        ' differ.
        If (clock.CommType = "E") Then
            rv = My.Settings.AEEDownloadPath.ToString

        ElseIf (clock.CommType = "D") Then
            rv = My.Settings.AESDownloads.ToString

        ElseIf (clock.CommType = "M") Then
            rv = My.Settings.AESDownloads.ToString

        Else
            SetError(-1, "Invalid comm type " & clock.CommType & " in GetClockDownloadDir.")
            debugWTL(DebugLevels.Critical, "Invalid comm type " & clock.CommType & " in GetClockDownloadDir.")
        End If

        Return rv

    End Function

    ' Function which deletes all the script problem files regardless of source for appropriate clock.
    ' Used to clean up potential problem scripts - not for standard use.
    ' Returns count of files deleted or -1 for error
    Public Function RemoveProblemScripts(ByRef clock As Clock) As Integer

        Try

            Dim count As Integer
            Dim dir As String
            Dim files() As String
            Dim filename As String

            count = 0

            dir = GetClockScriptProblemDir(clock)
            If String.IsNullOrEmpty(dir) Then
                Return -1
            End If

            ' Only files at the top level of the problem folder are deleted. An error partway
            ' through returns -1 after earlier files are already gone.
            files = System.IO.Directory.GetFiles(dir, "*")

            If files.Length > 0 Then
                For Each filename In files
                    File.Delete(filename)
                    debugWTL(DebugLevels.Critical, "DELETED: " & filename)
                    count += 1
                Next
            End If

            Return count

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.Message)
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Returns 1 when the file was deleted, 0 when it did not exist, and -1 on error.
    ''' </summary>
    Public Function TryDeleteFile(ByVal filename As String) As Integer

        Try

            If System.IO.File.Exists(filename) Then
                System.IO.File.Delete(filename)
                debugWTL(DebugLevels.Critical, "Deleted file " & filename)
                Return 1
            Else
                Return 0
            End If

        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "Error attempting to delete file " & filename)
            debugWTL(DebugLevels.Critical, ex.Message)
            Return -1
        End Try

    End Function


End Module
