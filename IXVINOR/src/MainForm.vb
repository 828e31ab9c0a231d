' Declares the main window's controls and the state its other partial-class code shares: menu and
' submenu layout positions, selection arrays, help paths, clock and schedule selections, prompt
' constants and an event for communication problems. No methods appear here, so each field starts
' at its type's default (0, Nothing or False) until other code assigns it. Option Compare Text
' makes every =, <>, Like and Select Case string comparison in this file ignore case, and that
' holds only for this source file.
Option Compare Text

Imports IXVINOR.TCPortConfigurationHelper
Imports General
Imports General.IXVINOREnrollment

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Container for non-control components that the form owns. Being Private, only code inside
    ''' MainForm, in any of its partial parts, can reach it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Every control is declared WithEvents, so any part of this partial class can attach handlers
    ''' with Handles clauses. Assigning a new instance to one of these fields moves those handlers
    ''' from the old object to the new one.
    ''' </summary>
    Friend WithEvents ckbTuesday As System.Windows.Forms.CheckBox
    Friend WithEvents ckbMonday As System.Windows.Forms.CheckBox
    Friend WithEvents lblDaysOfWeek As System.Windows.Forms.Label
    Friend WithEvents lblWeeks As System.Windows.Forms.Label
    Friend WithEvents lblCollSchedule As System.Windows.Forms.Label
    Friend WithEvents lblSchEachDays As System.Windows.Forms.Label
    Friend WithEvents numSelDays As System.Windows.Forms.NumericUpDown
    Friend WithEvents numSelWeeks As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnSchCancel As System.Windows.Forms.Button
    Friend WithEvents btnSchSave As System.Windows.Forms.Button
    Friend WithEvents lblUID As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblSchPassword As System.Windows.Forms.Label
    Friend WithEvents cboTimeZone As System.Windows.Forms.ComboBox
    Friend WithEvents btnUnregisterPRIRORIOHost As System.Windows.Forms.Button
    Friend WithEvents btnRegisterPRIRORIOHost As System.Windows.Forms.Button
    Friend WithEvents btnCollScheduleDelete As System.Windows.Forms.Button
    Friend WithEvents btnCollScheduleChange As System.Windows.Forms.Button
    Friend WithEvents btnCollScheduleAdd As System.Windows.Forms.Button
    Friend WithEvents cboCollScheduleName As System.Windows.Forms.ComboBox
    Friend WithEvents btnCollScheduleNext As System.Windows.Forms.Button
    Friend WithEvents lblWindowsLogin As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnEnrollmentOK As System.Windows.Forms.Button
    Friend WithEvents lblSeconds As System.Windows.Forms.Label
    Friend WithEvents lblRepunchInterval As System.Windows.Forms.Label
    Friend WithEvents btnStopAEE As System.Windows.Forms.Button
    Friend WithEvents btnStopAES As System.Windows.Forms.Button
    Friend WithEvents btnConfigurePorts As System.Windows.Forms.Button
    Friend WithEvents pnlConfigurePorts As System.Windows.Forms.Panel
    Friend WithEvents pnlPorts As System.Windows.Forms.Panel
    Friend WithEvents btnConfigurePortsOK As System.Windows.Forms.Button
    Friend WithEvents lblConfigurePorts As System.Windows.Forms.Label
    Friend WithEvents lblAESPorts As System.Windows.Forms.Label
    Friend WithEvents btnConfigurePortsCancel As System.Windows.Forms.Button
    Friend WithEvents txtNewPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblNewPassword As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents nudRepunchInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents cboASWorkClockName As System.Windows.Forms.ComboBox
    Friend WithEvents lblASWorkClockName As System.Windows.Forms.Label
    Friend WithEvents pnlPinEntry As System.Windows.Forms.Panel
    Friend WithEvents lblAllowPinEntry As System.Windows.Forms.Label
    Friend WithEvents rdoDisablePinEntry As System.Windows.Forms.RadioButton
    Friend WithEvents rdoEnablePinEntry As System.Windows.Forms.RadioButton
    Friend WithEvents rdoNotUpdateTime As System.Windows.Forms.RadioButton
    Friend WithEvents rdoUpdateClockTime As System.Windows.Forms.RadioButton
    Friend WithEvents btnASWorkNext As System.Windows.Forms.Button
    Friend WithEvents btnTCPortConfig As System.Windows.Forms.Button
    Friend WithEvents lblLanguage As System.Windows.Forms.Label
    Friend WithEvents cboLanguage As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Windows Forms timers raise Tick on the UI thread, so their handlers can touch these controls
    ''' directly. Timer1 and NotifyIconTimer each tick on their own interval.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' The two menu items declared next are the strip's entries.
    ''' </summary>
    Friend WithEvents ContextMenuCommProblem As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CommProbMenuItemViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CommProbMenuItemOpenTCM As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NotifyIconTimer As System.Windows.Forms.Timer
    Friend WithEvents pnlManageEnrollments As System.Windows.Forms.Panel
    Friend WithEvents cboDeleteAll As System.Windows.Forms.CheckBox
    Friend WithEvents dgvManageEnroll As System.Windows.Forms.DataGridView
    Friend WithEvents btnUpdateTCEnrollments As System.Windows.Forms.Button
    Friend WithEvents pbarUpdateTimeclocks As System.Windows.Forms.ProgressBar
    Friend WithEvents lblUpdateTCProgBar As System.Windows.Forms.Label
    Friend WithEvents PnlBackupRestoreSettings As System.Windows.Forms.Panel
    Friend WithEvents cboTimeclockSetup As System.Windows.Forms.CheckBox
    Friend WithEvents lblBackupSettings As System.Windows.Forms.Label
    Friend WithEvents cboPRIRORIOHostConfig As System.Windows.Forms.CheckBox
    Friend WithEvents cboCollectionSchedule As System.Windows.Forms.CheckBox
    Friend WithEvents btnBackupRestoreSettingsCancel As System.Windows.Forms.Button
    Friend WithEvents btnBackupRestoreSettingsOK As System.Windows.Forms.Button
    Friend WithEvents lblBackRestoreTCSettings As System.Windows.Forms.Label
    Friend WithEvents lblBackRestorePRIRORIOHostConfig As System.Windows.Forms.Label
    Friend WithEvents lblBackRestoreCollectionSched As System.Windows.Forms.Label
    Friend WithEvents lblHostNameTitle As System.Windows.Forms.Label
    Friend WithEvents lblHostNameData As System.Windows.Forms.Label
    Friend WithEvents chkboxUpdateHostName As System.Windows.Forms.CheckBox
    Friend WithEvents chkboxHostSearch As System.Windows.Forms.CheckBox
    Friend WithEvents colBadgeID As DataGridViewTextBoxColumn
    Friend WithEvents colAllowPIN As DataGridViewCheckBoxColumn
    Friend WithEvents colDeleteBadge As DataGridViewCheckBoxColumn
    Friend WithEvents cbTCEthSerNum As ComboBox
    Friend WithEvents cbTCSerialSerNum As ComboBox
    Friend WithEvents btnTCSerNumRefresh As Button
    Friend WithEvents pnlRegisterClock As Panel
    Friend WithEvents LblCloudRegStatus As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents LblClockSerialNumber As Label
    Friend WithEvents LblRegistrationCode As Label
    Friend WithEvents LblCloudID As Label
    Friend WithEvents BtnRegisterClock As Button
    Friend WithEvents TxtCloudID As TextBox
    Friend WithEvents TxtRegistrationCodeB As TextBox
    Friend WithEvents TxtRegistrationCodeA As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents pnlListClocks As Panel
    Friend WithEvents Label8 As Label
    Friend WithEvents dgvClockList As DataGridView
    Friend WithEvents Label9 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents btnClockCopyPasteButton As Button
    Friend WithEvents cboCloudSelectedClock As ComboBox
    Friend WithEvents pbxStep4 As PictureBox
    Friend WithEvents btnRegTcNext As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents LinkLabelPrirorio As LinkLabel
    Friend WithEvents LabelPrirorio3 As Label
    Friend WithEvents LabelPrirorio2 As Label
    Friend WithEvents LabelPrirorio1 As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents LabelPrirorio4 As Label

    ''' <summary>
    ''' These public Integer flags start at 0 when the form is created, and other classes can read
    ''' or set them.
    ''' </summary>
    Public terminate As Integer
    Public aeeStopped As Integer
    Public aesStopped As Integer

    Dim processAEE As Process
    Dim startLeftMainMenu As Integer
    Dim heightMenu As Integer
    Dim submenuOffset As Integer
    Dim nowTopPosition As Integer
    Dim submenuTop As Integer
    Dim startTop As Integer
    Dim subPos As Integer
    Dim lenWelcomeMessage As Integer
    ''' <summary>
    ''' Arrays declared without bounds stay Nothing until they are assigned or ReDim'd. Indexing one
    ''' before that throws NullReferenceException, so any code that uses them must run after their
    ''' setup.
    ''' </summary>
    Dim menuClicked() As Integer
    Dim menuSelected() As Integer
    Dim submenuDisplayed() As Integer
    Dim newLink As LinkLabel
    Dim newButton As Button
    Public subMenuX As Integer
    Public subMenuY As Integer
    Public workAreaX As Integer 'Coordintaes for Work Area - below submenus
    Public workAreaY As Integer

    Dim strSchDaily As String
    Dim strSchWeekly As String

    ''' <summary>
    ''' Shared panel layout values start at 0 and are meaningful only after other code sets them.
    ''' </summary>
    Dim PanelTitleLine As Integer
    Dim PanelWidth As Integer

    ''' <summary>
    ''' Coordinates and offsets for placing the time-clock serial-number and port controls, kept as
    ''' fields so that positions set once can be reused.
    ''' </summary>
    Dim locTCSerialnoX As Integer
    Dim locTCSerialnoY As Integer
    Dim locSerialnoOffset As Integer
    Dim locTCNumPortX As Integer
    Dim locTCNumPortY As Integer
    Dim locTCPortConfigX As Integer

    ''' <summary>
    ''' Horizontal and vertical position pairs for the transfer department and job fields.
    ''' </summary>
    Dim locTransDeptH As Integer
    Dim locTransDeptV As Integer
    Dim locTransJobH As Integer
    Dim locTransJobV As Integer
    Dim locTransJBH As Integer 'transfer field length label
    Dim locTransBV As Integer 'transfer field length box

    ''' <summary>
    ''' CommProblem is raised through the CommProblemEventHandler delegate. RaiseEvent with no
    ''' subscribers does nothing, so raising it is harmless before any listener attaches.
    ''' </summary>
    Public Event CommProblem As CommProblemEventHandler
    ''' <summary>
    ''' Both stay Nothing until assigned.
    ''' </summary>
    Dim myEvent As System.EventArgs
    Dim mySender As [Object]

    'Help variables used for external help resources
    Public helpDoc As String
    Public helpFile As String

    ''' <summary>
    ''' Public and unbounded like the menu arrays above, so other classes can read them, but only
    ''' after they have been allocated.
    ''' </summary>
    Public submenuClicked() As Integer
    Public submenuSelected() As Integer
    ''' <summary>
    ''' Index-style Integer fields start at 0, which is also the first element's index. An unset
    ''' value can't be told apart from a real selection of the first entry.
    ''' </summary>
    Public submenuActive As Integer
    Dim menuHighlight As Integer
    Dim submenuHighlight As Integer
    Dim prevPnl As String
    Dim menuNumber As Integer
    Dim menuText As String
    Dim all As Integer
    Dim allsubMenus As Integer
    Dim allsubConfigure As Integer
    Dim menuIndex As Integer
    Dim submenuIndex As Integer
    Dim menuLevel As Integer
    ''' <summary>
    ''' Menu text tables, Nothing until filled.
    ''' </summary>
    Dim mainMenu() As String
    Dim nameMainMenu() As String
    Dim submenuTS() As String
    Dim submenuAS() As String
    Dim subMenuRS() As String
    ''' <summary>
    ''' Placeholder texts for combo boxes. Because of Option Compare Text, a comparison such as
    ''' "&lt;please select&gt;" = strSelectNamePrompt in this file is True, so case changes in the
    ''' displayed text still match.
    ''' </summary>
    Const strAddNamePrompt As String = "<Enter Clock Name>"
    Const strSelectNamePrompt As String = "<Please Select>"
    Const strEnterSchName As String = "<Enter Schedule Name>"
    ''' <summary>
    ''' Public so other classes can build or recognise migrated names. The suffix begins with a
    ''' space, so "Clock A" &amp; MIGRATED_SUFFIX gives "Clock A (migrated)".
    ''' </summary>
    Public Const MIGRATED_SUFFIX As String = " (migrated)"
    ''' <summary>
    ''' Nothing until assigned, like the other unbounded arrays.
    ''' </summary>
    Dim termList() As String
    Public msg As String
    ''' <summary>
    ''' Index and text of the selected clock, kept as a pair.
    ''' </summary>
    Dim clockSelectedIndex As Integer
    Dim clockSelectedText As String
    Dim newClock As Integer
    ''' <summary>
    ''' Holds a General.Clock reference. It is Nothing until a clock is chosen, so code that reads
    ''' its members must check it first.
    ''' </summary>
    Dim selClock As General.Clock

    ''' <summary>
    ''' System.Drawing.ColorConverter field, Nothing until an instance is created.
    ''' </summary>
    Dim clrConverter As ColorConverter

    ''' <summary>
    ''' Caption pair for an engine start/stop control. Under Option Compare Text, checking a caption
    ''' against these ignores case.
    ''' </summary>
    Const startEngineText As String = "Start Engine"
    Const stopEngineText As String = "Stop Engine"

    ''' <summary>
    ''' Private list that stays Nothing until a New List(Of String) is assigned. Calling Add before
    ''' that throws NullReferenceException.
    ''' </summary>
    Private listClockHostUpdate As List(Of String)

End Class
