Option Compare Text

Imports System.IO
Imports System.Data.SQLite
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Threading
Imports System.Security.Permissions
Imports System.ServiceProcess

Partial Public Module General

    Public versionString As String = "5.1"
    Public buildString As String = "1"
    Public debugMode As Integer = 3
    Private WithEvents dnldBackgroundWorker As New BackgroundWorker()
    Private statusDlg As New StatusFrm
    Private g_lastErrorCode As Integer = 0
    Private g_lastErrorMsg As String = ""

    Private regEventDir As String = "EventDir"
    Private regErrDir As String = "ErrDir"

    ' These are used to verify that the IxnoNor executables are
    ' installed on the system.
    Public AESInstalled As Boolean = False
    Public AEEInstalled As Boolean = False

    Private sysName As String
    Public myConf As String = ""
    Public Const ProgramTitle As String = "PRIRORIO TCM"
    Public Const UseDBVersion As Integer = 1
    Public OS64Bit As Integer = 0
    Public test64Bit As String = "C:\Program Files (x86)\"
    Public aeeInstance As Process
    Public Const AEE As Integer = 0
    Public Const AES As Integer = 1
    Public Const TCM As Integer = 2
    Public Const TCM_MON_SCHED As Integer = 3
    Public Const AEService As Integer = 4
    Public Const TCM_Executable As String = "IXVINOR.exe"
    Public TCMMonSchedExecutable As String = "TCMMonitorSchedTask.exe"
    Public CheckAEServiceRunning As Boolean = True

    Public Const procNameAEE As String = "IxnoNor_Ethernet"
    Public Const procNameAES As String = "IxnoNor_Serial"
    Public Const procNameTCM As String = "IXVINOR"
    Public Const procNameTCMMonSched As String = "TCMMonitorSchedTask"


    ''' <summary>
    ''' Application.StartupPath is read once when the module is first used, so every path built from
    ''' it is fixed for the life of the process.
    ''' </summary>
    Public appPath As String = Application.StartupPath
    Public Const dbName As String = "IXVINOR.db3"
    Public clockDBPath As String = Application.StartupPath & "\" & dbName
    Public languagePath As String = Application.StartupPath & "\Language\"
    Public nameComm As String = Application.StartupPath & "\ComMgr.exe"
    Public filesDir As String = Application.StartupPath & "\Files"
    ''' <summary>
    ''' Begins with a backslash so it can be appended to a base directory.
    ''' </summary>
    Public Const strTimeZoneFile As String = "\Files\GlobalZoneListSorted.txt"
    Public updateTime As Boolean = False

    Public flgInTC As Boolean = False
    'Scheduling
    Public modeCollSched As String = ""
    Public modeAdd As String = "Add"
    Public modeChange As String = "Change"
    Public modeDelete As String = "Delete"
    Public modeView As String = "View"
    Public strPleaseSelect As String = "<Please Select>"

    Public flgTimeZoneChanged As Integer = 0
    Public strWaitTimeDelay As String = "-w 1"

    Public strSetTimeZoneScriptSer As String = "SetTimeZoneSer.script"
    Public strSetTimeZoneScript As String = "SetTimeZone.Script"
    Public strPollSerial As String = "PollSerial.script"
    Public modemCfgScript As String = "SetModemDirectCfg.script"


    'Directories
    Public strFiles As String = "\Files"
    ''' <summary>
    ''' These paths begin with a backslash, so they append directly to a base such as appPath; most
    ''' also end with one, so a file name can follow.
    ''' </summary>
    Public strArchive As String = "\Files\archive\"
    Public strArchiveDB As String = "\Files\archive\DB\"
    Public strArchiveRawPunch As String = "\Files\archive\RawPunch\"
    Public strArchiveToPRIRORIO As String = "\Files\archive\ToPRIRORIO\"

    Public strRawPunch As String = "\Files\RawPunch\"
    Public strToPRIRORIO As String = "\Files\ToPRIRORIO\"

    Public logFile As String = Application.StartupPath & "\TCM.log"
    ''' <summary>
    ''' Copies the value of logFile once at start-up; a later change to logFile is not followed
    ''' here.
    ''' </summary>
    Public schedLogFile As String = logFile
    Public schedCommErrNotifyFlagFilename As String = "\schedCommErrNotify.flag"
    ''' <summary>
    ''' Built from schedCommErrNotifyFlagFilename, which must stay declared above it.
    ''' </summary>
    Public schedCommErrNotifyFlagFile As String _
        = Application.StartupPath & schedCommErrNotifyFlagFilename

    Public strFalse As String = "False"
    Public strTrue As String = "True"


