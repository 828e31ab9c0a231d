' Hands command scripts to the clock communication engines through the file system, waits for the
' engines to consume them, and also reads clock firmware versions and compares serial numbers and
' version strings. A script is written under the clock's ID with no extension, closed, and then
' renamed to .sld. WaitOnIxnoNor then polls that .sld name and a matching .stmp name, and checks
' the problem directory before and after the wait. SendDownload and RunCheckForFirmwareUpdate each
' run their work off the calling thread while a modal StatusFrm blocks the caller; the background
' side writes its result into a shared ClockTaskArgs and then closes the dialog, so the caller can
' read retCode once ShowDialog returns. Option Compare Text makes the = and <> string tests
' case-insensitive, so a CommType of "e" takes the same branches as "E".
Option Compare Text

Imports System.Threading
Imports PRIRORIOFileUp
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging


Partial Public Module General

#Region "Global Declarations"

#End Region

#Region "Module Variables"

#End Region

#Region "Clock Functions"

    ''' <summary>
    ''' This function waits on AEE to process and delete Clock Job
    '''  
    '''  .SLD files start out as processed scripts and are renamed when AEE is done with them
    '''  .STMP files are used by 1  Retrieve script to tell AEE to rename
    '''  .DAT logs can be viewed in APx to ensure behavior
    '''  
    ''' This function also has the finalization code to handle problem scripts.
    ''' </summary>
    ''' <param name="filename">Name of clock txn file to be processed</param>
    ''' <param name="clock">Clock for which script is being processed. 
    ''' Try to pass the selectedClock record as newclock is global copy, not overwritten by async code.</param>
    Public Function WaitOnIxnoNor(ByRef filename As String, ByRef clock As General.Clock,
                                     Optional ByRef delaySeconds As Integer = 0) As Integer
        Dim timeout As Integer
        Dim counterSLD, counterSTMP As Integer
        ' timeout and elapsedTime are both counted in 250 ms ticks. elapsedTime is shared by the
        ' .sld loop and the .stmp loop, so one budget covers both phases together rather than each
        ' getting its own.
        Dim elapsedTime As Integer = 0
        ' newFileName is the name the engine picks up; the bare filename is the one the caller
        ' wrote and closed before calling.
        Dim newFileName As String = filename & ".sld"
        Dim problemScriptCount As Integer

        Try
            counterSLD = 0
            counterSTMP = 0

            ' If file exists from previous run, delete it.
            If File.Exists(newFileName) Then
                File.Delete(newFileName)
            End If

            ' The problem directory is cleared before the rename, so a problem script left from an
            ' earlier run is not counted by the check after the wait. A negative result means the
            ' directory could not be cleared, and nothing is sent.
            If RemoveProblemScripts(clock) < 0 Then
                SetError(-1, "Unable to clear script problem directory.")
                debugWTL(DebugLevels.Critical, "WaitOnIxnoNor: Unable to clear script problem directory.")
                Return -1
            End If

            ' The rename happens only after the caller has closed the bare file, so the engine
            ' sees a complete script under the .sld name. If the bare file is missing, the move
            ' throws and the catch returns -1.
            File.Move(filename, newFileName)

            ' This is the longest time, in quarter seconds, that the script will take to get to
            ' the clock - assuming the clock checks in on schedule. After that, there is an error.
            ' If a delay time is given by the caller, it indicates that the clock will communicate that much
            ' later in the day, so we wait that long.
            If delaySeconds = 0 Then
                If clock.CommType = "E" Then
                    timeout = 4800 '20 minutes
                Else
                    timeout = 43200 '180 minutes
                End If
            Else
                ' For example, delaySeconds = 600 gives 2400 ticks, which is ten minutes. With no
                ' delay, an Ethernet clock gets 4800 ticks and every other type gets 43200.
                timeout = delaySeconds * 4
            End If

            ' These three seconds of settling time are not counted toward the timeout.
            Thread.Sleep(2000)
            Thread.Sleep(1000)

            ' First phase: the .sld name goes away once the engine has taken the script. On
            ' timeout the script is deleted so the clock cannot pick it up later.
            While File.Exists(filename & ".sld")
                Thread.Sleep(250)
                elapsedTime = elapsedTime + 1
                ' .25 second sleeps
                counterSLD += 1
                If elapsedTime > timeout Then
                    SetError(-1, "Clock unable to start script, check clock communication.")
                    debugWTL(DebugLevels.Critical, "Clock unable to start script, check clock communication.")
                    debugWTL(DebugLevels.Critical, "Deleting script file " & newFileName)
                    TryDeleteFile(newFileName)
                    Return -1
                End If
            End While

            ' Second phase: the same clock's .stmp file is waited on with whatever budget is left,
            ' and the loop is skipped if no such file exists. On timeout here nothing is deleted.
            While File.Exists(filename & ".stmp")
                Thread.Sleep(250)
                elapsedTime = elapsedTime + 1
                ' .25 second sleeps
                counterSTMP += 1
                If elapsedTime > timeout Then
                    SetError(-1, "Clock unable to complete script, check clock communication.")
                    debugWTL(DebugLevels.Critical, "Clock unable to complete script, check clock communication.")
                    Return -1
                End If
            End While

            ' TMP file may be gone but the SLD file may remain
            ' because to AEE, everything is OK
            Thread.Sleep(1000)
            ' If the .sld name still exists after both loops and the extra second, the send counts
            ' as failed and the file is removed, so the next send for this clock does not find it
            ' pending.
            If File.Exists(newFileName) Then
                Call TryDeleteFile(newFileName)
                debugWTL(DebugLevels.Critical, "Send to clock failed...sld file still present after timeout.")
                SetError(-1, "Send to clock failed...sld file still present after timeout.")
                Return -1
            End If

            ' Make sure that script wasn't moved into problem directory by IxnoNor
            problemScriptCount = RemoveProblemScripts(clock)
            ' A positive count means a script turned up in the problem directory while this send
            ' was in progress.
            If problemScriptCount > 0 Then
                SetError(-1, "Clock failed to respond in WaitOnIxnoNor")
                debugWTL(DebugLevels.Critical, "Script found in problem directory")
                Return -1
            End If

            Return 0

        Catch ex As Exception
            ' The log records the inputs and both tick counters, so a timeout can be told apart
            ' from an I/O failure.
            debugWTL(DebugLevels.Critical, "Failure in WaitOnIxnoNor(" & filename & ", " & clock.CommType & ", " _
                        & CStr(delaySeconds) & "elapsedTime > timeout" & elapsedTime & ">" & timeout & ")")
            debugWTL(DebugLevels.Critical, ex.ToString())
            SetError(-1, ex.Message)
            Return -1
        End Try

    End Function
  
    ''' <summary>
    ''' This function appends the contents of the specified file to the already opened stream.
    ''' </summary>
    ''' <param name="writeFile">File to which the contents will be appended.</param>
    ''' <param name="scriptName">File to be appended.</param>
    ''' <returns>Returns TRUE If successful and FALSE otherwise.</returns>
    ''' <remarks>This function appends the contents of the specified file to the already opened stream.
    ''' The calling application must close the streams.</remarks>
    Public Function AppendScript(ByRef writeFile As StreamWriter, ByVal scriptName As String) As Boolean
        Dim readFile As StreamReader = Nothing
        Dim line As String

        Try
            ' An empty name, or Nothing (VB treats Nothing as equal to ""), means there is nothing
            ' to append, and the function still returns True.
            If scriptName <> "" Then
                readFile = File.OpenText(scriptName)

                ' Each line is rewritten with the writer's own line ending, so the source's
                ' line-break style is not kept, and a last line with no break still gets one.
                While readFile.Peek <> -1
                    line = readFile.ReadLine()
                    writeFile.Write(line)
                    writeFile.WriteLine()
                End While

                readFile.Close()
                readFile = Nothing
            End If

            Return True
        Catch ex As Exception
            ' Lines already written before the failure stay in writeFile; the caller owns the
            ' writer and decides what to do with it.
            If readFile IsNot Nothing Then readFile.Close()
            Return False
        End Try
    End Function

    ' Global storage augmentation
    Private Sub BackgroundSendDownload_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles dnldBackgroundWorker.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = Nothing
        Dim ctArgs As General.ClockTaskArgs = Nothing

        Try
            ' Runs on the worker's thread. ctArgs is the same object SendDownload holds, so
            ' setting retCode here is how the result reaches it after ShowDialog returns.
            worker = CType(sender, System.ComponentModel.BackgroundWorker)
            ctArgs = CType(e.Argument, General.ClockTaskArgs)

            ' Perform the long running operation, in this case the whole GRS update
            e.Result = Global.IXVINOR.General.SendDownloadBkGnd(ctArgs)
            If Not ctArgs Is Nothing Then
                ctArgs.retCode = e.Result
            End If
        Catch ex As Exception
            ' Marshal the exception back to the calling thread
            e.Result = ex
            If Not ctArgs Is Nothing Then
                ctArgs.retCode = -1
                SetError(-1, ex.Message)
                ctArgs.errMsg = ex.Message
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Runs after DoWork has finished, whether it returned normally or went through its catch.
    ''' </summary>
    Private Sub BackgroundSendDownload_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles dnldBackgroundWorker.RunWorkerCompleted
        ' Closing the modal dialog ends ShowDialog in SendDownload and gives its owner back.
        If Not statusDlg Is Nothing AndAlso statusDlg.Visible Then
            statusDlg.Close()
        End If
    End Sub
    ''' <summary>
    ''' Blocks the caller behind a modal status dialog while SendDownloadBkGnd builds and sends the
    ''' script on dnldBackgroundWorker. Returns the worker's code: 0 on success and -1 on any
    ''' failure.
    ''' </summary>
    Public Function SendDownload(ByRef clock As General.Clock, ByRef dld As String, ByRef auxScript As String, Optional ByVal dnldDesc As String = Nothing) As Integer
        Dim ctArgs As New General.ClockTaskArgs

        ctArgs.clock = clock
        ctArgs.downloadFile = dld
        ctArgs.auxFile = auxScript
        ctArgs.errMsg = Nothing
        ctArgs.retCode = 0
        ctArgs.downloadDesc = dnldDesc
        statusDlg = New StatusFrm
        statusDlg.Cursor = Cursors.WaitCursor
        ' Reading Handle creates the dialog's window before the worker starts, so the worker's
        ' SetMessage calls and the close in RunWorkerCompleted have a window to act on even before
        ' ShowDialog runs.
        Dim h As IntPtr = statusDlg.Handle

        ctArgs.updateDlg = statusDlg
        If dnldDesc Is Nothing Then
            statusDlg.StatusMessage = "Sending download to clock: " + clock.ClockName + vbCrLf + "Please wait..."
        Else
            statusDlg.StatusMessage = "Sending " + dnldDesc + " to clock: " + clock.ClockName + vbCrLf + "Please wait..."
        End If

        ' The worker must start before ShowDialog, because ShowDialog does not return until the
        ' dialog is closed. If the shared worker is still busy, RunWorkerAsync throws
        ' InvalidOperationException.
        dnldBackgroundWorker.RunWorkerAsync(ctArgs)
        statusDlg.ShowDialog(MainForm)

        Return ctArgs.retCode
    End Function
    ''' <summary>
    ''' Builds one script for the clock from the download file, an optional time-set command and an
    ''' optional auxiliary script, then hands it to WaitOnIxnoNor. Returns that call's 0, or -1
    ''' after any error, with the message passed to SetError.
    ''' </summary>
    Public Function SendDownloadBkGnd(ByRef dnldArgs As General.ClockTaskArgs) As Integer
        Dim returnCode As Integer = 0
        Dim transmitTime As DateTime = Now()
        Dim tZone As TimeZone = Nothing
        tZone = TimeZone.CurrentTimeZone
        Dim clock As General.Clock = dnldArgs.clock
        Dim dld As String = dnldArgs.downloadFile
        Dim auxScript As String = dnldArgs.auxFile
        Dim commandString As String
        Dim pollCount As Integer
        Dim progName As String
        Dim tempStream As StreamWriter = Nothing
        Dim fileName As String

        progName = MethodBase.GetCurrentMethod().ToString
        Call debugWTL(DebugLevels.Critical, progName)

        Try
            ' The UTC time is captured once at the start, so the time-set command carries the
            ' moment the send began, not the moment after any wait below.
            Dim utcTime As DateTime = tZone.ToUniversalTime(Now())
            If dnldArgs.updateDlg IsNot Nothing Then
                If dnldArgs.downloadDesc Is Nothing Then
                    dnldArgs.updateDlg.SetMessage("Sending download to clock: " + clock.ClockName + vbCrLf + "Please wait...", 1)
                Else
                    dnldArgs.updateDlg.SetMessage("Sending " + dnldArgs.downloadDesc + " to clock: " + clock.ClockName + vbCrLf + "Please wait...", 1)
                End If
            End If
            debugWTL(DebugLevels.Critical, "SendDownload called with download: " & dld & vbCrLf & "Script: " & auxScript & vbCrLf)

            ' A missing download file fails before anything is written to the engine folder.
            If Not File.Exists(dld) Then
                debugWTL(DebugLevels.Critical, "ERROR: File '" + dld + "' does not exist.")
                Throw New Exception("ERROR: File '" + dld + "' does not exist.")
            End If

            ' Set expected path name
            If clock.CommType = "E" Then
                ' CommType E uses the AEE script folder, M uses the AES modem folder, and any
                ' other value uses the AES direct-connect folder. The script is named by ClockID
                ' with no extension.
                If String.IsNullOrEmpty(My.Settings.AEEScriptPath) Then Throw New Exception("ERROR: Missing Configuration data for AEE. Script Path")
                fileName = My.Settings.AEEScriptPath & "\" & clock.ClockID
            ElseIf clock.CommType = "M" Then
                If String.IsNullOrEmpty(My.Settings.AESModemScripts) Then Throw New Exception("ERROR: Missing Configuration data for AES. Modem Scripts")
                fileName = My.Settings.AESModemScripts & "\" & clock.ClockID
            Else
                If String.IsNullOrEmpty(My.Settings.AESDirConScripts) Then Throw New Exception("ERROR: Missing Configuration data for AES. Direct Scripts")
                fileName = My.Settings.AESDirConScripts & "\" & clock.ClockID
            End If

            ' Wait for current fileName to be processed by AEE before adding downloads to it
            pollCount = 0
            ' Polls every 2 s. The fifth poll that still finds the file, about 10 s in, deletes
            ' the pending .sld and fails the call, so a stuck script is dropped rather than
            ' written over.
            While File.Exists(fileName & ".sld")
                Thread.Sleep(2000)
                pollCount += 1
                If pollCount > 4 Then
                    File.Delete(fileName & ".sld")
                    Throw New Exception("Update exists for clock '" & clock.ClockName & "' and clock does not appear to be responding.SendDownload")
                End If
            End While


            ' Add record to file.
            tempStream = New StreamWriter(fileName, False)
            ' The script is written under the bare clock ID and only renamed to .sld by
            ' WaitOnIxnoNor after Close, so it takes the .sld name only once it is complete.
            If clock.CommType = "E" Then
                ' Ethernet order: the download command, then the auxiliary script's lines, then
                ' the time-set command. Here the time-set is written only when an auxiliary script
                ' is given.
                commandString = ""

                ' Add GRS file to script
                commandString = "-d " & dld & " 1" & vbCrLf
                Call tempStream.Write(commandString)

                ' Add other scripts to this process.
                If auxScript <> "" Then
                    Dim readFile = File.OpenText(auxScript)
                    Dim line As String
                    While readFile.Peek <> -1
                        line = readFile.ReadLine()
                        tempStream.Write(line)
                        tempStream.WriteLine()
                    End While

                    ' The time-set is skipped when updateTime is off or when the auxiliary path
                    ' contains FirmwareUpdate (a case-sensitive IndexOf). The timestamp has twelve
                    ' digits, two each for year, month, day, hour, minute and second, followed by
                    ' RS.
                    If updateTime And auxScript.IndexOf("FirmwareUpdate") = -1 Then
                        commandString = "-m TS01" & utcTime.ToString("yyMMddHHmmss") & RS & vbCrLf
                        Call tempStream.Write(commandString)
                    End If
                    readFile.Close()
                End If

                tempStream.Close()
                ' The stream must be closed before this call, because WaitOnIxnoNor renames the
                ' file.
                returnCode = WaitOnIxnoNor(fileName, clock)
                If returnCode = -1 Then
                    Call debugWTL(DebugLevels.Critical, "SendDownload failed on Initial script(Enet) to clock '" + clock.ClockName + "'.")
                    Throw New Exception("SendDownload failed on Initial script(Enet) to clock '" + clock.ClockName + "'.")
                End If
            Else
                ' Direct-connect order: time-set, download, the wait-delay line, then the
                ' auxiliary script. If(auxScript, "") keeps IndexOf from running on Nothing,
                ' because And evaluates both operands even when updateTime is False.
                If clock.CommType <> "M" Then
                    ' Direct Connect   
                    If updateTime And If(auxScript, "").IndexOf("FirmwareUpdate") = -1 Then
                        commandString = "-m TS01" & utcTime.ToString("yyMMddHHmmss") & " 1" & vbCrLf
                        Call tempStream.Write(commandString)
                    End If

                    ' Add GRS file to script
                    commandString = "-d " & dld & " 1" & vbCrLf
                    Call tempStream.Write(commandString)

                    commandString = strWaitTimeDelay & vbCrLf
                    Call tempStream.Write(commandString)

                    ' Add other scripts to this process.
                    If auxScript <> "" AndAlso Not AppendScript(tempStream, auxScript) Then Throw New Exception("SendDownload could not read script '" & auxScript & "'.")
                    tempStream.Close()
                    returnCode = WaitOnIxnoNor(fileName, clock)
                    If returnCode = -1 Then
                        debugWTL(DebugLevels.Critical, "SendDownload failed on Initial script to clock '" + clock.ClockName + "'.")
                        Throw New Exception("SendDownload failed on Initial script to clock '" + clock.ClockName + "'.")
                    End If
                    transmitTime = Nothing
                ElseIf clock.CommType = "M" Then
                    ' Modem Connect 
                    commandString = strDialNumber & clock.PhoneNo

                    ' Modem order: the dial line built from PhoneNo, then the same time-set,
                    ' download and wait-delay lines as direct connect, then the auxiliary script
                    ' and a final -h line.
                    Call tempStream.Write(commandString & vbCrLf)

                    If updateTime And If(auxScript, "").IndexOf("FirmwareUpdate") = -1 Then
                        commandString = "-m TS01" & utcTime.ToString("yyMMddHHmmss") & " 1" & vbCrLf
                        Call tempStream.Write(commandString)
                    End If

                    ' Add GRS file to script
                    commandString = "-d " & dld & " 1" & vbCrLf
                    Call tempStream.Write(commandString)

                    commandString = strWaitTimeDelay & vbCrLf
                    Call tempStream.Write(commandString)

                    ' Add other scripts, and at the end of script halt connection to clock
                    If auxScript <> "" AndAlso Not AppendScript(tempStream, auxScript) Then Throw New Exception("SendDownload could not read script '" & auxScript & "'.")
                    commandString = "-h "
                    Call tempStream.Write(commandString)
                    tempStream.WriteLine()

                    tempStream.Close()
                    returnCode = WaitOnIxnoNor(fileName, clock)
                    If returnCode = -1 Then
                        Call debugWTL(DebugLevels.Critical, "SendDownload failed on Initial script to clock '" + clock.ClockName + "'.")
                        Throw New Exception("SendDownload failed on Initial script to clock '" + clock.ClockName + "'.")
                    End If

                    transmitTime = Nothing
                End If
            End If

            Return returnCode
        Catch ex As Exception
            ' Close can safely be called again on a StreamWriter that is already closed. This
            ' covers failures while the script is still being written; the bare file written so
            ' far is left in place.
            If Not tempStream Is Nothing Then tempStream.Close()
            debugWTL(DebugLevels.Critical, ex.ToString)
            SetError(-1, ex.Message)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Copies a template from fileLoc into the AEE folder under the clock ID and renames it
    ''' straight to .sld, without waiting for the engine. It uses the AEE folder whatever the clock
    ''' type. Returns 0 once renamed, or -1 with a message set through SetError.
    ''' </summary>
    Public Function SendScript(ByRef clockid As String, ByRef script As String) As Integer
        Dim line As String
        Dim fileName As String
        Dim readFile As StreamReader
        Dim writeFile As StreamWriter
        Dim fInfo As FileInfo
        Dim pathName As String

        Try
            If String.IsNullOrEmpty(My.Settings.AEEScriptPath) Then
                SetError(-1, "Missing Configuration data for AEE. Script Path")
                Return -1
            End If

            fileName = My.Settings.AEEScriptPath & "\" & clockid
            Dim pollCount As Integer
            pollCount = 0
            ' Same 2 s poll as SendDownloadBkGnd, but here a pending script is left in place and
            ' the call simply fails after about 10 s.
            While File.Exists(fileName & ".sld")
                Thread.Sleep(2000)
                pollCount += 1
                If pollCount > 4 Then
                    SetError(-1, "Transmission pending to clock " & clockid & " and clock does not appear to be responding")
                    Return -1
                End If
            End While

            writeFile = New StreamWriter(fileName, False)
            pathName = fileLoc & "\" & script.ToString()
            If File.Exists(pathName) Then
                readFile = File.OpenText(pathName)
                While readFile.Peek <> -1
                    line = readFile.ReadLine()
                    writeFile.Write(line)
                    writeFile.WriteLine()
                End While
                readFile.Close()

                ' The writer is closed before the move, so the whole template is on disk when the
                ' engine sees the .sld name. MoveTo throws if an .sld of that name has appeared
                ' meanwhile, and the catch reports it.
                writeFile.Close()
                fInfo = New FileInfo(fileName)
                fInfo.MoveTo(fileName & ".sld")
                fInfo = Nothing
                Return 0
            Else
                SetError(-1, "Missing Script Template " & script.ToString())
                Return -1
            End If
        Catch ex As Exception
            SetError(-1, "Error Writing Script File")
            debugWTL(DebugLevels.Info, ex.ToString())
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Asks the FileUp COM object, created late-bound, to unregister this machine by name, and
    ''' returns its status code. Only 0 clears the PRIRORIORegistered setting; every code is logged
    ''' with its text.
    ''' </summary>
    Public Function unRegister() As Long
        Dim errStatus As Long
        Dim myFileUp As HttpFile

        ' The FileUp component is created by its ProgId.
        myFileUp = CreateObject("PRIRORIOFileUp.HttpFile")

        errStatus = myFileUp.UnRegister(Environment.MachineName)

        If errStatus = 0 Then
            ' Unregistration success
            My.Settings.PRIRORIORegistered = 0 ' Not registered
        End If
        debugWTL(DebugLevels.Info, "FileUp UnRegistration Return Code = " & errStatus.ToString & ": " & GetFileUpStatusString(errStatus))

        ' Release the FileUp object
        myFileUp = Nothing

        Return errStatus
    End Function

    ''' <summary>
    ''' Search file for the last occurrence of string. If lineNum is provided, then return that line number.
    ''' Allow some special characterstics at the start of the strings to avoid confusion.
    ''' Return nothing if string was not found.
    ''' </summary>
    ''' <param name="lineNum">Receives the line number where the string was last found.</param>
    ''' <returns>String from line where found.</returns>
    ''' <remarks>Lines not starting with the line prefix are appended to the found string.</remarks>
    Public Function getLastLine(fileName As String, strSearch As String, Optional ByRef lineNum As Integer = 0, Optional endSearch As Integer = 0, Optional startSearch As Integer = 1) As String
        Dim i As Integer
        Dim dataString As String
        Dim dataStream As FileStream
        Dim readFile As StreamReader
        Dim rtnString As String
        Dim currentLineNum As Integer

        Try
            ' Or evaluates every test. A missing file, a negative endSearch or a startSearch below
            ' 1 each return Nothing without opening the file.
            If Not File.Exists(fileName) Or endSearch < 0 Or startSearch < 1 Then
                Return Nothing
            End If

            ' FileShare.Read lets other readers share the file but denies writers, so the open
            ' fails while another handle has it open for writing.
            dataStream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            readFile = New StreamReader(dataStream)
            rtnString = Nothing

            ' Start at startSearch (if provided)
            currentLineNum = 1
            While readFile.Peek <> -1 And startSearch > 1
                dataString = readFile.ReadLine()
                startSearch -= 1
                currentLineNum += 1
            End While

            While readFile.Peek <> -1
                dataString = readFile.ReadLine()
                ' Once a match is stored, each later line that does not start with
                ' DAT_LINE_START_PREFIX is appended to it with no separator, as a continuation. A
                ' prefixed line adds nothing unless it matches itself.
                If Not (dataString.StartsWith(DAT_LINE_START_PREFIX)) And Not String.IsNullOrWhiteSpace(rtnString) Then
                    rtnString = rtnString & dataString
                End If
                ' IndexOf is case-sensitive. Each match replaces the stored text and lineNum, so
                ' the last match in the range wins. With no match, lineNum keeps the caller's
                ' value and the result is Nothing.
                i = dataString.IndexOf(strSearch)
                If i <> -1 Then
                    rtnString = dataString
                    lineNum = currentLineNum
                End If
                ' endSearch = 0 never equals a line number, so the scan runs to the end of the
                ' file; otherwise the line numbered endSearch is the last one read.
                If currentLineNum = endSearch Then Exit While
                currentLineNum += 1
            End While
            readFile.Close()
            Return rtnString
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString())
            Return Nothing
        End Try
    End Function

    Public Sub startAEEifNeeded()
        ' checkProcess returns 1 when the engine is running, 0 when it is not and -1 on error, and
        ' the engine is started only on 0.
        If checkProcess(AEE) = 0 Then
            StartIxnoNorEngine(strEthernetEngineName)
        End If
    End Sub
    Public Sub startAESifNeeded()
        ' Uses the same rule as startAEEifNeeded, applied to the serial engine.
        If checkProcess(AES) = 0 Then
            StartIxnoNorEngine(strSerialEngineName)
        End If
    End Sub
    ''' <summary>
    ''' Waits for datFileName's last-write time to move away from oldFileDate. Returns
    ''' CLOCKWAIT_SUCCESS when it changes; otherwise, after loopCnt + 1 sleeps, it returns
    ''' CLOCKWAIT_TIMEOUT if the file exists or CLOCKWAIT_NODATA if it does not.
    ''' </summary>
    Public Function waitForClockResponse(oldFileDate As DateTime,
                                 datFileName As String, delay As Integer, Optional loopCnt As Integer = 4, Optional doEvents As Boolean = False) As Integer
        Dim progName As String
        Dim elapsedTimeSpan As TimeSpan
        Dim elapsedLoopCnt As Integer

        progName = System.Reflection.MethodBase.GetCurrentMethod().ToString
        Dim newFileDate As DateTime
        elapsedLoopCnt = 0
        newFileDate = oldFileDate
        ' if the file time does not change, loop
        While (oldFileDate = newFileDate) 'next time than the last one
            ' sleep delay ms
            newFileDate = File.GetLastWriteTime(datFileName)
            ' The time is read before each sleep, and the count is checked before the loop test.
            ' So delay 500 with loopCnt 4 allows five reads and five sleeps, about 2.5 s, and a
            ' change first seen on the fifth read is not acted on.
            If doEvents Then
                ' Wait keeps the UI responsive by pumping messages in 50 ms steps, which suits a
                ' caller on the UI thread; Thread.Sleep blocks the thread outright.
                Wait(delay)
            Else
                Threading.Thread.Sleep(delay)
            End If
            elapsedLoopCnt += 1
            If elapsedLoopCnt > loopCnt Then
                If File.Exists(datFileName) Then
                    Call debugWTL(DebugLevels.Critical, String.Format("{0} CLOCKWAIT_TIMEOUT", progName))
                    Return CLOCKWAIT_TIMEOUT
                Else
                    Return CLOCKWAIT_NODATA
                End If
            End If
        End While

        ' The logged span is the difference between the two file times, not the time spent waiting
        ' here.
        elapsedTimeSpan = newFileDate.Subtract(oldFileDate)
        Call debugWTL(DebugLevels.Critical, String.Format("{0} Waited {1} seconds.", progName, elapsedTimeSpan))
        Return CLOCKWAIT_SUCCESS

    End Function
    ''' <summary>
    ''' Sleeps in 50 ms slices and calls Application.DoEvents after each one. The body adds 50 and
    ''' Next adds 1, so ms = 200 runs with the counter at 0, 51, 102 and 153 and stops at 204,
    ''' giving four slices or 200 ms; ms = 0 still gives one slice.
    ''' </summary>
    Public Sub Wait(ByVal ms As Integer)
        For intIntervalCounter As Integer = 0 To ms
            intIntervalCounter += 50
            Call Thread.Sleep(50)
            Call Application.DoEvents()
        Next
    End Sub

#End Region

    ' Gets the firmware version of the selected clock
    Public Function ClockFirmwareVersion(ByVal newclock As General.Clock, ByVal datFileName As String, Optional ByRef targetSW As String = Nothing) As String
        Dim returnCode As Integer
        Dim asrCmd As String = Nothing
        Dim showMsg As Boolean = True
        Dim clockFWVersion As String
        Dim markerPos As Integer
        Dim location As Integer

        ' A non-blank value from GetClockVersion for this serial is returned at once, and the
        ' clock is not contacted.
        clockFWVersion = GetClockVersion(newclock.ClockSerial)
        If Not String.IsNullOrWhiteSpace(clockFWVersion) Then
            debugWTL(DebugLevels.Critical, String.Format("Version returned from IxnoNor: {0}", clockFWVersion))
            Return clockFWVersion
        End If
        Try
            ' With no targetSW, or one equal to SystemUpdateItemName ignoring case, the plain
            ' version command is sent and the reply is parsed and shown to the user. Otherwise
            ' targetSW is appended after RS and the reply is read as a name: value pair, with no
            ' message.
            If String.IsNullOrEmpty(targetSW) Or (String.Compare(SystemUpdateItemName, targetSW, True) = 0) Then
                showMsg = True
                asrCmd = versionCmd ' "SR1K"
            Else
                showMsg = False
                asrCmd = versionCmd + RS + targetSW
            End If
            ' The dat file is read only when sendCommandAndWait returns 0. The reply is the last
            ' line containing versionCmd, together with any continuation lines.
            returnCode = sendCommandAndWait(newclock, asrCmd, datFileName, 3, REGISTER_CLOCK, False)
            If returnCode = 0 Then
                clockFWVersion = getLastLine(datFileName, versionCmd, 0, 0, 1)
                If clockFWVersion IsNot Nothing Then
                    If showMsg = True Then
                        putMsg("Clock firmware respone " & clockFWVersion, "Clock Firmware Check", True)
                        clockFWVersion = clockFWVersion.ToUpper
                        ' Drops the first 22 characters and the final one, keeps what follows "VER
                        ' " if present, then cuts at the first space: a remainder of "ABC VER
                        ' 1.2.3 X" becomes "1.2.3". A remainder with no space makes Remove throw,
                        ' and the catch then shows the error and returns Nothing.
                        clockFWVersion = clockFWVersion.Substring(22, clockFWVersion.Length - 1 - 22)
                        markerPos = clockFWVersion.IndexOf("VER ")
                        If markerPos >= 0 Then
                            clockFWVersion = clockFWVersion.Substring(markerPos + 4, clockFWVersion.Length - markerPos - 4)
                        End If
                        location = clockFWVersion.IndexOf(" ")
                        clockFWVersion = clockFWVersion.Remove(location)
                        Return clockFWVersion
                    Else
                        ' Checks, ignoring case, that the reply names targetSW, then takes the
                        ' trimmed text after the first colon. For example, targetSW "NAME" with
                        ' the reply "NAME: 1.4" gives "1.4".
                        location = clockFWVersion.IndexOf(targetSW, StringComparison.InvariantCultureIgnoreCase)
                        If location >= 0 Then
                            markerPos = clockFWVersion.IndexOf(":")
                            If markerPos >= 0 Then
                                clockFWVersion = clockFWVersion.Substring(markerPos + 1, clockFWVersion.Length - 1 - markerPos)
                                clockFWVersion = clockFWVersion.Trim
                                Return clockFWVersion
                            End If
                        End If
                        debugWTL(DebugLevels.Critical, "ClockFirmwareVersion: Response incorrectly formatted: " & clockFWVersion)
                    End If
                End If
            End If
            Return Nothing
        Catch ex As Exception
            putMsg("Fatal: ClockFirmwareVersion Error" & vbCrLf & ex.ToString(), "Clock Firmware Check", False)
            debugWTL(DebugLevels.Critical, ex.ToString())
            Return Nothing
        End Try
    End Function

    Public Sub CheckForFirmwareUpdateCallback(ByVal ar As IAsyncResult)
        Dim res As AsyncResult = ar
        ' AsyncResult gives back the delegate BeginInvoke was called on, which EndInvoke must be
        ' called on to get the result.
        Dim del As Global.IXVINOR.General.ClockUpdateDelegate = res.AsyncDelegate
        Dim ctArgs As ClockTaskArgs = ar.AsyncState
        Dim returnCode As Integer


        ' Runs on a thread pool thread when checkForFirmwareUpdate finishes. EndInvoke collects
        ' its return value, which is stored before the dialog is closed.
        returnCode = del.EndInvoke(ctArgs, ar)
        ' LastErrorMessage is copied here so the caller sees whatever message was set during the
        ' check.
        ctArgs.errMsg = LastErrorMessage
        ctArgs.retCode = returnCode
        ctArgs.updateDlg.Close()
    End Sub
    ''' <summary>
    ''' Runs checkForFirmwareUpdate through a delegate on a thread-pool thread while a modal status
    ''' dialog blocks the caller. The callback stores the result and closes the dialog, and then
    ''' retCode is returned. A clock that is not Ethernet gets 3 at once, and nothing is run.
    ''' </summary>
    Public Function RunCheckForFirmwareUpdate(ByVal clock As General.Clock, Optional ByVal bSetHostName As Boolean = False) As Integer
        Dim cba As IAsyncResult
        Dim ctArgs As New General.ClockTaskArgs
        Dim updDlg As New StatusFrm
        Dim del As ClockUpdateDelegate

        If clock.CommType <> "E" Then
            Return 3
        End If
        ctArgs.updateDlg = updDlg
        ctArgs.clock = clock
        ctArgs.bUpdateHost = bSetHostName
        updDlg.SetTitle("Firmware Check")
        updDlg.SetMessage(String.Format("Connecting to clock: {0}.    Please wait ...", clock.ClockName), 0)
        ' Creates the dialog's window before BeginInvoke, so the callback's Close has a window to
        ' act on even if the check ends before ShowDialog runs.
        Dim h As IntPtr = ctArgs.updateDlg.Handle
        del = New ClockUpdateDelegate(AddressOf checkForFirmwareUpdate)
        ' ctArgs is passed both as the argument and as the AsyncState the callback reads back.
        cba = del.BeginInvoke(ctArgs, AddressOf CheckForFirmwareUpdateCallback, ctArgs)

        updDlg.ShowDialog()
        Debug.WriteLine("RunCheckForFirmwareUpdate returning: " & ctArgs.retCode.ToString())
        Return ctArgs.retCode
    End Function
    ''' <summary>
    ''' An empty or Nothing value on either side gives -1, the same value as a lower serial.
    ''' Otherwise whitespace and then leading zeros are trimmed, so " 00123" and "123" give 0, and
    ''' "000" and "0" both become empty and also give 0. The final String.Compare is
    ''' culture-sensitive and case-sensitive.
    ''' </summary>
    Public Function CompareSerialNumbers(ByVal userSN As String, ByVal clockSN As String) As Integer
        If String.IsNullOrEmpty(userSN) Or String.IsNullOrEmpty(clockSN) Then Return -1

        Dim sn1 As String = userSN.Trim()
        Dim sn2 As String = clockSN.Trim()

        sn1 = sn1.TrimStart("0")
        sn2 = sn2.TrimStart("0")

        Return String.Compare(sn1, sn2)
    End Function
    Public Function CompareVersions(v1 As String, v2 As String) As Integer
        Dim parts1 As String() = v1.Split(New Char() {"."c})
        Dim parts2 As String() = v2.Split(New Char() {"."c})
        Dim minParts As Integer = Math.Min(parts1.Length, parts2.Length)

        Dim num1 As Integer
        Dim num2 As Integer
        Dim c1 As Char
        Dim c2 As Char
        Dim p1 As String
        Dim p2 As String
        Dim p1s As String
        Dim p2s As String

        For i = 0 To minParts - 1
            p1 = parts1(i)
            p2 = parts2(i)

            ' A trailing letter is split off as a sub-level, and a part with no letter counts as
            ' A, so "2" equals "2A" and sorts below "2B". Every part must be non-empty, because
            ' its last character is read directly.
            If Char.IsLetter(p1(p1.Length - 1)) Then
                c1 = p1(p1.Length - 1)
                p1s = p1.Substring(0, p1.Length - 1)
            Else
                p1s = p1
                c1 = "A"
            End If

            If Char.IsLetter(p2(p2.Length - 1)) Then
                c2 = p2(p2.Length - 1)
                p2s = p2.Substring(0, p2.Length - 1)
            Else
                p2s = p2
                c2 = "A"
            End If

            ' A part that does not parse, such as "x", counts as 0, because TryParse sets its
            ' output to 0 on failure.
            Int32.TryParse(p1s, num1)
            Int32.TryParse(p2s, num2)

            ' The numbers decide first and the letters only break ties: "1.10" against "1.9" gives
            ' 1, since 10 > 9.
            If num1 < num2 Then
                Return -1
            ElseIf num1 > num2 Then
                Return 1
            Else
                If c1 < c2 Then
                    Return -1
                ElseIf c1 > c2 Then
                    Return 1
                End If
            End If
        Next

        ' Otherwise, the longer version is greater
        If parts1.Length < parts2.Length Then
            Return -1
        ElseIf parts1.Length > parts2.Length Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Module
