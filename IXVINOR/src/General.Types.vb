' Shared types for time clocks and their firmware upgrades, plus the upgrade-and-sync routine and
' two lookups that query the running engine for clock details. UpgradeData is read from an XML
' upgrade file through XmlSerializer, and its GetClockUpgradeInfo picks the TerminalUpgradeItem
' whose Model matches the model part of a clock's TerminalInfo. UpgradeAndSyncClock takes a
' ClockTaskArgs and works through a fixed sequence: read the firmware version, download biometric
' data first for some biometric clocks, load the upgrade file, compare its LatestVersion with the
' firmware, run prerequisites, then check for a firmware update. It reports every outcome as an
' UpdateNeededType and records errors through SetError. Option Compare Text makes plain "=" string
' comparisons in this module case-insensitive, which the serial-number lookups rely on.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports IXVINOR.GalveLor
Imports System.Reflection
Imports System.Windows

Partial Public Module General

    ''' <summary>
    ''' NotFound is -1, so it sorts below the OffLine/OnLine pair.
    ''' </summary>
    Public Enum TimeClockStatus
        NotFound = -1
        OffLine = 0
        OnLine = 1
    End Enum

    ''' <summary>
    ''' UpgradeAndSyncClock gets this from TerminalInfo and treats only Falcon and S700 specially.
    ''' </summary>
    Public Enum TerminalType
        Unknown = 0
        Falcon = 1
        S700 = 2
    End Enum

    Public Enum enrollmentUpdateType
        noEnrollment = 0
        vFilesOnly = 1
        vFilesAndFP = 2
    End Enum

    Public Structure ComSetting
        Dim name As String                      ' com port name
        Dim autoans As String                  ' auto answer
        Dim init1 As String                     ' initialization string 1
        Dim initdone As String                  ' initialzation done string
        Dim modem As String                     ' modem string
        Dim settings As String                  ' com port settings
    End Structure

    Public Structure Port
        Dim Name As String
        Dim BitRate As String
        Dim Parity As String
        Dim Data As String
        Dim StopBits As String
        Dim Modem As String
        Dim AutoAns As String
    End Structure

    Public Structure Schedule
        Dim ScheduleName As String
        Dim ScheduleType As String
        Dim ScheduleTime As String
        Dim ScheduleDate As String
        Dim DowM As Integer
        Dim DowT As Integer
        Dim DowW As Integer
        Dim DowTh As Integer
        Dim DowF As Integer
        Dim DowSa As Integer
        Dim DowSu As Integer
        Dim EveryDay As Integer
        Dim WeekDays As Integer
        Dim DayInterval As Integer
        Dim WeekInterval As Integer
    End Structure

    ''' <summary>
    ''' A value type, so each assignment makes an independent copy. TerminalInfo supplies the model
    ''' used to look up upgrade data (the text before any "/"). Biometrics is compared with
    ''' NOBIOMETRICS to decide whether biometric data is downloaded before an upgrade.
    ''' </summary>
    Public Structure Clock
        Dim ClockName As String
        Dim ClockSerial As String
        Dim CustomerNo As String
        Dim ClockID As String
        Dim CommType As String
        Dim IP As String
        Dim MacAddr As String
        Dim PortNo As String
        Dim PhoneNo As String
        Dim WelcomeMessage As String
        Dim TimeFormat As Integer
        Dim DateFormat As Integer
        Dim Language As String
        Dim LunchKey As Integer
        Dim TransfersKey As Integer
        Dim TransfersDept As Integer
        Dim TransfersJob As Integer
        Dim TipsAndGR As Integer
        Dim TipsOnly As Integer
        Dim TipsPlusGR As Integer
        Dim CurrencySymbol As String
        Dim ProximityCardFile As String
        Dim Biometrics As Integer
        Dim BarcodeString As String
        Dim FirmwareFile As String
        Dim LastPunch As Integer
        Dim Enrollment As Integer
        Dim DeptLength As Integer
        Dim JobLength As Integer
        Dim TimeZone As String
        Dim Password As String
        Dim PinEntry As Integer
        Dim RepunchInterval As Integer
        Dim TerminalInfo As String
        Dim HostSearchEnabled As Integer
        Dim CloudMigrated As String
        Dim CloudID As String
        Dim CloudRegCode As String
        Dim CloudResponseMessage As String
    End Structure

    ''' <summary>
    ''' Negative means failure, zero means nothing was done, positive means success.
    ''' </summary>
    Public Enum UpdateResult
        Failed = -1       'Update attempted, but failed
        UptoDate = 0       'No updates required, already upto date
        Success = 1       'Update successful
    End Enum

    ''' <summary>
    ''' Each member is a distinct bit, but UpgradeAndSyncClock compares with "=", so a combined
    ''' value does not match LowMemory or Passed.
    ''' </summary>
    Public Enum UpgradePreRequisite
        Passed = 0
        Failed = 1
        UbootUpdate = 2
        LowMemory = 4
        SystemError = 8
    End Enum

    ''' <summary>
    ''' This is the return type of UpgradeAndSyncClock, where Yes and No count as a completed check
    ''' and every other value leads to an error being recorded.
    ''' </summary>
    Public Enum UpdateNeededType
        Fail = -1
        DontKnow = 1
        Yes = 2
        No = 3
        PreReqFailed = 4
        Incompatible = 5
        DataSyncFail = 6
    End Enum

    Public Enum UpdateMode
        Normal = 0
        ForceAndVerify = 1
        ForceNoVerify = 2
    End Enum

    ''' <summary>
    ''' Passed ByRef through the update routines. UpgradeAndSyncClock temporarily rewrites
    ''' clock.TerminalInfo on this object and restores it afterwards.
    ''' </summary>
    Public Class ClockTaskArgs
        Inherits System.EventArgs

        Public clock As Clock
        Public downloadFile As String
        Public auxFile As String
        Public downloadDesc As String
        Public retCode As Integer
        Public errMsg As String
        Public updateDlg As StatusFrm
        Public bUpdateHost As Boolean

    End Class
    Public Delegate Function ClockUpdateDelegate(ByRef args As ClockTaskArgs) As Integer


    ''' <summary>
    ''' XmlType renames the element type to "Update" in the upgrade XML, so files must use that name
    ''' rather than the class name.
    ''' </summary>
    <XmlType("Update")>
        Public Class UpDateItem
            Public Name As String
            Public Description As String
            Public UpgradeVersions As String      ' A comma delimited list of versions the upgrade can brought the clock up to.
            Public ExpectedVersion As String    ' The expected version after the upgrade was performed.            
            Public DownloadFile As String
            Public Reboot As Boolean
            Public RebootWait As Integer        ' Time in seconds to wait after reboot
            Public Target As String
        End Class

        ''' <summary>
        ''' Model is matched case-insensitively against the clock model, and LatestVersion is
        ''' compared with the clock's firmware version to decide whether an upgrade is needed.
        ''' </summary>
        Public Class TerminalUpgradeItem
            Public Model As String
            Public LatestVersion As String
            <XmlArray("Updates"), XmlArrayItem(GetType(UpDateItem))> 'Must use XmlArrrayItem attribute
        Public UpdateItems() As UpDateItem
        End Class

        ''' <summary>
        ''' Root object of the upgrade XML file. It is written with WriteUpgradeInfo and read with
        ''' the shared ReadUpgradeInfo.
        ''' </summary>
        Public Class UpgradeData
            <XmlAttribute>
            Public UpgradeFormat As String 'Format when xml files switched to 2.0  (2.0 added 11/27/2019)
            <XmlArray("Terminals"), XmlArrayItem(GetType(TerminalUpgradeItem))> 'Must use XmlArrrayItem attribute
        Public TerminalUpgradeInfo() As TerminalUpgradeItem

            ''' <summary>
            ''' XmlSerializer calls this constructor before filling members, so a file without the
            ''' UpgradeFormat attribute still reads back as "2.0".
            ''' </summary>
            Sub New()
                UpgradeFormat = "2.0"
            End Sub

            ''' <summary>
            ''' Serializes the current instance and returns 0, or returns -1 after logging any
            ''' exception.
            ''' </summary>
            Public Function WriteUpgradeInfo(ByRef xmlFile As String) As Integer
                Dim upgData As UpgradeData = Nothing
                Dim upgDataSerializer As XmlSerializer
                Dim sw As StreamWriter
                Try
                    upgDataSerializer = New XmlSerializer(GetType(UpgradeData))

                    ' This StreamWriter constructor overwrites an existing file rather than
                    ' appending to it.
                    sw = New StreamWriter(xmlFile)
                    upgDataSerializer.Serialize(sw, Me)
                    sw.Close()
                    Return 0
                Catch ex As Exception
                    debugWTL(DebugLevels.Critical, " WriteUpgradeInfo Error: " & ex.Message)
                    Return -1
                End Try
            End Function

            ''' <summary>
            ''' Returns Nothing both when the file is missing and when deserialization throws, so
            ''' callers only need a single Nothing check.
            ''' </summary>
            Public Shared Function ReadUpgradeInfo(ByRef xmlFile As String) As UpgradeData
                Dim upgData As UpgradeData = Nothing
                Dim upgDataSerializer As XmlSerializer

                Try
                    upgDataSerializer = New XmlSerializer(GetType(UpgradeData))

                    If Not File.Exists(xmlFile) Then
                        debugWTL(DebugLevels.Critical, "Upgrade file " & xmlFile & " not found.")
                        Return Nothing
                    End If

                    Using sr As New StreamReader(xmlFile)
                        upgData = DirectCast(upgDataSerializer.Deserialize(sr), UpgradeData)
                        sr.Close()
                    End Using
                    Return upgData
                Catch ex As Exception
                    debugWTL(DebugLevels.Critical, "GetUpgradeInfo Error: " & ex.Message)
                    ReadUpgradeInfo = Nothing
                End Try
            End Function

        ''' <summary>
        ''' The clock model is the text of TerminalInfo before the first "/", or all of it when
        ''' there is no "/". For example, "ABC/1.2" gives "ABC".
        ''' </summary>
        Public Function GetClockUpgradeInfo(ByRef clk As Clock) As TerminalUpgradeItem
            Dim clockModel As String
            Dim pos As Integer
            Dim retVal As TerminalUpgradeItem = Nothing
            Try
                ' Default model when TerminalInfo is empty. UpgradeAndSyncClock returns Fail on
                ' blank TerminalInfo first, so that caller never reaches this default.
                If String.IsNullOrEmpty(clk.TerminalInfo) Then
                    clockModel = "6170"
                Else
                    clockModel = clk.TerminalInfo
                    pos = clockModel.IndexOf("/")
                    If pos >= 0 Then clockModel = clockModel.Substring(0, pos)
                End If

                ' If the file had no Terminals list, this loop throws and the Catch returns
                ' Nothing.
                For Each tup As TerminalUpgradeItem In Me.TerminalUpgradeInfo
                    ' The first matching entry wins, and later entries with the same Model are
                    ' ignored.
                    If String.Equals(tup.Model, clockModel, StringComparison.InvariantCultureIgnoreCase) Then
                        retVal = tup
                        Exit For
                    End If
                Next
                Return retVal
            Catch ex As Exception
                debugWTL(DebugLevels.Critical, "Error GetClockUpgradeInfo() " & ex.Message)
                Return Nothing
            End Try

        End Function

    End Class

    ' Returns codes for clock update
    Public Function UpgradeAndSyncClock(ByRef CArgs As ClockTaskArgs) As UpdateNeededType


        Dim clockCopy As New Clock
        Dim syncErrorMsg As String = Nothing
        Dim taskEventLogId As Integer = 0
        Dim bUpdateFailed As Boolean = False
        Dim installPreReqFailed As Boolean = False
        Dim specialClock As Boolean = False
        Dim bUBootUpdate As Boolean = False
        Dim datFileName As String = Nothing
        Dim fwVer As String = Nothing
        Dim bDataSynced As Boolean = False
        Dim retNeedsPatching As UpdateNeededType
        Dim dataSyncFailed As Boolean
        Dim retPreReqStatus As UpgradePreRequisite
        Dim terminal As TerminalType

        ' The method signature is used as a prefix for every log line written below.
        Dim methodName As String = MethodBase.GetCurrentMethod().ToString()
        debugWTL(DebugLevels.Critical, methodName)

        Try
            ' Clock is a Structure, so this copies it. Later writes to CArgs.clock.TerminalInfo do
            ' not reach clockCopy.
            clockCopy = CArgs.clock

            ' Set failure
            If String.IsNullOrWhiteSpace(clockCopy.TerminalInfo) Then
                Dim msg As String

                msg = "Unable to detect the clock type."
                debugWTL(DebugLevels.Critical, methodName & " " & msg)
                SetError(-1, msg)
                Return General.UpdateNeededType.Fail
            Else
                terminal = General.TerminalTypeFromTerminalInfo(clockCopy.TerminalInfo)

                debugWTL(DebugLevels.Critical, methodName & " " & "Clock type was: " & terminal.ToString)
            End If

            bUpdateFailed = False
            installPreReqFailed = False
            retNeedsPatching = General.UpdateNeededType.DontKnow
            ' datFileName is passed ByRef to ClockFirmwareVersion, and a blank result ends the
            ' routine with Fail.
            fwVer = ClockFirmwareVersion(clockCopy, datFileName, Nothing)
            If String.IsNullOrWhiteSpace(fwVer) Then

                Dim msg As String

                msg = "Unable to detect the firmware version."
                debugWTL(DebugLevels.Critical, methodName & " " & msg)
                SetError(-1, msg)
                Return General.UpdateNeededType.Fail
            End If

            ' In VB, Not binds looser than "=", so this tests that Biometrics differs from
            ' NOBIOMETRICS. fwVer was already checked as non-blank above.
            If Not clockCopy.Biometrics = NOBIOMETRICS And Not String.IsNullOrEmpty(fwVer) Then
                If terminal = TerminalType.Falcon Then
                    ' A Falcon becomes a special clock when CompareVersions of this threshold
                    ' against fwVer returns zero or less. The second threshold below sets the
                    ' U-Boot flag the same way.
                    If General.CompareVersions("2.05.10L", fwVer) <= 0 Then
                        specialClock = True
                    End If
                    If General.CompareVersions("2.05.21B", fwVer) <= 0 Then
                        bUBootUpdate = True
                    End If
                End If
                ' Every biometric S700 is treated as special, and only the U-Boot flag depends on
                ' the version.
                If terminal = TerminalType.S700 Then
                    specialClock = True
                    If General.CompareVersions("2.05.16Y", fwVer) <= 0 Then
                        bUBootUpdate = True
                    End If
                End If
            End If

            If (specialClock) Then
                'Download data
                taskEventLogId = General.GetClockBiometrics(CArgs, bUBootUpdate)
                bDataSynced = True
                If (taskEventLogId < 0) Then
                    retNeedsPatching = General.UpdateNeededType.DataSyncFail
                    syncErrorMsg = LastErrorMessage
                End If
            End If
            Dim savedTerminalInfo As String

            Dim upgData As UpgradeData = UpgradeData.ReadUpgradeInfo(UpgradeInfoFile)
            If upgData Is Nothing Then
                Dim msg As String

                msg = "Unable to load upgrade information file."
                debugWTL(DebugLevels.Critical, methodName & " " & msg)
                SetError(-1, msg)
                Return General.UpdateNeededType.Fail
            End If

            ' The upgrade file must list this clock's model and a LatestVersion, otherwise the
            ' routine returns Fail.
            Dim terminalItem As TerminalUpgradeItem = upgData.GetClockUpgradeInfo(clockCopy)
            If terminalItem Is Nothing Then
                Dim msg As String

                msg = "Upgrade information not found for clock " & clockCopy.ClockName & vbCrLf & "Cannot check for firmware upgrade."
                debugWTL(DebugLevels.Critical, methodName & " " & msg)
                SetError(-1, msg)
                Return General.UpdateNeededType.Fail
            End If


            If terminalItem.LatestVersion Is Nothing Then
                Dim msg As String

                msg = "Upgrade information: LatestVersion not found for clock " & clockCopy.ClockName & vbCrLf & "Cannot check for firmware upgrade."

                debugWTL(DebugLevels.Critical, methodName & " " & msg)
                SetError(-1, msg)
                Return General.UpdateNeededType.Fail
            End If

            ' Starting at 1 means that if CompareVersions throws, the routine still goes on to the
            ' upgrade path, as if a newer version existed.
            Dim nCompare As Integer = 1
            Dim latestVer As String = terminalItem.LatestVersion
            Try

                nCompare = General.CompareVersions(latestVer, fwVer)
            Catch ex1 As Exception
                Dim msg As String = "Version Error, LatestVersion was " & latestVer & vbCrLf &
                    "Firmware version was " & fwVer
                debugWTL(DebugLevels.Critical, methodName & " " & msg)
                'Proceed anyway
            End Try


            ' A positive result from CompareVersions(latestVer, fwVer) takes the upgrade path,
            ' while zero or less means the clock is treated as current.
            If (nCompare > 0) Then
                ' A new version needs to be installed
                ' Check for prerequistes firmware update. If prerequisites fail then don't update.
                Dim clockInfoObj As New Clock
                savedTerminalInfo = clockCopy.TerminalInfo

                retPreReqStatus = General.RunClockUpgradePreRequisites(clockInfoObj, CArgs)

                ' On a Falcon, LowMemory alone does not stop the check. TerminalInfo on
                ' CArgs.clock is swapped to "6170-16" for CheckForFirmwareUpdate and put back
                ' afterwards, and the final result is still forced to Incompatible. clockCopy is a
                ' copy of the Clock structure, so it and terminal keep the original values.
                If retPreReqStatus = General.UpgradePreRequisite.LowMemory AndAlso terminal = TerminalType.Falcon Then
                    CArgs.clock.TerminalInfo = "6170-16"
                    retPreReqStatus = General.UpgradePreRequisite.Passed
                    installPreReqFailed = True
                End If

                If retPreReqStatus = General.UpgradePreRequisite.Passed Then
                    ' Yes or No means the check finished; any other result flags the update as
                    ' failed.
                    Dim updFlag As UpdateNeededType = CheckForFirmwareUpdate(CArgs, False, False)
                    retNeedsPatching = updFlag
                    If (updFlag <> UpdateNeededType.Yes And updFlag <> UpdateNeededType.No) Then
                        bUpdateFailed = True
                    End If
                Else
                    bUpdateFailed = True
                    retNeedsPatching = General.UpdateNeededType.PreReqFailed
                End If
                CArgs.clock.TerminalInfo = savedTerminalInfo 'Restore
            Else
                ' A DataSyncFail recorded earlier is kept here, and only an untouched DontKnow
                ' becomes No.
                If retNeedsPatching = General.UpdateNeededType.DontKnow Then retNeedsPatching = General.UpdateNeededType.No
            End If


            If installPreReqFailed Then
                ' installPreReqFailed is set only by the Falcon LowMemory branch, and it overrides
                ' whatever CheckForFirmwareUpdate returned.
                SetError(-1, $"Clock {clockCopy.ClockName} is not hardware compatible. Contact your PRIRORIO representative.")
                retNeedsPatching = General.UpdateNeededType.Incompatible
            End If
            ' retPreReqStatus keeps its default of Passed (0) when no newer version was found. A
            ' negative taskEventLogId takes this error path with the sync error.
            If (bUpdateFailed Or retPreReqStatus <> UpgradePreRequisite.Passed Or taskEventLogId < 0) Then
                ' The saved sync error message takes precedence over LastErrorMessage, even when
                ' the upgrade path later replaced retNeedsPatching.
                dataSyncFailed = (taskEventLogId < 0)
                If dataSyncFailed Then
                    SetError(-1, syncErrorMsg)
                Else
                    SetError(-1, LastErrorMessage)
                End If
            End If
            Return retNeedsPatching

        Catch ex As Exception
            ' If the exception occurs before the copy, clockCopy is still an empty Clock and the
            ' name shows as empty.
            debugWTL(DebugLevels.Critical, "Error performing clock firmware update for clock " & clockCopy.ClockName & ". " & ex.Message)
            SetError(-1, "Error performing clock firmware update for clock " & clockCopy.ClockName & ".")
            Return General.UpdateNeededType.Fail
        End Try

    End Function

    ' Check if the clock is online before performing any operations
    Public Function IsClockOnline(serialNumber As String) As Boolean
        Dim clocks As ClockDetails() = Nothing
        Dim sn As String
        ' When the engine is not running, the clock is reported offline without any lookup.
        If (IsGalveLorRunning(False) = False) Then
            Return False
        End If
        clocks = General.GetEngineClockDetails(strEthernetEngineName)
        If (clocks Is Nothing = False) Then
            For Each clk As ClockDetails In clocks
                ' Serials from the engine are trimmed of spaces and then of leading zeros, so "
                ' 00123 " becomes "123". The caller must therefore pass the serial without leading
                ' zeros. Option Compare Text makes the match case-insensitive.
                sn = clk.SerialNumber.Trim()
                sn = sn.TrimStart("0"c)
                If sn = serialNumber Then
                    Return True
                End If
            Next
        End If
        ' Also reached when the engine returns no clock list.
        Return False
    End Function

    ''' <summary>
    ''' Uses the same engine check and serial normalisation as IsClockOnline. It returns the
    ''' matching clock's OSVersion, or String.Empty when the engine is not running or no serial
    ''' matches.
    ''' </summary>
    Public Function GetClockVersion(serialNumber As String) As String
        Dim clocks As ClockDetails() = Nothing
        Dim sn As String
        If (IsGalveLorRunning(False) = False) Then
            Return String.Empty
        End If
        clocks = General.GetEngineClockDetails(strEthernetEngineName)
        If (clocks Is Nothing = False) Then
            For Each clk As ClockDetails In clocks
                sn = clk.SerialNumber.Trim()
                sn = sn.TrimStart("0"c)
                If sn = serialNumber Then
                    Return clk.OSVersion
                End If
            Next
        End If
        Return String.Empty
    End Function

End Module