#Region "Local Variables"

    ''' <summary>
    ''' Chr maps through the system ANSI code page. Under Windows-1252, 163 is the pound sign and
    ''' 128 the euro sign, but other code pages give different characters.
    ''' </summary>
    Public curPound As String = "  " & Chr(163)
    Public curEuro As String = "  " & Chr(128)
    Public Const curAUD As String = "$"
    Public Const curUSD As String = "  $"
    Public Const repCur As String = "_$_"

    Public Const strDialNumber As String = "-n "
    Public Const strSerialNo As String = "Serial#"
    Public Const strEnetcfg As String = "ENETCFG"
    Public Const strTerm As String = "term:"
    Public Const strMAC As String = "mac:"
    Public Const strHost As String = "host:"
    Public Const strCustomer As String = "Customer#"
    Public Const strNone As String = "None"
    Public Const strIdentify As String = "Identify"
    Public Const strVerify As String = "Verify"

    Public pressContinue As String = vbNewLine & vbNewLine & "Press OK to continue."

    Public Const strSchHeader As String = "ADPTCM_"
    Public Const defaultSerialScriptDelay As Integer = 240

    ' Menu items
    Public Const UPDATEFIRMWARE_ITEM As Integer = 0
    Public Const TIMECLOCKSTATUS_ITEM As Integer = 1
    Public Const PROXIMITYFILE_ITEM As Integer = 2
    Public Const ENROLL_ITEM As Integer = 3
    Public Const MANAGE_ENROLL_ITEM As Integer = 4
    Public Const CONFIGAEE_ITEM As Integer = 5
    Public Const CONFIGAES_ITEM As Integer = 6
    Public Const CONFIGADPHOST_ITEM As Integer = 7
    Public Const BACKUPSETTINGS_ITEM As Integer = 8
    Public Const RESTORESETTINGS_ITEM As Integer = 9
    Public Const REGISTER_CLOCK As Integer = 10

    Public repPassword As String = "_PWD_"
    Public repDeptFieldLength As String = "_DFL_"
    Public repJobFieldLength As String = "_JFL_"
    ''' <summary>
    ''' Being a single underscore, this marker also occurs inside every other _X_ marker, so
    ''' replacing it before them would break those markers.
    ''' </summary>
    Public repDaylight As String = "_"
    Public repTimeZone As String = "_ZONE_"
    Public repTime As String = "_TIME_"

    '''''''''''''''''''' The following are list of all the replace string
    ' This is a replace value in the welcome message
    Public welcome3 As String = "$DATE     $TIME   "
    Public repPwFile As String = "_PWVF_"

#End Region

    ' new scheduler constants

    Public Const MatchPresent = 0
    Public Const MatchNone = 1

    'Schedule
    Public schTaskNames As String() '  This value is set when the general settings are done.

#Region " Registry key"

    Public regKeyPrefix As String = "Software\GALVEFEN\IxnoNor\Enet"
    Public regKeyInterval As String = "CreateInterval"
    Public regKeyCommon As String = "CommonDataFile"
    Public regKeyGo As String = "GoMode"
    Public regKeyCreateUnits As String = "CreateUnits"
    Public regKeyConnectFile As String = "KonektFile"
    Public regKeyDateStamp As String = "DateStamp"
    Public regKeyWhoConnects As String = "WhoConnects"
    Public regKeyMinimized As String = "Minimized"
    Public regKeyListenPort As String = "ListenPort"

    ' For AE ethernet
    Public regKeyDownload As String = "DownldDir"
    Public regKeyEventDir As String = "EventDir"
    Public regKeyLogDir As String = "LogDir"
    Public regKeyScriptDir As String = "ScriptDir"

    ''''''''''''''''''''' REG ''''''''''''''
    ' Older version regkey String.
    Public regKeyPrefixSer As String = "Software\GALVEFEN\IxnoNor\Serial"
    Public regKeyCommonSer As String = "CommonDataFile" ''
    Public regKeyGoSer As String = "GoMode"
    Public regKeyDateStampSer As String = "DateStamp"
    Public regKeyMinimizedSer As String = "Minimized"
    Public useSchedVer As Integer = 1

    ' For AE serial
    Public regKeyModemScriptDir As String = "ModemScriptDir" 'AES
    Public regKeyErrDirSer As String = "ErrDir"
    Public regKeyDirConScripts As String = "DirConDir"

    'Common regkey
    'Diretory where the file has to be downloaded.
    Public regKeyDownloadDirSer As String = "DownldDir" 'Ethernet

    'Diretory where the log and event will be saved.
    Public regKeyLogDirSer As String = "LogDir"

    'Log/Event
    Public regValueAutoAns As String = "AutoAns"

    'default AE sub-key to read.
    Public regValueInit1 As String = "Init1"
    Public regValueInitDone As String = "InitDone"

    'Registry Key value
    Public regValueModem As String = "Modem"
    Public regValueSettings As String = "Settings"
    Public regValueComPorts As String = "ComPorts"

#End Region


    Public strWorkClockName As String = "" 'Set when clock detail is called.
    Public connString As String = Application.StartupPath & "\IXVINOR.db3"

    '''''''''''''''''''''''''''''''''''''''''''''Download'''''''''''''''''''
    Public fileLoc As String = Application.StartupPath & "\Files"
    Public firmwareLoc As String = Application.StartupPath & "\firmware"


    Public backupDataExtension As String = ".tcmbak"

    ''' <summary>
    ''' Uses backupDataExtension, so that field must stay declared first; the result is
    ''' "\backup_data.tcmbak".
    ''' </summary>
    Public backupDataFname As String = "\backup_data" & backupDataExtension
    Public backupSchedFname As String = "\bkupSched.db3"
    Public backupSubdir As String = "\TCM_backup"

    Public backupFileUpRegFile As String = "\PRIRORIO_Fileup.reg"

    Public bkupFile As String 'Complete path
    Public bkupDir As String 'Backup directory

    Public bkupClockDBPath As String 'Complete path for vox db to be backed up
    Public bkupSchedDBPath As String 'Complete path for sched db to be backed up
    Public bkupDataFname As String 'File to tarball
    Public bkupFileUpRegFile As String 'Ethernet file up registry data

    ' Directory for a downloan.

    ' Ethernet
    Public PRIRORIO_Downloads As String() = {"PRIRORIO_No_FPR", "PRIRORIO_Identify", "PRIRORIO_Verify"}
    Public PRIRORIO_S700Downloads As String() = {"PRIRORIO_S700No_FPR", "PRIRORIO_S700Identify"}

    ' New file for software update (1. texts, 2. consts, 3. image)
    Public UpgradeInfoFile As String = fileLoc & "\UpgradeInfo.xml"

    'The default is set as US/Eastern

    Public strUSEasternTZ As String = "US/Eastern"
    Public strEnglish As String = "English"

    ''define constants
    Public Const NOBIOMETRICS = 0
    Public Const IDENTIFY = 1
    Public Const VERIFY = 2

    Public Const DISABLE = 0
    Public Const ENABLE = 1

    Public Const TIMEFORMAT12 = 0
    Public Const TIMEFORMAT24 = 1

    Public Const DATEFORMATUS = 0
    Public Const DATEFORMATEU = 1

    Public Const LASTPUNCHDISABLE = 0
    Public Const LASTPUNCHENABLE = 1

    Public Const NOFINGER = 0
    Public Const ONEFINGER = 1
    Public Const TWOFINGER = 3

    Public Const LUNCHKEYDISABLE = 0
    Public Const LUNCHKEYENABLE = 1


    ''button wording
    Public disbleIconStr As String = "DISABLED"

    'Transfers Key
    Public noTransfer As String = "0100A" 'disable
    ''' <summary>
    ''' noTransfer, noTips, noLunch and noLastPunch all hold the same disable code "0100A".
    ''' </summary>
    Public TransferJob As String = "1000A"
    Public TransferDept As String = "1100A" 'This is not used anymore - must be removed from tcm.
    Public TransferBoth As String = "1200A" 'This is not used anymore - must be removed from tcm.

    'Tips & GR
    Public noTips As String = "0100A" 'disable
    Public TipsOnly As String = "3000A"
    Public TipsandGR As String = "3100A"

    'Lunch
    Public noLunch As String = "0100A" 'disable
    Public Lunch As String = "2000A"

    'last punch
    Public noLastPunch As String = "0100A" 'disable
    Public LastPunch As String = "4000A"

    'Fingers
    Public OneFingerReq As String = "5000A"
    Public TwoFingerReq As String = "5100A"
    Public OneReqTwoOpt As String = "5200A"

    'Repunch interval
    Public Const lowRepunchInterval As Int16 = 0
    Public Const hiRepunchInterval As Int16 = 99

    Private fileUpKey As String = "FILEUP_KEY_PLACEHOLDER"
#Region "Component"

    Public newPort As Port
    Public comConfig As ComSetting
    Public comList As String()

    Public strComma As String = ","

    'Comm Setting
    Public str1200 As String = "1200"
    Public str2400 As String = "2400"
    Public str4800 As String = "4800"
    Public str9600 As String = "9600"
    Public str14400 As String = "14400"
    Public str19200 As String = "19200"
    Public str38400 As String = "38400"
    Public str57600 As String = "57600"
    Public str115200 As String = "115200"


    Public strE As String = "e"
    Public strN As String = "n"
    Public strO As String = "o"

    Public str7 As String = "7"
    Public str8 As String = "8"
    Public str1 As String = "1"
    Public str1andHalf As String = "1.5"
    Public str2 As String = "2"


#End Region


#Region " First time status"

    ''' <summary>
    ''' Also depends on fileLoc being initialised first.
    ''' </summary>
    Public firstTimeCheckFirmware As String = fileLoc & "\FirstTimeCheckFirmwareVersions.txt"
    Public firstTimeCheckSerial As String = fileLoc & "\FirstTimeCheckSerial.txt"

    ''' <summary>
    ''' Depends on appPath, which is declared above and so already set.
    ''' </summary>
    Private firmwareUpdateRunning As String = appPath & "\UpdatingFirmware.txt"

#End Region

    ' Separators
    Public Const recordSeparator As Char = ChrW(&H1E)
    Public Const RS As Char = ChrW(&H1E)
    ''' <summary>
    ''' ASCII group separator (0x1D); GS is the same character under a shorter name.
    ''' </summary>
    Public Const groupSeparator As Char = ChrW(&H1D)
    Public Const GS As Char = ChrW(&H1D)
    Public Const versionCmd As String = "SR1K"
    Public Const strSeparator As Char = ","c
    Public Const SystemUpdateItemName As String = "System"
    Public Const FileUpdateItemName As String = "FileUpdate"
    Public Const WindowsWesternEuropeEncoding As String = "Windows-1252"

    ' Clock wait results
    Public Const CLOCKWAIT_TIMEOUT As Integer = -1
    Public Const CLOCKWAIT_NODATA As Integer = -2
    Public Const CLOCKWAIT_SUCCESS As Integer = 0


#Region "Default variables"

    Public defClockName As String = ""
    Public defClockSerial As String = ""
    Public defCustomerNo As String = ""
    Public defCommType As String = "E"
    Public defIP As String = ""
    Public defMacAddr As String = ""
    Public defPortNo As String = ""
    Public defPhoneNo As String = ""
    Public defWelcomeMessage As String = ""
    Public defTimeFormat As Integer = 0
    Public defDateFormat As Integer = 0
    ''' <summary>
    ''' Relies on strEnglish being declared earlier in the module.
    ''' </summary>
    Public defLanguage As String = strEnglish

    Public defLunchKey As Integer = 0 'Disable = 0; Enable = 1
    Public defTransfersKey As Integer = 0 'Disable = 0; Enable = 1

    Public defTransfersDept As Integer = 0 'Disable = 0; Enable = 1
    Public defTransfersJob As Integer = 0 'Disable = 0; Enable = 1

    Public defTipsAndGR As Integer = 0 'Disable = 0; Enable = 1 ;'   this field is no longer used(?)
    Public defTipsOnly As Integer = 0 'Disable = 0; Enable = 1
    Public defTipsPlusGR As Integer = 0 'Disable = 0; Enable = 1
    Public defCurrencySymbol As String = curUSD 'Dollor for English, Euro for French.

    'Finger stuff
    Public defProximityCardFile As String = ""

    'Biometrics: No biometrics = 0; Identify = 1; Verify = 2;
    Public defBiometrics As Integer = NOBIOMETRICS

    'Bar code
    Public defBarcodeString As String = ""

    Public defFirmwareFile As String = ""

    'Bottom window
    Public defLastPunch As Integer = 0 'Disable = 0; Enable = 1

    Public defEnrollment As Integer = 0 'Disable = 0; Enable = 1

    Public defDeptLength As Integer = 0
    Public defJobLength As Integer = 0

    ''' <summary>
    ''' Relies on strUSEasternTZ being declared earlier in the module.
    ''' </summary>
    Public defTimeZone As String = strUSEasternTZ
    Public defPassword As String = "0000000"
    Public defPinEntry As Integer = 1
    Public defRepunchInterval As Integer = 1
    Public defHostSearchEnable As Integer = -1

    'Analog only! No longer used.
    Public defScheduleName As String = ""  ' storage name
    Public defScheduleType As String = ""
    Public defScheduleTime As String = ""
    Public defScheduleDate As String = ""
    Public defDowM As Integer = 0  '           = 0, 1
    Public defDowT As Integer = 0  '           = 0, 1
    Public defDowW As Integer = 0  '           = 0, 1
    Public defDowTh As Integer = 0  '          = 0, 1
    Public defDowF As Integer = 0  '           = 0, 1
    Public defDowSa As Integer = 0  '          = 0, 1
    Public defDowSu As Integer = 0  '          = 0, 1

    Public defEveryDay As Integer = 0
    Public defWeekDays As Integer = 0
    Public defDayInterval As Integer = 0
    Public defWeekInterval As Integer = 0

#End Region 'Default variables

#Region "Current variables"
    'Variables for the current variables
    'Note - curClock names are loaded in the LoadClockList or LoadClockDBList
    Public curClockName As String
    Public curClockSerial As String
    Public curCustomerNo As String
    Public curClockID As String
    Public curCommType As String
    Public curMacAddr As String
    Public curIP As String
    Public curPortNo As String
    Public curPhoneNo As String
    Public curWelcomeMessage As String

    Public curTimeFormat As Integer
    Public curDateFormat As Integer
    Public curLunchKey As Integer
    Public curTransfersKey As Integer ' Disable = 0; Enable = 1
    Public curTransfersDept As Integer ' Disable = 0; Enable = 1
    Public curTransfersJob As Integer ' Disable = 0; Enable = 1
    Public curTipsAndGR As Integer ' = 0; Enable = 1  'this field is no longer used
    Public curTipsOnly As Integer ' = 0; Enable = 1   ' no longer used
    Public curTipsPlusGR As Integer ' = 0; Enable = 1 ' no longer used
    Public curCurrencySymbol As String

    Public curProximityCardFile As String 'Use this for proximity card filename
    Public curBiometrics As Integer 'No biometrics = 0; Identify = 1; Verify = 2
    Public curBarcodeString As String

    Public curFirmwareFile As String

    Public curLastPunch As Integer 'Enable or disable. Bottom window.
    Public curEnrollment As Integer 'Enable or disable. Bottom window.


    Public curDeptLength As Integer 'Dept length
    Public curJobLength As Integer 'Job length

    Public curTimeZone As String 'Time zone

    Public curPassword As String
    Public curPinEntry As Integer
    Public curRepunchInterval As Integer

#End Region 'Current variables


#Region "List declaration"
    'Variables for the lists
    Public ClockList As String()
    Public ClockDBList As New List(Of String) 'for database
    Public ClockDBName As New List(Of String) 'for database
    Public ClockDbNameAllClocks As New List(Of String) 'allows all clocks in db
    Public ClockDBListAllClocks As New List(Of String)
    Public ClockDBNameEthernetOnly As New List(Of String)
    Public ClockDBSerial As New List(Of String) ' List of serial number; matches with ClockDBList
    Public ClockDBComm As New List(Of String)   ' List of comm type; matches with ClockDBList
    Public ClockDBBiometrics As New List(Of Integer) ' List of biometrics type; mathches with ClockDBList
    Public ClockDBBiometricsByName As New List(Of String) ' List of biometrics type for clock list

    ' For keeping track of the selected clocks in the list box for connecting
    Public selectedClocks As New List(Of String)

    Public ScheduleDBList As String()

    Public GetSerialNo As String = "Get_Serial.script"

    Public GetClockFirmwareVersion As String = "GetFirmwareVersion.script"
    Public GetClockFirmwareVersionSerial As String = "GetFirmwareVersionSerial.script"


    Public QueryConfig As String = "QueryCfg.script"
    Public QueryModem As String = "QueryModem.script"

    Public strClockStatus As String = "ClockStatus.dat"

    Public strLine As String

    Public strClkIdentity As String = "Clock Identity"

    Public ComMgrRunning As Boolean = False
    Public calledFromComMgr As Boolean = False

    ' Backup / Restore options
    Public backupRestoreOptions As String() = _
        {
            "TimeclockSettings,", _
            "CollectionSchedule,", _
            "PRIRORIOHostConfig," _
        }
    ''' <summary>
    ''' These indexes point into backupRestoreOptions, whose entries each keep their own trailing
    ''' comma.
    ''' </summary>
    Public Const TC_BKUP As Integer = 0
    Public Const COLL_SCHED_BKUP As Integer = 1
    Public Const PRIRORIO_HOST_CFG_BKUP As Integer = 2

#End Region 'List declaration

#Region "IxnoNor service integeration"

    Public Const DAT_LINE_START_PREFIX As String = "\A!"

    ' Store the configuration parameters for the EthernetEngine
    Public etherEngineInfo As GalveLor.EngineInfo
    Public serialEngineInfo As GalveLor.EngineInfo
    Public etherEngineConfig As GalveLor.IxnoNorEnetConfig
    Public etherEngineStorage As GalveLor.IxnoNorClockFileStorage

    ' Store the configuration parameters for the SerialEngine
    Public serialEngineConfig As GalveLor.IxnoNorSerialConfig
    Public serialEngineStorage As GalveLor.IxnoNorClockFileStorage
#End Region

    Public Const strEthernetEngineName As String = "Ethernet"
    Public Const strSerialEngineName As String = "Serial"
    Public Const strGalveLorName As String = "GalveLor"

    ' Lock object
    Private lockObject As New Object

    ' TCM Parameters
    Public defTCMXmlParamsFile As String = "TCMParams.xml" 'tcmparams file

    Private writer As StreamWriter = Nothing

    Public FileUpReturnCodes As New Dictionary(Of Long, String)

#Region " Functions"
    ''' <summary>
    ''' Reports and controls whether a firmware update is in progress, using the existence of the
    ''' UpdatingFirmware.txt marker file under appPath.
    ''' </summary>
    Public Property UpdatingFirmware() As Boolean
        Get
            ' The flag lives on disk, not in memory, so another process can see it, and it stays
            ' set if the program stops before clearing it.
            Return File.Exists(firmwareUpdateRunning)
        End Get
        Set(ByVal value As Boolean)
            ' Setting True keeps the marker file open through writer. Setting False closes writer
            ' when an earlier True in this same process opened it, and deletes a marker left
            ' over from an earlier run too.
            If value Then
                writer = File.CreateText(firmwareUpdateRunning)
            Else
                ' The handle is closed before the delete because Windows will not delete a file
                ' that is still open.
                writer?.Close()
                File.Delete(firmwareUpdateRunning)
            End If
        End Set
    End Property

    Public Property LastError As Integer
        Get
            Return g_lastErrorCode
        End Get
        Set(ByVal Value As Integer)
            g_lastErrorCode = Value
        End Set
    End Property

    ''' <summary>
    ''' err and errMsg are left untouched when no error is set, so callers can preset their own
    ''' defaults.
    ''' </summary>
    Public Sub GetLastErrorIfSet(ByRef err As Integer, ByRef errMsg As String)
        If LastError <> 0 Then
            err = LastError
            errMsg = LastErrorMessage
        End If
    End Sub

    Public Property LastErrorMessage As String
        Get
            Return g_lastErrorMsg
        End Get
        Set(ByVal Value As String)
            g_lastErrorMsg = Value
        End Set
    End Property

    Public Sub ClearLastError()
        g_lastErrorCode = 0
        g_lastErrorMsg = ""
    End Sub

    Public Sub SetError(ByVal err As Integer, ByVal errmsg As String)
        LastError = err
        LastErrorMessage = errmsg
    End Sub

    Public Sub UpdateCommandLineOptions()
        For Each option_i As String In Environment.GetCommandLineArgs
            ' The match is a case-insensitive substring test over every argument, including the
            ' executable path in element 0, so any argument containing "-noservice" turns the
            ' check off. Nothing here turns it back on.
            If option_i.IndexOf("-Noservice", StringComparison.InvariantCultureIgnoreCase) >= 0 Then CheckAEServiceRunning = False
        Next
    End Sub

    ''' <summary>
    ''' Finds the installed IxnoNor engines through the service and copies their paths into
    ''' My.Settings. Returns 1 on success and -1 if anything outside the per-engine blocks throws; a
    ''' failure while reading one engine only leaves that engine marked as not installed, and the
    ''' other is still read.
    ''' </summary>
    Public Function InitMySettings() As Integer
        Dim ethernetEngineDetected As Boolean
        Dim serialEngineDetected As Boolean
        ' Everything is reset first, so a repeated call never keeps an engine found by an earlier
        ' call.
        etherEngineInfo = Nothing
        serialEngineInfo = Nothing
        etherEngineConfig = Nothing
        etherEngineStorage = Nothing
        serialEngineConfig = Nothing
        serialEngineStorage = Nothing

        AEEInstalled = False
        AESInstalled = False
        ethernetEngineDetected = False
        serialEngineDetected = False

        Try
            UpdateCommandLineOptions()
            'Verify IxnoNor Service is valid first
            Dim engines As GalveLor.EngineInfo() = GetIxnoNorEngines()
            If (engines IsNot Nothing) Then
                'Determine which engines are installed
                For index As Integer = 0 To (engines.Count - 1)
                    ' Under Option Compare Text this = comparison ignores case, so "ETHERNET" also
                    ' matches. If the list holds the same name twice, the later entry wins.
                    If (engines(index).Name = strEthernetEngineName) Then
                        etherEngineInfo = engines(index)
                        ethernetEngineDetected = True
                        Continue For
                    End If
                    If (engines(index).Name = strSerialEngineName) Then
                        serialEngineInfo = engines(index)
                        serialEngineDetected = True
                        Continue For
                    End If
                Next
            End If

            If (ethernetEngineDetected) Then
                'Retrieve settings from IxnoNor Service
                Try
                    ' CType throws InvalidCastException if the service returns a different config
                    ' type; the Catch below then leaves AEEInstalled False.
                    etherEngineConfig = CType(GetIxnoNorConfiguration(etherEngineInfo.EngineID), GalveLor.IxnoNorEnetConfig)
                    'GetIxnoNorDataStorage() now makes sure directories exist.
                    etherEngineStorage = GetIxnoNorDataStorage(etherEngineInfo.EngineID)
                    ' An engine counts as installed only when both its configuration and its
                    ' storage came back.
                    If (Not etherEngineConfig Is Nothing) And _
                        (Not etherEngineStorage Is Nothing) Then
                        AEEInstalled = True
                    End If
                Catch ex As Exception
                    debugWTL(DebugLevels.Critical, "Error reading IxnoNor Ethernet configuration values.")
                    debugWTL(DebugLevels.Info, ex.ToString)
                End Try
            End If

            If (serialEngineDetected) Then
                'Retrieve settings from IxnoNor Service
                Try
                    serialEngineConfig = CType(GetIxnoNorConfiguration(serialEngineInfo.EngineID), GalveLor.IxnoNorSerialConfig)
                    serialEngineStorage = GetIxnoNorDataStorage(serialEngineInfo.EngineID)
                    If (Not serialEngineConfig Is Nothing) And _
                        (Not serialEngineStorage Is Nothing) Then
                        AESInstalled = True
                    End If
                Catch ex As Exception
                    debugWTL(DebugLevels.Critical, "Error reading IxnoNor Serial configuration values.")
                    debugWTL(DebugLevels.Info, ex.ToString)
                End Try
            End If

            ' When an engine is not installed, its My.Settings paths keep their previous values
            ' rather than being cleared.
            If (AEEInstalled) Then
                My.Settings.AEEDownloadPath = etherEngineConfig.DownloadPath
                My.Settings.AEEDataPath = etherEngineStorage.DataDirectory
                My.Settings.AEEEventPath = etherEngineConfig.EventPath
                My.Settings.AEEScriptPath = etherEngineConfig.ScriptPath
            End If

            If (AESInstalled) Then
                My.Settings.AESModemScripts = serialEngineConfig.ModemScriptPath
                My.Settings.AESDownloads = serialEngineConfig.DownloadPath
                My.Settings.AESPunchData = serialEngineStorage.DataDirectory
                My.Settings.AESEvents = serialEngineConfig.EventPath
                My.Settings.AESDirConScripts = serialEngineConfig.ScriptPath
            End If

            ' This runs even when no engine was found. If it throws, the function returns -1
            ' although the engine settings above have already been applied.
            If Not Directory.Exists(languagePath) Then
                Directory.CreateDirectory(languagePath)
            End If
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "Error reading IxnoNor configuration values.")
            debugWTL(DebugLevels.Info, ex.ToString)
            Return -1
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Builds the same path as clockDBPath and connString; keep all three in step if the database
    ''' name changes.
    ''' </summary>
    Public Function GetDBSource() As String
        Return Application.StartupPath & "\IXVINOR.db3"
    End Function


#End Region

End Module
