Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.WelcomeBackground = New System.Windows.Forms.Label()
        Me.lblProgramName = New System.Windows.Forms.Label()
        Me.TaskListBackground = New System.Windows.Forms.Label()
        Me.ToolImages = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolTips = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusImages = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlConfigureHost = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnUnregisterPRIRORIOHost = New System.Windows.Forms.Button()
        Me.btnRegisterPRIRORIOHost = New System.Windows.Forms.Button()
        Me.txtPRIRORIOConfigCustNo = New System.Windows.Forms.TextBox()
        Me.lblPRIRORIOConfigCustomer = New System.Windows.Forms.Label()
        Me.btnPRIRORIOConfigureOK = New System.Windows.Forms.Button()
        Me.btnPRIRORIOConfigureCancel = New System.Windows.Forms.Button()
        Me.btnConfigureADPOK = New System.Windows.Forms.Button()
        Me.txtPRIRORIOAuthWebService = New System.Windows.Forms.TextBox()
        Me.txtPRIRORIOCookieDomain = New System.Windows.Forms.TextBox()
        Me.txtPRIRORIONamespace = New System.Windows.Forms.TextBox()
        Me.lblAuthWebService = New System.Windows.Forms.Label()
        Me.lblCookieDomain = New System.Windows.Forms.Label()
        Me.lblPRIRORIOConfigNamespace = New System.Windows.Forms.Label()
        Me.lblConfigure = New System.Windows.Forms.Label()
        Me.pnlCollSchedule = New System.Windows.Forms.Panel()
        Me.lblWindowsLogin = New System.Windows.Forms.Label()
        Me.dtpCollTime = New System.Windows.Forms.DateTimePicker()
        Me.btnCollScheduleNext = New System.Windows.Forms.Button()
        Me.lblCollStartTime = New System.Windows.Forms.Label()
        Me.pnlCollWeekly = New System.Windows.Forms.Panel()
        Me.ckbSunday = New System.Windows.Forms.CheckBox()
        Me.ckbSaturday = New System.Windows.Forms.CheckBox()
        Me.ckbFriday = New System.Windows.Forms.CheckBox()
        Me.ckbThursday = New System.Windows.Forms.CheckBox()
        Me.ckbWednesday = New System.Windows.Forms.CheckBox()
        Me.ckbTuesday = New System.Windows.Forms.CheckBox()
        Me.ckbMonday = New System.Windows.Forms.CheckBox()
        Me.lblDaysOfWeek = New System.Windows.Forms.Label()
        Me.dtpCollDate = New System.Windows.Forms.DateTimePicker()
        Me.cboCollScheduleName = New System.Windows.Forms.ComboBox()
        Me.lblCollStartDate = New System.Windows.Forms.Label()
        Me.btnCollScheduleDelete = New System.Windows.Forms.Button()
        Me.btnCollScheduleChange = New System.Windows.Forms.Button()
        Me.btnCollScheduleAdd = New System.Windows.Forms.Button()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblWeeks = New System.Windows.Forms.Label()
        Me.numSelWeeks = New System.Windows.Forms.NumericUpDown()
        Me.pnlCollDaily = New System.Windows.Forms.Panel()
        Me.numSelDays = New System.Windows.Forms.NumericUpDown()
        Me.lblSchEachDays = New System.Windows.Forms.Label()
        Me.rdoPeriodicDays = New System.Windows.Forms.RadioButton()
        Me.rdoWeekdays = New System.Windows.Forms.RadioButton()
        Me.rdoEveryDay = New System.Windows.Forms.RadioButton()
        Me.lblPerformTask = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.lblEvery = New System.Windows.Forms.Label()
        Me.lblSchPassword = New System.Windows.Forms.Label()
        Me.lblUID = New System.Windows.Forms.Label()
        Me.btnSchSave = New System.Windows.Forms.Button()
        Me.btnSchCancel = New System.Windows.Forms.Button()
        Me.lblCollSchedule = New System.Windows.Forms.Label()
        Me.rdoFrequencyWeekly = New System.Windows.Forms.RadioButton()
        Me.rdoFrequencyDaily = New System.Windows.Forms.RadioButton()
        Me.lblRunType = New System.Windows.Forms.Label()
        Me.lblCollScheduleName = New System.Windows.Forms.Label()
        Me.pnlManageEnrollments = New System.Windows.Forms.Panel()
        Me.cboDeleteAll = New System.Windows.Forms.CheckBox()
        Me.dgvManageEnroll = New System.Windows.Forms.DataGridView()
        Me.colBadgeID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAllowPIN = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colDeleteBadge = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.pnlRegisterClock = New System.Windows.Forms.Panel()
        Me.LabelPrirorio4 = New System.Windows.Forms.Label()
        Me.LinkLabelPrirorio = New System.Windows.Forms.LinkLabel()
        Me.LabelPrirorio3 = New System.Windows.Forms.Label()
        Me.LabelPrirorio2 = New System.Windows.Forms.Label()
        Me.LabelPrirorio1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cboCloudSelectedClock = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.LblCloudID = New System.Windows.Forms.Label()
        Me.BtnRegisterClock = New System.Windows.Forms.Button()
        Me.TxtCloudID = New System.Windows.Forms.TextBox()
        Me.TxtRegistrationCodeB = New System.Windows.Forms.TextBox()
        Me.TxtRegistrationCodeA = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.LblRegistrationCode = New System.Windows.Forms.Label()
        Me.LblClockSerialNumber = New System.Windows.Forms.Label()
        Me.LblCloudRegStatus = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.pnlListClocks = New System.Windows.Forms.Panel()
        Me.btnRegTcNext = New System.Windows.Forms.Button()
        Me.btnClockCopyPasteButton = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.dgvClockList = New System.Windows.Forms.DataGridView()
        Me.lblUpdateTCProgBar = New System.Windows.Forms.Label()
        Me.rdoEuropeanFormat = New System.Windows.Forms.RadioButton()
        Me.rdoUSFormat = New System.Windows.Forms.RadioButton()
        Me.lblDateFormat = New System.Windows.Forms.Label()
        Me.rdoTimeFormat24 = New System.Windows.Forms.RadioButton()
        Me.lblTimeFormat = New System.Windows.Forms.Label()
        Me.rdoTimeFormat12 = New System.Windows.Forms.RadioButton()
        Me.pnlStartup = New System.Windows.Forms.Panel()
        Me.btnCollectSend = New System.Windows.Forms.Button()
        Me.pbxStep2 = New System.Windows.Forms.PictureBox()
        Me.btnAdvanced = New System.Windows.Forms.Button()
        Me.pbxStep3 = New System.Windows.Forms.PictureBox()
        Me.pbxStep1 = New System.Windows.Forms.PictureBox()
        Me.lblHome = New System.Windows.Forms.Label()
        Me.pbxStep4 = New System.Windows.Forms.PictureBox()
        Me.btnUpdateTCEnrollments = New System.Windows.Forms.Button()
        Me.pnlWelcomeMessage = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtWelcomeMessage2 = New System.Windows.Forms.TextBox()
        Me.txtWelcomeMessage1 = New System.Windows.Forms.TextBox()
        Me.lblWelcomeMessageText = New System.Windows.Forms.Label()
        Me.btnWelcomeOK = New System.Windows.Forms.Button()
        Me.txtWelcomeMessage = New System.Windows.Forms.TextBox()
        Me.lblWelcomeMessage = New System.Windows.Forms.Label()
        Me.rdoLunchKeyDisable = New System.Windows.Forms.RadioButton()
        Me.rdoLunchKeyEnable = New System.Windows.Forms.RadioButton()
        Me.lblLunchKey = New System.Windows.Forms.Label()
        Me.pnlTransferType = New System.Windows.Forms.Panel()
        Me.cboTransferJob = New System.Windows.Forms.ComboBox()
        Me.cboTransferDept = New System.Windows.Forms.ComboBox()
        Me.rdoTransferBoth = New System.Windows.Forms.RadioButton()
        Me.rdoTransferJob = New System.Windows.Forms.RadioButton()
        Me.rdoTransferDepartment = New System.Windows.Forms.RadioButton()
        Me.pnlGPTransfers = New System.Windows.Forms.Panel()
        Me.rdoTransfersDisabled = New System.Windows.Forms.RadioButton()
        Me.rdoTransfersEnabled = New System.Windows.Forms.RadioButton()
        Me.lblTransfers = New System.Windows.Forms.Label()
        Me.pnlTandGR = New System.Windows.Forms.Panel()
        Me.lblCurrencyFormat = New System.Windows.Forms.Label()
        Me.lblTandGREntryType = New System.Windows.Forms.Label()
        Me.pnlCurrencyType = New System.Windows.Forms.Panel()
        Me.rdoTandGRUSD = New System.Windows.Forms.RadioButton()
        Me.rdoTandGRAUD = New System.Windows.Forms.RadioButton()
        Me.rdoTandGREuro = New System.Windows.Forms.RadioButton()
        Me.rdoTandGRPound = New System.Windows.Forms.RadioButton()
        Me.pnlTipsandGRSel = New System.Windows.Forms.Panel()
        Me.rdoTipsandGR = New System.Windows.Forms.RadioButton()
        Me.rdoTips = New System.Windows.Forms.RadioButton()
        Me.rdoTandGRDisable = New System.Windows.Forms.RadioButton()
        Me.rdoTandGREnable = New System.Windows.Forms.RadioButton()
        Me.lblTandGR = New System.Windows.Forms.Label()
        Me.pnlTimeclockStatus = New System.Windows.Forms.Panel()
        Me.lblHostNameData = New System.Windows.Forms.Label()
        Me.lblHostNameTitle = New System.Windows.Forms.Label()
        Me.lblTimeclockStatus = New System.Windows.Forms.Label()
        Me.lblAEEDownloadPath = New System.Windows.Forms.Label()
        Me.lblAEEEventPath = New System.Windows.Forms.Label()
        Me.lblAEEDataPath = New System.Windows.Forms.Label()
        Me.lblAESDownloads = New System.Windows.Forms.Label()
        Me.lblAESDirConScripts = New System.Windows.Forms.Label()
        Me.lblAESEvents = New System.Windows.Forms.Label()
        Me.lblAESPunchData = New System.Windows.Forms.Label()
        Me.txtAEEDownloadPath = New System.Windows.Forms.TextBox()
        Me.txtAEEEventPath = New System.Windows.Forms.TextBox()
        Me.txtAEEDataPath = New System.Windows.Forms.TextBox()
        Me.txtAESDownloads = New System.Windows.Forms.TextBox()
        Me.txtAESDirConScripts = New System.Windows.Forms.TextBox()
        Me.txtAESEvents = New System.Windows.Forms.TextBox()
        Me.txtAESPunchData = New System.Windows.Forms.TextBox()
        Me.pnlConfigureAEE = New System.Windows.Forms.Panel()
        Me.btnStopAEE = New System.Windows.Forms.Button()
        Me.txtAEEScriptsPath = New System.Windows.Forms.TextBox()
        Me.lblAEEScriptsPath = New System.Windows.Forms.Label()
        Me.btnConfigureAEEOK = New System.Windows.Forms.Button()
        Me.btnConfigureAEECancel = New System.Windows.Forms.Button()
        Me.lblConfigureAEE = New System.Windows.Forms.Label()
        Me.pnlConfigureAES = New System.Windows.Forms.Panel()
        Me.btnConfigurePorts = New System.Windows.Forms.Button()
        Me.btnStopAES = New System.Windows.Forms.Button()
        Me.txtAESModemScripts = New System.Windows.Forms.TextBox()
        Me.lblAESModemScripts = New System.Windows.Forms.Label()
        Me.btnConfigureAESOK = New System.Windows.Forms.Button()
        Me.btnConfigureAESCancel = New System.Windows.Forms.Button()
        Me.lblConfigureAES = New System.Windows.Forms.Label()
        Me.pnlTimeclockConnections = New System.Windows.Forms.Panel()
        Me.cbTCSerialSerNum = New System.Windows.Forms.ComboBox()
        Me.cbTCEthSerNum = New System.Windows.Forms.ComboBox()
        Me.btnTCSerNumRefresh = New System.Windows.Forms.Button()
        Me.btnTCPortConfig = New System.Windows.Forms.Button()
        Me.btnTCNext = New System.Windows.Forms.Button()
        Me.lblTCCommType = New System.Windows.Forms.Label()
        Me.btnTCSave = New System.Windows.Forms.Button()
        Me.txtTCClockSerial = New System.Windows.Forms.TextBox()
        Me.lblTCClockSerial = New System.Windows.Forms.Label()
        Me.btnTCRefresh = New System.Windows.Forms.Button()
        Me.txtTCPortNo = New System.Windows.Forms.TextBox()
        Me.cboTCClockName = New System.Windows.Forms.ComboBox()
        Me.txtTCPhoneNo = New System.Windows.Forms.TextBox()
        Me.lblTCPortNo = New System.Windows.Forms.Label()
        Me.lblTCPhoneNumber = New System.Windows.Forms.Label()
        Me.rdoTCEthernet = New System.Windows.Forms.RadioButton()
        Me.rdoTCDirect = New System.Windows.Forms.RadioButton()
        Me.rdoTCModem = New System.Windows.Forms.RadioButton()
        Me.lblTCClockName = New System.Windows.Forms.Label()
        Me.btnTCDelete = New System.Windows.Forms.Button()
        Me.btnTCChange = New System.Windows.Forms.Button()
        Me.btnTCAdd = New System.Windows.Forms.Button()
        Me.lblTimeclockConnections = New System.Windows.Forms.Label()
        Me.pnlTimeclockSetup = New System.Windows.Forms.Panel()
        Me.pnlTSWorkArea = New System.Windows.Forms.Panel()
        Me.cboTSClockName = New System.Windows.Forms.ComboBox()
        Me.lblTSClockID = New System.Windows.Forms.Label()
        Me.lblTimeclockSetup = New System.Windows.Forms.Label()
        Me.pnlSubMenu = New System.Windows.Forms.Panel()
        Me.btnUpdateClock = New System.Windows.Forms.Button()
        Me.btnBackupSettings = New System.Windows.Forms.Button()
        Me.pnlAdvancedSettings = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.pbarUpdateTimeclocks = New System.Windows.Forms.ProgressBar()
        Me.pnlASWorkArea = New System.Windows.Forms.Panel()
        Me.btnASWorkNext = New System.Windows.Forms.Button()
        Me.cboASWorkClockName = New System.Windows.Forms.ComboBox()
        Me.lblASWorkClockName = New System.Windows.Forms.Label()
        Me.cboASClockName = New System.Windows.Forms.ComboBox()
        Me.lblASClockName = New System.Windows.Forms.Label()
        Me.lblAdvancedSettings = New System.Windows.Forms.Label()
        Me.cboLanguage = New System.Windows.Forms.ComboBox()
        Me.pnlPassword = New System.Windows.Forms.Panel()
        Me.btnPasswordOK = New System.Windows.Forms.Button()
        Me.btnPasswordCancel = New System.Windows.Forms.Button()
        Me.pnlBasicSetup = New System.Windows.Forms.Panel()
        Me.chkboxHostSearch = New System.Windows.Forms.CheckBox()
        Me.chkboxUpdateHostName = New System.Windows.Forms.CheckBox()
        Me.lblLanguage = New System.Windows.Forms.Label()
        Me.rdoNotUpdateTime = New System.Windows.Forms.RadioButton()
        Me.rdoUpdateClockTime = New System.Windows.Forms.RadioButton()
        Me.txtNewPassword = New System.Windows.Forms.TextBox()
        Me.lblNewPassword = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.cboTimeZone = New System.Windows.Forms.ComboBox()
        Me.lblDSTSelect = New System.Windows.Forms.Label()
        Me.pnlGPTime = New System.Windows.Forms.Panel()
        Me.pnlGPDate = New System.Windows.Forms.Panel()
        Me.pnlTransfers = New System.Windows.Forms.Panel()
        Me.lblTransferFieldLen = New System.Windows.Forms.Label()
        Me.lblTransferType = New System.Windows.Forms.Label()
        Me.pnlLunchKey = New System.Windows.Forms.Panel()
        Me.pnlLastPunch = New System.Windows.Forms.Panel()
        Me.pnlPinEntry = New System.Windows.Forms.Panel()
        Me.rdoDisablePinEntry = New System.Windows.Forms.RadioButton()
        Me.rdoEnablePinEntry = New System.Windows.Forms.RadioButton()
        Me.lblAllowPinEntry = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.nudRepunchInterval = New System.Windows.Forms.NumericUpDown()
        Me.lblSeconds = New System.Windows.Forms.Label()
        Me.lblRepunchInterval = New System.Windows.Forms.Label()
        Me.rdoLastPunchDisable = New System.Windows.Forms.RadioButton()
        Me.rdoLastPunchEnable = New System.Windows.Forms.RadioButton()
        Me.lblLastPunch = New System.Windows.Forms.Label()
        Me.pnlConfigureEnrollment = New System.Windows.Forms.Panel()
        Me.rdoEnrollTwoFinger = New System.Windows.Forms.RadioButton()
        Me.btnEnrollmentOK = New System.Windows.Forms.Button()
        Me.rdoEnrollNoFinger = New System.Windows.Forms.RadioButton()
        Me.rdoEnrollOneFinger = New System.Windows.Forms.RadioButton()
        Me.lblEnrollment = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.pnlConfigurePorts = New System.Windows.Forms.Panel()
        Me.btnConfigurePortsCancel = New System.Windows.Forms.Button()
        Me.lblAESPorts = New System.Windows.Forms.Label()
        Me.btnConfigurePortsOK = New System.Windows.Forms.Button()
        Me.pnlPorts = New System.Windows.Forms.Panel()
        Me.lblConfigurePorts = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.NotifyIconCommProblem = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuCommProblem = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CommProbMenuItemViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.CommProbMenuItemOpenTCM = New System.Windows.Forms.ToolStripMenuItem()
        Me.NotifyIconTimer = New System.Windows.Forms.Timer(Me.components)
        Me.PnlBackupRestoreSettings = New System.Windows.Forms.Panel()
        Me.lblBackRestorePRIRORIOHostConfig = New System.Windows.Forms.Label()
        Me.lblBackRestoreCollectionSched = New System.Windows.Forms.Label()
        Me.lblBackRestoreTCSettings = New System.Windows.Forms.Label()
        Me.btnBackupRestoreSettingsOK = New System.Windows.Forms.Button()
        Me.btnBackupRestoreSettingsCancel = New System.Windows.Forms.Button()
        Me.cboPRIRORIOHostConfig = New System.Windows.Forms.CheckBox()
        Me.cboCollectionSchedule = New System.Windows.Forms.CheckBox()
        Me.cboTimeclockSetup = New System.Windows.Forms.CheckBox()
        Me.lblBackupSettings = New System.Windows.Forms.Label()
        Me.pnlConfigureHost.SuspendLayout()
        Me.pnlCollSchedule.SuspendLayout()
        Me.pnlCollWeekly.SuspendLayout()
        CType(Me.numSelWeeks, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCollDaily.SuspendLayout()
        CType(Me.numSelDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlManageEnrollments.SuspendLayout()
        CType(Me.dgvManageEnroll, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlRegisterClock.SuspendLayout()
        Me.pnlListClocks.SuspendLayout()
        CType(Me.dgvClockList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlStartup.SuspendLayout()
        CType(Me.pbxStep2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbxStep3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbxStep1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbxStep4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlWelcomeMessage.SuspendLayout()
        Me.pnlTransferType.SuspendLayout()
        Me.pnlGPTransfers.SuspendLayout()
        Me.pnlTandGR.SuspendLayout()
        Me.pnlCurrencyType.SuspendLayout()
        Me.pnlTipsandGRSel.SuspendLayout()
        Me.pnlTimeclockStatus.SuspendLayout()
        Me.pnlConfigureAEE.SuspendLayout()
        Me.pnlConfigureAES.SuspendLayout()
        Me.pnlTimeclockConnections.SuspendLayout()
        Me.pnlTimeclockSetup.SuspendLayout()
        Me.pnlSubMenu.SuspendLayout()
        Me.pnlAdvancedSettings.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlASWorkArea.SuspendLayout()
        Me.pnlPassword.SuspendLayout()
        Me.pnlBasicSetup.SuspendLayout()
        Me.pnlGPTime.SuspendLayout()
        Me.pnlGPDate.SuspendLayout()
        Me.pnlTransfers.SuspendLayout()
        Me.pnlLunchKey.SuspendLayout()
        Me.pnlLastPunch.SuspendLayout()
        Me.pnlPinEntry.SuspendLayout()
        CType(Me.nudRepunchInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlConfigureEnrollment.SuspendLayout()
        Me.pnlConfigurePorts.SuspendLayout()
        Me.ContextMenuCommProblem.SuspendLayout()
        Me.PnlBackupRestoreSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'WelcomeBackground
        '
        Me.WelcomeBackground.BackColor = System.Drawing.SystemColors.Highlight
        Me.WelcomeBackground.Location = New System.Drawing.Point(0, 0)
        Me.WelcomeBackground.Name = "WelcomeBackground"
        Me.WelcomeBackground.Size = New System.Drawing.Size(600, 40)
        Me.WelcomeBackground.TabIndex = 30
        '
        'lblProgramName
        '
        Me.lblProgramName.AutoSize = True
        Me.lblProgramName.BackColor = System.Drawing.Color.Transparent
        Me.lblProgramName.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblProgramName.ForeColor = System.Drawing.Color.Black
        Me.lblProgramName.Location = New System.Drawing.Point(20, 13)
        Me.lblProgramName.Name = "lblProgramName"
        Me.lblProgramName.Size = New System.Drawing.Size(172, 13)
        Me.lblProgramName.TabIndex = 31
        Me.lblProgramName.Text = "PRIRORIO Time Collection Manager"
        Me.lblProgramName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblProgramName.UseMnemonic = False
        '
        'TaskListBackground
        '
        Me.TaskListBackground.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.TaskListBackground.Location = New System.Drawing.Point(0, 40)
        Me.TaskListBackground.Name = "TaskListBackground"
        Me.TaskListBackground.Size = New System.Drawing.Size(168, 570)
        Me.TaskListBackground.TabIndex = 0
        '
        'ToolImages
        '
        Me.ToolImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ToolImages.ImageSize = New System.Drawing.Size(16, 16)
        Me.ToolImages.TransparentColor = System.Drawing.Color.Transparent
        '
        'StatusImages
        '
        Me.StatusImages.ImageStream = CType(resources.GetObject("StatusImages.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.StatusImages.TransparentColor = System.Drawing.Color.Transparent
        Me.StatusImages.Images.SetKeyName(0, "stop.bmp")
        Me.StatusImages.Images.SetKeyName(1, "go.bmp")
        '
        'pnlConfigureHost
        '
        Me.pnlConfigureHost.BackColor = System.Drawing.Color.White
        Me.pnlConfigureHost.Controls.Add(Me.Label2)
        Me.pnlConfigureHost.Controls.Add(Me.btnUnregisterPRIRORIOHost)
        Me.pnlConfigureHost.Controls.Add(Me.btnRegisterPRIRORIOHost)
        Me.pnlConfigureHost.Controls.Add(Me.txtPRIRORIOConfigCustNo)
        Me.pnlConfigureHost.Controls.Add(Me.lblPRIRORIOConfigCustomer)
        Me.pnlConfigureHost.Controls.Add(Me.btnPRIRORIOConfigureOK)
        Me.pnlConfigureHost.Controls.Add(Me.btnPRIRORIOConfigureCancel)
        Me.pnlConfigureHost.Controls.Add(Me.btnConfigureADPOK)
        Me.pnlConfigureHost.Controls.Add(Me.txtPRIRORIOAuthWebService)
        Me.pnlConfigureHost.Controls.Add(Me.txtPRIRORIOCookieDomain)
        Me.pnlConfigureHost.Controls.Add(Me.txtPRIRORIONamespace)
        Me.pnlConfigureHost.Controls.Add(Me.lblAuthWebService)
        Me.pnlConfigureHost.Controls.Add(Me.lblCookieDomain)
        Me.pnlConfigureHost.Controls.Add(Me.lblPRIRORIOConfigNamespace)
        Me.pnlConfigureHost.Controls.Add(Me.lblConfigure)
        Me.pnlConfigureHost.Location = New System.Drawing.Point(114, 423)
        Me.pnlConfigureHost.Name = "pnlConfigureHost"
        Me.pnlConfigureHost.Size = New System.Drawing.Size(286, 440)
        Me.pnlConfigureHost.TabIndex = 26
        Me.pnlConfigureHost.Visible = False
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(20, 181)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(220, 13)
        Me.Label2.TabIndex = 33
        Me.Label2.Text = "PRIRORIO Host Registration:"
        '
        'btnUnregisterPRIRORIOHost
        '
        Me.btnUnregisterPRIRORIOHost.Location = New System.Drawing.Point(20, 255)
        Me.btnUnregisterPRIRORIOHost.Name = "btnUnregisterPRIRORIOHost"
        Me.btnUnregisterPRIRORIOHost.Size = New System.Drawing.Size(76, 30)
        Me.btnUnregisterPRIRORIOHost.TabIndex = 32
        Me.btnUnregisterPRIRORIOHost.Text = "Unregister"
        Me.btnUnregisterPRIRORIOHost.UseVisualStyleBackColor = True
        '
        'btnRegisterPRIRORIOHost
        '
        Me.btnRegisterPRIRORIOHost.Location = New System.Drawing.Point(20, 213)
        Me.btnRegisterPRIRORIOHost.Name = "btnRegisterPRIRORIOHost"
        Me.btnRegisterPRIRORIOHost.Size = New System.Drawing.Size(75, 30)
        Me.btnRegisterPRIRORIOHost.TabIndex = 31
        Me.btnRegisterPRIRORIOHost.Text = "Register"
        Me.btnRegisterPRIRORIOHost.UseVisualStyleBackColor = True
        '
        'txtPRIRORIOConfigCustNo
        '
        Me.txtPRIRORIOConfigCustNo.Location = New System.Drawing.Point(136, 50)
        Me.txtPRIRORIOConfigCustNo.Name = "txtPRIRORIOConfigCustNo"
        Me.txtPRIRORIOConfigCustNo.Size = New System.Drawing.Size(136, 21)
        Me.txtPRIRORIOConfigCustNo.TabIndex = 30
        '
        'lblPRIRORIOConfigCustomer
        '
        Me.lblPRIRORIOConfigCustomer.Location = New System.Drawing.Point(20, 53)
        Me.lblPRIRORIOConfigCustomer.Name = "lblPRIRORIOConfigCustomer"
        Me.lblPRIRORIOConfigCustomer.Size = New System.Drawing.Size(101, 13)
        Me.lblPRIRORIOConfigCustomer.TabIndex = 29
        Me.lblPRIRORIOConfigCustomer.Text = "PRIRORIOCustomer No"
        '
        'btnPRIRORIOConfigureOK
        '
        Me.btnPRIRORIOConfigureOK.Location = New System.Drawing.Point(190, 346)
        Me.btnPRIRORIOConfigureOK.Name = "btnPRIRORIOConfigureOK"
        Me.btnPRIRORIOConfigureOK.Size = New System.Drawing.Size(76, 30)
        Me.btnPRIRORIOConfigureOK.TabIndex = 26
        Me.btnPRIRORIOConfigureOK.Text = "OK"
        Me.btnPRIRORIOConfigureOK.UseVisualStyleBackColor = True
        '
        'btnPRIRORIOConfigureCancel
        '
        Me.btnPRIRORIOConfigureCancel.Location = New System.Drawing.Point(20, 346)
        Me.btnPRIRORIOConfigureCancel.Name = "btnPRIRORIOConfigureCancel"
        Me.btnPRIRORIOConfigureCancel.Size = New System.Drawing.Size(76, 30)
        Me.btnPRIRORIOConfigureCancel.TabIndex = 25
        Me.btnPRIRORIOConfigureCancel.Text = "Cancel"
        Me.btnPRIRORIOConfigureCancel.UseVisualStyleBackColor = True
        '
        'btnConfigureADPOK
        '
        Me.btnConfigureADPOK.Location = New System.Drawing.Point(312, 376)
        Me.btnConfigureADPOK.Name = "btnConfigureADPOK"
        Me.btnConfigureADPOK.Size = New System.Drawing.Size(76, 40)
        Me.btnConfigureADPOK.TabIndex = 22
        Me.btnConfigureADPOK.Text = "OK"
        Me.btnConfigureADPOK.UseVisualStyleBackColor = True
        '
        'txtPRIRORIOAuthWebService
        '
        Me.txtPRIRORIOAuthWebService.Location = New System.Drawing.Point(136, 146)
        Me.txtPRIRORIOAuthWebService.Name = "txtPRIRORIOAuthWebService"
        Me.txtPRIRORIOAuthWebService.Size = New System.Drawing.Size(136, 21)
        Me.txtPRIRORIOAuthWebService.TabIndex = 13
        '
        'txtPRIRORIOCookieDomain
        '
        Me.txtPRIRORIOCookieDomain.Location = New System.Drawing.Point(136, 114)
        Me.txtPRIRORIOCookieDomain.Name = "txtPRIRORIOCookieDomain"
        Me.txtPRIRORIOCookieDomain.Size = New System.Drawing.Size(136, 21)
        Me.txtPRIRORIOCookieDomain.TabIndex = 12
        '
        'txtPRIRORIONamespace
        '
        Me.txtPRIRORIONamespace.Location = New System.Drawing.Point(136, 82)
        Me.txtPRIRORIONamespace.Name = "txtPRIRORIONamespace"
        Me.txtPRIRORIONamespace.Size = New System.Drawing.Size(136, 21)
        Me.txtPRIRORIONamespace.TabIndex = 11
        '
        'lblAuthWebService
        '
        Me.lblAuthWebService.Location = New System.Drawing.Point(20, 149)
        Me.lblAuthWebService.Name = "lblAuthWebService"
        Me.lblAuthWebService.Size = New System.Drawing.Size(116, 13)
        Me.lblAuthWebService.TabIndex = 3
        Me.lblAuthWebService.Text = "PRIRORIO Auth Web Service"
        '
        'lblCookieDomain
        '
        Me.lblCookieDomain.AutoSize = True
        Me.lblCookieDomain.Location = New System.Drawing.Point(20, 117)
        Me.lblCookieDomain.Name = "lblCookieDomain"
        Me.lblCookieDomain.Size = New System.Drawing.Size(100, 13)
        Me.lblCookieDomain.TabIndex = 2
        Me.lblCookieDomain.Text = "PRIRORIO Cookie Domain"
        '
        'lblPRIRORIOConfigNamespace
        '
        Me.lblPRIRORIOConfigNamespace.AutoSize = True
        Me.lblPRIRORIOConfigNamespace.Location = New System.Drawing.Point(20, 85)
        Me.lblPRIRORIOConfigNamespace.Name = "lblPRIRORIOConfigNamespace"
        Me.lblPRIRORIOConfigNamespace.Size = New System.Drawing.Size(85, 13)
        Me.lblPRIRORIOConfigNamespace.TabIndex = 1
        Me.lblPRIRORIOConfigNamespace.Text = "PRIRORIO Namespace"
        '
        'lblConfigure
        '
        Me.lblConfigure.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConfigure.Location = New System.Drawing.Point(20, 20)
        Me.lblConfigure.Name = "lblConfigure"
        Me.lblConfigure.Size = New System.Drawing.Size(225, 24)
        Me.lblConfigure.TabIndex = 0
        Me.lblConfigure.Text = "PRIRORIO Host Configuration:"
        Me.lblConfigure.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlCollSchedule
        '
        Me.pnlCollSchedule.BackColor = System.Drawing.Color.White
        Me.pnlCollSchedule.Controls.Add(Me.lblWindowsLogin)
        Me.pnlCollSchedule.Controls.Add(Me.dtpCollTime)
        Me.pnlCollSchedule.Controls.Add(Me.btnCollScheduleNext)
        Me.pnlCollSchedule.Controls.Add(Me.lblCollStartTime)
        Me.pnlCollSchedule.Controls.Add(Me.pnlCollWeekly)
        Me.pnlCollSchedule.Controls.Add(Me.dtpCollDate)
        Me.pnlCollSchedule.Controls.Add(Me.cboCollScheduleName)
        Me.pnlCollSchedule.Controls.Add(Me.lblCollStartDate)
        Me.pnlCollSchedule.Controls.Add(Me.btnCollScheduleDelete)
        Me.pnlCollSchedule.Controls.Add(Me.btnCollScheduleChange)
        Me.pnlCollSchedule.Controls.Add(Me.btnCollScheduleAdd)
        Me.pnlCollSchedule.Controls.Add(Me.txtPassword)
        Me.pnlCollSchedule.Controls.Add(Me.lblWeeks)
        Me.pnlCollSchedule.Controls.Add(Me.numSelWeeks)
        Me.pnlCollSchedule.Controls.Add(Me.pnlCollDaily)
        Me.pnlCollSchedule.Controls.Add(Me.txtUser)
        Me.pnlCollSchedule.Controls.Add(Me.lblEvery)
        Me.pnlCollSchedule.Controls.Add(Me.lblSchPassword)
        Me.pnlCollSchedule.Controls.Add(Me.lblUID)
        Me.pnlCollSchedule.Controls.Add(Me.btnSchSave)
        Me.pnlCollSchedule.Controls.Add(Me.btnSchCancel)
        Me.pnlCollSchedule.Controls.Add(Me.lblCollSchedule)
        Me.pnlCollSchedule.Controls.Add(Me.rdoFrequencyWeekly)
        Me.pnlCollSchedule.Controls.Add(Me.rdoFrequencyDaily)
        Me.pnlCollSchedule.Controls.Add(Me.lblRunType)
        Me.pnlCollSchedule.Controls.Add(Me.lblCollScheduleName)
        Me.pnlCollSchedule.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.pnlCollSchedule.Location = New System.Drawing.Point(89, 448)
        Me.pnlCollSchedule.Name = "pnlCollSchedule"
        Me.pnlCollSchedule.Size = New System.Drawing.Size(432, 520)
        Me.pnlCollSchedule.TabIndex = 23
        Me.pnlCollSchedule.Visible = False
        '
        'lblWindowsLogin
        '
        Me.lblWindowsLogin.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWindowsLogin.Location = New System.Drawing.Point(30, 357)
        Me.lblWindowsLogin.Name = "lblWindowsLogin"
        Me.lblWindowsLogin.Size = New System.Drawing.Size(180, 13)
        Me.lblWindowsLogin.TabIndex = 26
        Me.lblWindowsLogin.Text = "Windows Login:"
        '
        'dtpCollTime
        '
        Me.dtpCollTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpCollTime.Location = New System.Drawing.Point(105, 242)
        Me.dtpCollTime.Name = "dtpCollTime"
        Me.dtpCollTime.ShowUpDown = True
        Me.dtpCollTime.Size = New System.Drawing.Size(100, 21)
        Me.dtpCollTime.TabIndex = 7
        Me.dtpCollTime.Value = New Date(2010, 6, 10, 0, 0, 0, 0)
        '
        'btnCollScheduleNext
        '
        Me.btnCollScheduleNext.Location = New System.Drawing.Point(347, 132)
        Me.btnCollScheduleNext.Name = "btnCollScheduleNext"
        Me.btnCollScheduleNext.Size = New System.Drawing.Size(55, 30)
        Me.btnCollScheduleNext.TabIndex = 25
        Me.btnCollScheduleNext.Text = "Next"
        Me.btnCollScheduleNext.UseVisualStyleBackColor = True
        '
        'lblCollStartTime
        '
        Me.lblCollStartTime.AutoSize = True
        Me.lblCollStartTime.Location = New System.Drawing.Point(30, 245)
        Me.lblCollStartTime.Name = "lblCollStartTime"
        Me.lblCollStartTime.Size = New System.Drawing.Size(60, 13)
        Me.lblCollStartTime.TabIndex = 8
        Me.lblCollStartTime.Text = "Start Time:"
        '
        'pnlCollWeekly
        '
        Me.pnlCollWeekly.Controls.Add(Me.ckbSunday)
        Me.pnlCollWeekly.Controls.Add(Me.ckbSaturday)
        Me.pnlCollWeekly.Controls.Add(Me.ckbFriday)
        Me.pnlCollWeekly.Controls.Add(Me.ckbThursday)
        Me.pnlCollWeekly.Controls.Add(Me.ckbWednesday)
        Me.pnlCollWeekly.Controls.Add(Me.ckbTuesday)
        Me.pnlCollWeekly.Controls.Add(Me.ckbMonday)
        Me.pnlCollWeekly.Controls.Add(Me.lblDaysOfWeek)
        Me.pnlCollWeekly.Location = New System.Drawing.Point(112, 445)
        Me.pnlCollWeekly.Name = "pnlCollWeekly"
        Me.pnlCollWeekly.Size = New System.Drawing.Size(399, 67)
        Me.pnlCollWeekly.TabIndex = 11
        '
        'ckbSunday
        '
        Me.ckbSunday.AutoSize = True
        Me.ckbSunday.Location = New System.Drawing.Point(303, 23)
        Me.ckbSunday.Name = "ckbSunday"
        Me.ckbSunday.Size = New System.Drawing.Size(62, 17)
        Me.ckbSunday.TabIndex = 10
        Me.ckbSunday.Text = "Sunday"
        Me.ckbSunday.UseVisualStyleBackColor = True
        '
        'ckbSaturday
        '
        Me.ckbSaturday.AutoSize = True
        Me.ckbSaturday.Location = New System.Drawing.Point(202, 50)
        Me.ckbSaturday.Name = "ckbSaturday"
        Me.ckbSaturday.Size = New System.Drawing.Size(70, 17)
        Me.ckbSaturday.TabIndex = 9
        Me.ckbSaturday.Text = "Saturday"
        Me.ckbSaturday.UseVisualStyleBackColor = True
        '
        'ckbFriday
        '
        Me.ckbFriday.AutoSize = True
        Me.ckbFriday.Location = New System.Drawing.Point(202, 23)
        Me.ckbFriday.Name = "ckbFriday"
        Me.ckbFriday.Size = New System.Drawing.Size(56, 17)
        Me.ckbFriday.TabIndex = 8
        Me.ckbFriday.Text = "Friday"
        Me.ckbFriday.UseVisualStyleBackColor = True
        '
        'ckbThursday
        '
        Me.ckbThursday.AutoSize = True
        Me.ckbThursday.Location = New System.Drawing.Point(101, 50)
        Me.ckbThursday.Name = "ckbThursday"
        Me.ckbThursday.Size = New System.Drawing.Size(71, 17)
        Me.ckbThursday.TabIndex = 7
        Me.ckbThursday.Text = "Thursday"
        Me.ckbThursday.UseVisualStyleBackColor = True
        '
        'ckbWednesday
        '
        Me.ckbWednesday.AutoSize = True
        Me.ckbWednesday.Location = New System.Drawing.Point(101, 23)
        Me.ckbWednesday.Name = "ckbWednesday"
        Me.ckbWednesday.Size = New System.Drawing.Size(83, 17)
        Me.ckbWednesday.TabIndex = 6
        Me.ckbWednesday.Text = "Wednesday"
        Me.ckbWednesday.UseVisualStyleBackColor = True
        '
        'ckbTuesday
        '
        Me.ckbTuesday.AutoSize = True
        Me.ckbTuesday.Location = New System.Drawing.Point(0, 50)
        Me.ckbTuesday.Name = "ckbTuesday"
        Me.ckbTuesday.Size = New System.Drawing.Size(67, 17)
        Me.ckbTuesday.TabIndex = 5
        Me.ckbTuesday.Text = "Tuesday"
        Me.ckbTuesday.UseVisualStyleBackColor = True
        '
        'ckbMonday
        '
        Me.ckbMonday.AutoSize = True
        Me.ckbMonday.Location = New System.Drawing.Point(0, 23)
        Me.ckbMonday.Name = "ckbMonday"
        Me.ckbMonday.Size = New System.Drawing.Size(64, 17)
        Me.ckbMonday.TabIndex = 4
        Me.ckbMonday.Text = "Monday"
        Me.ckbMonday.UseVisualStyleBackColor = True
        '
        'lblDaysOfWeek
        '
        Me.lblDaysOfWeek.AutoSize = True
        Me.lblDaysOfWeek.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDaysOfWeek.Location = New System.Drawing.Point(0, 0)
        Me.lblDaysOfWeek.Name = "lblDaysOfWeek"
        Me.lblDaysOfWeek.Size = New System.Drawing.Size(176, 13)
        Me.lblDaysOfWeek.TabIndex = 3
        Me.lblDaysOfWeek.Text = "Select the day(s) of the week:"
        '
        'dtpCollDate
        '
        Me.dtpCollDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpCollDate.Location = New System.Drawing.Point(301, 242)
        Me.dtpCollDate.Name = "dtpCollDate"
        Me.dtpCollDate.Size = New System.Drawing.Size(100, 21)
        Me.dtpCollDate.TabIndex = 6
        '
        'cboCollScheduleName
        '
        Me.cboCollScheduleName.FormattingEnabled = True
        Me.cboCollScheduleName.Location = New System.Drawing.Point(181, 136)
        Me.cboCollScheduleName.Name = "cboCollScheduleName"
        Me.cboCollScheduleName.Size = New System.Drawing.Size(155, 21)
        Me.cboCollScheduleName.TabIndex = 24
        '
        'lblCollStartDate
        '
        Me.lblCollStartDate.AutoSize = True
        Me.lblCollStartDate.Location = New System.Drawing.Point(225, 245)
        Me.lblCollStartDate.Name = "lblCollStartDate"
        Me.lblCollStartDate.Size = New System.Drawing.Size(61, 13)
        Me.lblCollStartDate.TabIndex = 9
        Me.lblCollStartDate.Text = "Start Date:"
        '
        'btnCollScheduleDelete
        '
        Me.btnCollScheduleDelete.Location = New System.Drawing.Point(242, 85)
        Me.btnCollScheduleDelete.Name = "btnCollScheduleDelete"
        Me.btnCollScheduleDelete.Size = New System.Drawing.Size(76, 30)
        Me.btnCollScheduleDelete.TabIndex = 3
        Me.btnCollScheduleDelete.Text = "Delete"
        Me.btnCollScheduleDelete.UseVisualStyleBackColor = True
        '
        'btnCollScheduleChange
        '
        Me.btnCollScheduleChange.Location = New System.Drawing.Point(136, 85)
        Me.btnCollScheduleChange.Name = "btnCollScheduleChange"
        Me.btnCollScheduleChange.Size = New System.Drawing.Size(76, 30)
        Me.btnCollScheduleChange.TabIndex = 2
        Me.btnCollScheduleChange.Text = "Change"
        Me.btnCollScheduleChange.UseVisualStyleBackColor = True
        '
        'btnCollScheduleAdd
        '
        Me.btnCollScheduleAdd.Location = New System.Drawing.Point(30, 85)
        Me.btnCollScheduleAdd.Name = "btnCollScheduleAdd"
        Me.btnCollScheduleAdd.Size = New System.Drawing.Size(76, 30)
        Me.btnCollScheduleAdd.TabIndex = 1
        Me.btnCollScheduleAdd.Text = "Add"
        Me.btnCollScheduleAdd.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(91, 414)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(100, 21)
        Me.txtPassword.TabIndex = 20
        '
        'lblWeeks
        '
        Me.lblWeeks.AutoSize = True
        Me.lblWeeks.Location = New System.Drawing.Point(306, 384)
        Me.lblWeeks.Name = "lblWeeks"
        Me.lblWeeks.Size = New System.Drawing.Size(37, 13)
        Me.lblWeeks.TabIndex = 2
        Me.lblWeeks.Text = "weeks"
        Me.lblWeeks.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'numSelWeeks
        '
        Me.numSelWeeks.Location = New System.Drawing.Point(264, 382)
        Me.numSelWeeks.Maximum = New Decimal(New Integer() {52, 0, 0, 0})
        Me.numSelWeeks.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numSelWeeks.Name = "numSelWeeks"
        Me.numSelWeeks.Size = New System.Drawing.Size(36, 21)
        Me.numSelWeeks.TabIndex = 11
        Me.numSelWeeks.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'pnlCollDaily
        '
        Me.pnlCollDaily.Controls.Add(Me.numSelDays)
        Me.pnlCollDaily.Controls.Add(Me.lblSchEachDays)
        Me.pnlCollDaily.Controls.Add(Me.rdoPeriodicDays)
        Me.pnlCollDaily.Controls.Add(Me.rdoWeekdays)
        Me.pnlCollDaily.Controls.Add(Me.rdoEveryDay)
        Me.pnlCollDaily.Controls.Add(Me.lblPerformTask)
        Me.pnlCollDaily.Location = New System.Drawing.Point(30, 274)
        Me.pnlCollDaily.Name = "pnlCollDaily"
        Me.pnlCollDaily.Size = New System.Drawing.Size(289, 67)
        Me.pnlCollDaily.TabIndex = 10
        '
        'numSelDays
        '
        Me.numSelDays.Location = New System.Drawing.Point(200, 23)
        Me.numSelDays.Maximum = New Decimal(New Integer() {365, 0, 0, 0})
        Me.numSelDays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numSelDays.Name = "numSelDays"
        Me.numSelDays.ReadOnly = True
        Me.numSelDays.Size = New System.Drawing.Size(42, 21)
        Me.numSelDays.TabIndex = 10
        Me.numSelDays.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblSchEachDays
        '
        Me.lblSchEachDays.Location = New System.Drawing.Point(248, 23)
        Me.lblSchEachDays.Name = "lblSchEachDays"
        Me.lblSchEachDays.Size = New System.Drawing.Size(30, 17)
        Me.lblSchEachDays.TabIndex = 5
        Me.lblSchEachDays.Text = "days"
        Me.lblSchEachDays.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoPeriodicDays
        '
        Me.rdoPeriodicDays.AutoSize = True
        Me.rdoPeriodicDays.Location = New System.Drawing.Point(140, 23)
        Me.rdoPeriodicDays.Name = "rdoPeriodicDays"
        Me.rdoPeriodicDays.Size = New System.Drawing.Size(53, 17)
        Me.rdoPeriodicDays.TabIndex = 3
        Me.rdoPeriodicDays.TabStop = True
        Me.rdoPeriodicDays.Text = "Every"
        Me.rdoPeriodicDays.UseVisualStyleBackColor = True
        '
        'rdoWeekdays
        '
        Me.rdoWeekdays.AutoSize = True
        Me.rdoWeekdays.Location = New System.Drawing.Point(0, 50)
        Me.rdoWeekdays.Name = "rdoWeekdays"
        Me.rdoWeekdays.Size = New System.Drawing.Size(75, 17)
        Me.rdoWeekdays.TabIndex = 2
        Me.rdoWeekdays.TabStop = True
        Me.rdoWeekdays.Text = "Weekdays"
        Me.rdoWeekdays.UseVisualStyleBackColor = True
        '
        'rdoEveryDay
        '
        Me.rdoEveryDay.AutoSize = True
        Me.rdoEveryDay.Location = New System.Drawing.Point(0, 23)
        Me.rdoEveryDay.Name = "rdoEveryDay"
        Me.rdoEveryDay.Size = New System.Drawing.Size(75, 17)
        Me.rdoEveryDay.TabIndex = 1
        Me.rdoEveryDay.TabStop = True
        Me.rdoEveryDay.Text = "Every Day"
        Me.rdoEveryDay.UseVisualStyleBackColor = True
        '
        'lblPerformTask
        '
        Me.lblPerformTask.AutoSize = True
        Me.lblPerformTask.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPerformTask.Location = New System.Drawing.Point(0, 0)
        Me.lblPerformTask.Name = "lblPerformTask"
        Me.lblPerformTask.Size = New System.Drawing.Size(51, 13)
        Me.lblPerformTask.TabIndex = 0
        Me.lblPerformTask.Text = "Repeat:"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(91, 382)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(100, 21)
        Me.txtUser.TabIndex = 19
        '
        'lblEvery
        '
        Me.lblEvery.AutoSize = True
        Me.lblEvery.Location = New System.Drawing.Point(225, 386)
        Me.lblEvery.Name = "lblEvery"
        Me.lblEvery.Size = New System.Drawing.Size(35, 13)
        Me.lblEvery.TabIndex = 0
        Me.lblEvery.Text = "Every"
        Me.lblEvery.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSchPassword
        '
        Me.lblSchPassword.Location = New System.Drawing.Point(31, 414)
        Me.lblSchPassword.Name = "lblSchPassword"
        Me.lblSchPassword.Size = New System.Drawing.Size(59, 24)
        Me.lblSchPassword.TabIndex = 18
        Me.lblSchPassword.Text = "Password:"
        Me.lblSchPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUID
        '
        Me.lblUID.Location = New System.Drawing.Point(30, 380)
        Me.lblUID.Name = "lblUID"
        Me.lblUID.Size = New System.Drawing.Size(45, 24)
        Me.lblUID.TabIndex = 17
        Me.lblUID.Text = "UserID:"
        Me.lblUID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnSchSave
        '
        Me.btnSchSave.Location = New System.Drawing.Point(326, 460)
        Me.btnSchSave.Name = "btnSchSave"
        Me.btnSchSave.Size = New System.Drawing.Size(76, 30)
        Me.btnSchSave.TabIndex = 15
        Me.btnSchSave.Text = "OK"
        Me.btnSchSave.UseVisualStyleBackColor = True
        '
        'btnSchCancel
        '
        Me.btnSchCancel.Location = New System.Drawing.Point(30, 460)
        Me.btnSchCancel.Name = "btnSchCancel"
        Me.btnSchCancel.Size = New System.Drawing.Size(76, 30)
        Me.btnSchCancel.TabIndex = 14
        Me.btnSchCancel.Text = "Cancel"
        Me.btnSchCancel.UseVisualStyleBackColor = True
        '
        'lblCollSchedule
        '
        Me.lblCollSchedule.Font = New System.Drawing.Font("Trebuchet MS", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCollSchedule.Location = New System.Drawing.Point(20, 30)
        Me.lblCollSchedule.Name = "lblCollSchedule"
        Me.lblCollSchedule.Size = New System.Drawing.Size(280, 28)
        Me.lblCollSchedule.TabIndex = 12
        Me.lblCollSchedule.Text = "Collection Schedule"
        '
        'rdoFrequencyWeekly
        '
        Me.rdoFrequencyWeekly.AutoSize = True
        Me.rdoFrequencyWeekly.Location = New System.Drawing.Point(30, 218)
        Me.rdoFrequencyWeekly.Name = "rdoFrequencyWeekly"
        Me.rdoFrequencyWeekly.Size = New System.Drawing.Size(60, 17)
        Me.rdoFrequencyWeekly.TabIndex = 5
        Me.rdoFrequencyWeekly.TabStop = True
        Me.rdoFrequencyWeekly.Text = "Weekly"
        Me.rdoFrequencyWeekly.UseVisualStyleBackColor = True
        '
        'rdoFrequencyDaily
        '
        Me.rdoFrequencyDaily.AutoSize = True
        Me.rdoFrequencyDaily.Location = New System.Drawing.Point(30, 191)
        Me.rdoFrequencyDaily.Name = "rdoFrequencyDaily"
        Me.rdoFrequencyDaily.Size = New System.Drawing.Size(48, 17)
        Me.rdoFrequencyDaily.TabIndex = 4
        Me.rdoFrequencyDaily.TabStop = True
        Me.rdoFrequencyDaily.Text = "Daily"
        Me.rdoFrequencyDaily.UseVisualStyleBackColor = True
        '
        'lblRunType
        '
        Me.lblRunType.AutoSize = True
        Me.lblRunType.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRunType.Location = New System.Drawing.Point(30, 168)
        Me.lblRunType.Name = "lblRunType"
        Me.lblRunType.Size = New System.Drawing.Size(38, 13)
        Me.lblRunType.TabIndex = 3
        Me.lblRunType.Text = "Type:"
        '
        'lblCollScheduleName
        '
        Me.lblCollScheduleName.Location = New System.Drawing.Point(30, 139)
        Me.lblCollScheduleName.Name = "lblCollScheduleName"
        Me.lblCollScheduleName.Size = New System.Drawing.Size(150, 13)
        Me.lblCollScheduleName.TabIndex = 1
        Me.lblCollScheduleName.Text = "Enter/Select Schedule Name:"
        Me.lblCollScheduleName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlManageEnrollments
        '
        Me.pnlManageEnrollments.Controls.Add(Me.cboDeleteAll)
        Me.pnlManageEnrollments.Controls.Add(Me.dgvManageEnroll)
        Me.pnlManageEnrollments.Location = New System.Drawing.Point(45, 49)
        Me.pnlManageEnrollments.Name = "pnlManageEnrollments"
        Me.pnlManageEnrollments.Size = New System.Drawing.Size(286, 440)
        Me.pnlManageEnrollments.TabIndex = 76
        '
        'cboDeleteAll
        '
        Me.cboDeleteAll.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboDeleteAll.AutoSize = True
        Me.cboDeleteAll.BackColor = System.Drawing.Color.FromArgb(CType(CType(233, Byte), Integer), CType(CType(233, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.cboDeleteAll.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cboDeleteAll.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cboDeleteAll.FlatAppearance.BorderSize = 5
        Me.cboDeleteAll.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboDeleteAll.ImageAlign = System.Drawing.ContentAlignment.TopRight
        Me.cboDeleteAll.Location = New System.Drawing.Point(207, 10)
        Me.cboDeleteAll.Name = "cboDeleteAll"
        Me.cboDeleteAll.Size = New System.Drawing.Size(72, 17)
        Me.cboDeleteAll.TabIndex = 78
        Me.cboDeleteAll.Text = "Delete/All"
        Me.cboDeleteAll.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.cboDeleteAll.UseVisualStyleBackColor = False
        '
        'dgvManageEnroll
        '
        Me.dgvManageEnroll.AllowUserToAddRows = False
        Me.dgvManageEnroll.AllowUserToDeleteRows = False
        Me.dgvManageEnroll.AllowUserToResizeColumns = False
        Me.dgvManageEnroll.AllowUserToResizeRows = False
        Me.dgvManageEnroll.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dgvManageEnroll.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.LightCyan
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvManageEnroll.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvManageEnroll.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvManageEnroll.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colBadgeID, Me.colAllowPIN, Me.colDeleteBadge})
        Me.dgvManageEnroll.Location = New System.Drawing.Point(0, 0)
        Me.dgvManageEnroll.Name = "dgvManageEnroll"
        Me.dgvManageEnroll.RowHeadersVisible = False
        Me.dgvManageEnroll.RowHeadersWidth = 36
        Me.dgvManageEnroll.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvManageEnroll.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvManageEnroll.ShowEditingIcon = False
        Me.dgvManageEnroll.Size = New System.Drawing.Size(286, 451)
        Me.dgvManageEnroll.TabIndex = 79
        '
        'colBadgeID
        '
        Me.colBadgeID.HeaderText = "Badge ID"
        Me.colBadgeID.Name = "colBadgeID"
        Me.colBadgeID.ReadOnly = True
        Me.colBadgeID.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colBadgeID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colAllowPIN
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.NullValue = False
        Me.colAllowPIN.DefaultCellStyle = DataGridViewCellStyle2
        ' Flat, not Popup: Mono's DataGridViewCheckBoxCell refuses Popup.
        Me.colAllowPIN.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.colAllowPIN.HeaderText = "Allow Entry of Badge ID"
        Me.colAllowPIN.Name = "colAllowPIN"
        Me.colAllowPIN.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'colDeleteBadge
        '
        Me.colDeleteBadge.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.NullValue = False
        Me.colDeleteBadge.DefaultCellStyle = DataGridViewCellStyle3
        Me.colDeleteBadge.HeaderText = ""
        Me.colDeleteBadge.MinimumWidth = 80
        Me.colDeleteBadge.Name = "colDeleteBadge"
        Me.colDeleteBadge.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colDeleteBadge.ToolTipText = "Check this box to delete all"
        '
        'pnlRegisterClock
        '
        Me.pnlRegisterClock.Controls.Add(Me.LabelPrirorio4)
        Me.pnlRegisterClock.Controls.Add(Me.LinkLabelPrirorio)
        Me.pnlRegisterClock.Controls.Add(Me.LabelPrirorio3)
        Me.pnlRegisterClock.Controls.Add(Me.LabelPrirorio2)
        Me.pnlRegisterClock.Controls.Add(Me.LabelPrirorio1)
        Me.pnlRegisterClock.Controls.Add(Me.Label4)
        Me.pnlRegisterClock.Controls.Add(Me.cboCloudSelectedClock)
        Me.pnlRegisterClock.Controls.Add(Me.Label10)
        Me.pnlRegisterClock.Controls.Add(Me.Label9)
        Me.pnlRegisterClock.Controls.Add(Me.LblCloudID)
        Me.pnlRegisterClock.Controls.Add(Me.BtnRegisterClock)
        Me.pnlRegisterClock.Controls.Add(Me.TxtCloudID)
        Me.pnlRegisterClock.Controls.Add(Me.TxtRegistrationCodeB)
        Me.pnlRegisterClock.Controls.Add(Me.TxtRegistrationCodeA)
        Me.pnlRegisterClock.Controls.Add(Me.Label6)
        Me.pnlRegisterClock.Controls.Add(Me.LblRegistrationCode)
        Me.pnlRegisterClock.Controls.Add(Me.LblClockSerialNumber)
        Me.pnlRegisterClock.Controls.Add(Me.LblCloudRegStatus)
        Me.pnlRegisterClock.Controls.Add(Me.Label5)
        Me.pnlRegisterClock.Location = New System.Drawing.Point(69, 47)
        Me.pnlRegisterClock.Name = "pnlRegisterClock"
        Me.pnlRegisterClock.Size = New System.Drawing.Size(376, 389)
        Me.pnlRegisterClock.TabIndex = 80
        Me.pnlRegisterClock.Visible = False
        '
        'LabelPrirorio4
        '
        Me.LabelPrirorio4.AutoSize = True
        Me.LabelPrirorio4.Location = New System.Drawing.Point(20, 360)
        Me.LabelPrirorio4.Name = "LabelPrirorio4"
        Me.LabelPrirorio4.Size = New System.Drawing.Size(109, 13)
        Me.LabelPrirorio4.TabIndex = 90
        Me.LabelPrirorio4.Text = "for more information."
        '
        'LinkLabelPrirorio
        '
        Me.LinkLabelPrirorio.AutoSize = True
        Me.LinkLabelPrirorio.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
        Me.LinkLabelPrirorio.Location = New System.Drawing.Point(76, 340)
        Me.LinkLabelPrirorio.Name = "LinkLabelPrirorio"
        Me.LinkLabelPrirorio.Size = New System.Drawing.Size(153, 13)
        Me.LinkLabelPrirorio.TabIndex = 89
        Me.LinkLabelPrirorio.TabStop = True
        Me.LinkLabelPrirorio.Text = "Cloud Upgrade Resource Page"
        '
        'LabelPrirorio3
        '
        Me.LabelPrirorio3.AutoSize = True
        Me.LabelPrirorio3.Location = New System.Drawing.Point(20, 340)
        Me.LabelPrirorio3.Name = "LabelPrirorio3"
        Me.LabelPrirorio3.Size = New System.Drawing.Size(58, 13)
        Me.LabelPrirorio3.TabIndex = 88
        Me.LabelPrirorio3.Text = "or visit our"
        '
        'LabelPrirorio2
        '
        Me.LabelPrirorio2.AutoSize = True
        Me.LabelPrirorio2.Location = New System.Drawing.Point(20, 320)
        Me.LabelPrirorio2.Name = "LabelPrirorio2"
        Me.LabelPrirorio2.Size = New System.Drawing.Size(224, 13)
        Me.LabelPrirorio2.TabIndex = 86
        Me.LabelPrirorio2.Text = "Visit PRIRORIO Time && Attendance to obtain a code"
        '
        'LabelPrirorio1
        '
        Me.LabelPrirorio1.AutoSize = True
        Me.LabelPrirorio1.Location = New System.Drawing.Point(20, 295)
        Me.LabelPrirorio1.Name = "LabelPrirorio1"
        Me.LabelPrirorio1.Size = New System.Drawing.Size(160, 13)
        Me.LabelPrirorio1.TabIndex = 85
        Me.LabelPrirorio1.Text = "Don’t have a registration code? "
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(186, 136)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(11, 24)
        Me.Label4.TabIndex = 84
        Me.Label4.Text = "-"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboCloudSelectedClock
        '
        Me.cboCloudSelectedClock.FormattingEnabled = True
        Me.cboCloudSelectedClock.Location = New System.Drawing.Point(98, 25)
        Me.cboCloudSelectedClock.Name = "cboCloudSelectedClock"
        Me.cboCloudSelectedClock.Size = New System.Drawing.Size(160, 21)
        Me.cboCloudSelectedClock.Sorted = True
        Me.cboCloudSelectedClock.TabIndex = 82
        '
        'Label10
        '
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(7, 23)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(85, 24)
        Me.Label10.TabIndex = 80
        Me.Label10.Text = "Select Clock"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(0, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(100, 23)
        Me.Label9.TabIndex = 83
        '
        'LblCloudID
        '
        Me.LblCloudID.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblCloudID.Location = New System.Drawing.Point(7, 172)
        Me.LblCloudID.Name = "LblCloudID"
        Me.LblCloudID.Size = New System.Drawing.Size(106, 24)
        Me.LblCloudID.TabIndex = 77
        Me.LblCloudID.Text = "Cloud ID:"
        Me.LblCloudID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BtnRegisterClock
        '
        Me.BtnRegisterClock.Enabled = False
        Me.BtnRegisterClock.Location = New System.Drawing.Point(121, 215)
        Me.BtnRegisterClock.Name = "BtnRegisterClock"
        Me.BtnRegisterClock.Size = New System.Drawing.Size(79, 24)
        Me.BtnRegisterClock.TabIndex = 76
        Me.BtnRegisterClock.Text = "Register"
        Me.BtnRegisterClock.UseVisualStyleBackColor = True
        '
        'TxtCloudID
        '
        Me.TxtCloudID.Location = New System.Drawing.Point(120, 175)
        Me.TxtCloudID.Name = "TxtCloudID"
        Me.TxtCloudID.Size = New System.Drawing.Size(141, 21)
        Me.TxtCloudID.TabIndex = 17
        '
        'TxtRegistrationCodeB
        '
        Me.TxtRegistrationCodeB.Location = New System.Drawing.Point(199, 139)
        Me.TxtRegistrationCodeB.Name = "TxtRegistrationCodeB"
        Me.TxtRegistrationCodeB.Size = New System.Drawing.Size(63, 21)
        Me.TxtRegistrationCodeB.TabIndex = 16
        '
        'TxtRegistrationCodeA
        '
        Me.TxtRegistrationCodeA.Location = New System.Drawing.Point(120, 139)
        Me.TxtRegistrationCodeA.Name = "TxtRegistrationCodeA"
        Me.TxtRegistrationCodeA.Size = New System.Drawing.Size(64, 21)
        Me.TxtRegistrationCodeA.TabIndex = 15
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(7, 100)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(89, 24)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Serial Number:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblRegistrationCode
        '
        Me.LblRegistrationCode.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblRegistrationCode.Location = New System.Drawing.Point(7, 136)
        Me.LblRegistrationCode.Name = "LblRegistrationCode"
        Me.LblRegistrationCode.Size = New System.Drawing.Size(111, 24)
        Me.LblRegistrationCode.TabIndex = 13
        Me.LblRegistrationCode.Text = "Registration Code:"
        Me.LblRegistrationCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LblClockSerialNumber
        '
        Me.LblClockSerialNumber.AutoSize = True
        Me.LblClockSerialNumber.Location = New System.Drawing.Point(118, 106)
        Me.LblClockSerialNumber.Name = "LblClockSerialNumber"
        Me.LblClockSerialNumber.Size = New System.Drawing.Size(27, 13)
        Me.LblClockSerialNumber.TabIndex = 12
        Me.LblClockSerialNumber.Text = "text"
        '
        'LblCloudRegStatus
        '
        Me.LblCloudRegStatus.AutoSize = True
        Me.LblCloudRegStatus.Location = New System.Drawing.Point(95, 56)
        Me.LblCloudRegStatus.Name = "LblCloudRegStatus"
        Me.LblCloudRegStatus.Size = New System.Drawing.Size(27, 13)
        Me.LblCloudRegStatus.TabIndex = 11
        Me.LblCloudRegStatus.Text = "text"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(7, 50)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(50, 24)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Status:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlListClocks
        '
        Me.pnlListClocks.Controls.Add(Me.btnRegTcNext)
        Me.pnlListClocks.Controls.Add(Me.btnClockCopyPasteButton)
        Me.pnlListClocks.Controls.Add(Me.Label8)
        Me.pnlListClocks.Controls.Add(Me.dgvClockList)
        Me.pnlListClocks.Location = New System.Drawing.Point(138, 57)
        Me.pnlListClocks.Name = "pnlListClocks"
        Me.pnlListClocks.Size = New System.Drawing.Size(280, 359)
        Me.pnlListClocks.TabIndex = 81
        Me.pnlListClocks.Visible = False
        '
        'btnRegTcNext
        '
        Me.btnRegTcNext.Location = New System.Drawing.Point(204, 329)
        Me.btnRegTcNext.Name = "btnRegTcNext"
        Me.btnRegTcNext.Size = New System.Drawing.Size(75, 23)
        Me.btnRegTcNext.TabIndex = 5
        Me.btnRegTcNext.Text = "Next"
        Me.btnRegTcNext.UseVisualStyleBackColor = True
        '
        'btnClockCopyPasteButton
        '
        Me.btnClockCopyPasteButton.Location = New System.Drawing.Point(5, 329)
        Me.btnClockCopyPasteButton.Name = "btnClockCopyPasteButton"
        Me.btnClockCopyPasteButton.Size = New System.Drawing.Size(75, 23)
        Me.btnClockCopyPasteButton.TabIndex = 3
        Me.btnClockCopyPasteButton.Text = "Copy"
        Me.btnClockCopyPasteButton.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(0, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(100, 23)
        Me.Label8.TabIndex = 4
        '
        'dgvClockList
        '
        Me.dgvClockList.AllowUserToAddRows = False
        Me.dgvClockList.AllowUserToDeleteRows = False
        Me.dgvClockList.AllowUserToResizeRows = False
        Me.dgvClockList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvClockList.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgvClockList.Location = New System.Drawing.Point(3, 23)
        Me.dgvClockList.Name = "dgvClockList"
        Me.dgvClockList.ReadOnly = True
        Me.dgvClockList.RowHeadersVisible = False
        Me.dgvClockList.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvClockList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvClockList.ShowEditingIcon = False
        Me.dgvClockList.Size = New System.Drawing.Size(277, 297)
        Me.dgvClockList.TabIndex = 0
        '
        'lblUpdateTCProgBar
        '
        Me.lblUpdateTCProgBar.BackColor = System.Drawing.Color.White
        Me.lblUpdateTCProgBar.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.lblUpdateTCProgBar.Location = New System.Drawing.Point(10, 87)
        Me.lblUpdateTCProgBar.Name = "lblUpdateTCProgBar"
        Me.lblUpdateTCProgBar.Size = New System.Drawing.Size(180, 13)
        Me.lblUpdateTCProgBar.TabIndex = 83
        Me.lblUpdateTCProgBar.Text = "...Updating Timeclocks"
        Me.lblUpdateTCProgBar.Visible = False
        '
        'rdoEuropeanFormat
        '
        Me.rdoEuropeanFormat.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoEuropeanFormat.Location = New System.Drawing.Point(20, 28)
        Me.rdoEuropeanFormat.Name = "rdoEuropeanFormat"
        Me.rdoEuropeanFormat.Size = New System.Drawing.Size(174, 18)
        Me.rdoEuropeanFormat.TabIndex = 2
        Me.rdoEuropeanFormat.TabStop = True
        Me.rdoEuropeanFormat.Text = "DD/MM/YY - European Format"
        Me.rdoEuropeanFormat.UseVisualStyleBackColor = True
        '
        'rdoUSFormat
        '
        Me.rdoUSFormat.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoUSFormat.Location = New System.Drawing.Point(20, 0)
        Me.rdoUSFormat.Name = "rdoUSFormat"
        Me.rdoUSFormat.Size = New System.Drawing.Size(142, 18)
        Me.rdoUSFormat.TabIndex = 1
        Me.rdoUSFormat.TabStop = True
        Me.rdoUSFormat.Text = "MM/DD/YY - US Format"
        Me.rdoUSFormat.UseVisualStyleBackColor = True
        '
        'lblDateFormat
        '
        Me.lblDateFormat.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDateFormat.Location = New System.Drawing.Point(19, 73)
        Me.lblDateFormat.Name = "lblDateFormat"
        Me.lblDateFormat.Size = New System.Drawing.Size(150, 24)
        Me.lblDateFormat.TabIndex = 0
        Me.lblDateFormat.Text = "Date Format:"
        Me.lblDateFormat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoTimeFormat24
        '
        Me.rdoTimeFormat24.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTimeFormat24.Location = New System.Drawing.Point(20, 28)
        Me.rdoTimeFormat24.Name = "rdoTimeFormat24"
        Me.rdoTimeFormat24.Size = New System.Drawing.Size(165, 18)
        Me.rdoTimeFormat24.TabIndex = 1
        Me.rdoTimeFormat24.TabStop = True
        Me.rdoTimeFormat24.Text = "24 Hour Format (13:00)"
        Me.rdoTimeFormat24.UseVisualStyleBackColor = True
        '
        'lblTimeFormat
        '
        Me.lblTimeFormat.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTimeFormat.Location = New System.Drawing.Point(19, 157)
        Me.lblTimeFormat.Name = "lblTimeFormat"
        Me.lblTimeFormat.Size = New System.Drawing.Size(100, 24)
        Me.lblTimeFormat.TabIndex = 3
        Me.lblTimeFormat.Text = "Time Format:"
        Me.lblTimeFormat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoTimeFormat12
        '
        Me.rdoTimeFormat12.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTimeFormat12.Location = New System.Drawing.Point(20, 0)
        Me.rdoTimeFormat12.Name = "rdoTimeFormat12"
        Me.rdoTimeFormat12.Size = New System.Drawing.Size(165, 18)
        Me.rdoTimeFormat12.TabIndex = 0
        Me.rdoTimeFormat12.TabStop = True
        Me.rdoTimeFormat12.Text = "12 Hour Format (1:00 PM)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.rdoTimeFormat12.UseVisualStyleBackColor = True
        '
        'pnlStartup
        '
        Me.pnlStartup.BackColor = System.Drawing.Color.White
        Me.pnlStartup.Controls.Add(Me.btnCollectSend)
        Me.pnlStartup.Controls.Add(Me.pnlRegisterClock)
        Me.pnlStartup.Controls.Add(Me.pbxStep2)
        Me.pnlStartup.Controls.Add(Me.btnAdvanced)
        Me.pnlStartup.Controls.Add(Me.pbxStep3)
        Me.pnlStartup.Controls.Add(Me.pbxStep1)
        Me.pnlStartup.Controls.Add(Me.lblHome)
        Me.pnlStartup.Controls.Add(Me.pbxStep4)
        Me.pnlStartup.Location = New System.Drawing.Point(37, 50)
        Me.pnlStartup.Name = "pnlStartup"
        Me.pnlStartup.Size = New System.Drawing.Size(432, 520)
        Me.pnlStartup.TabIndex = 52
        Me.pnlStartup.Visible = False
        '
        'btnCollectSend
        '
        Me.btnCollectSend.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCollectSend.Location = New System.Drawing.Point(30, 460)
        Me.btnCollectSend.Name = "btnCollectSend"
        Me.btnCollectSend.Size = New System.Drawing.Size(125, 30)
        Me.btnCollectSend.TabIndex = 7
        Me.btnCollectSend.Text = "Collect/Send"
        Me.btnCollectSend.UseVisualStyleBackColor = True
        '
        'pbxStep2
        '
        Me.pbxStep2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbxStep2.Image = CType(resources.GetObject("pbxStep2.Image"), System.Drawing.Image)
        Me.pbxStep2.InitialImage = CType(resources.GetObject("pbxStep2.InitialImage"), System.Drawing.Image)
        Me.pbxStep2.Location = New System.Drawing.Point(97, 252)
        Me.pbxStep2.Name = "pbxStep2"
        Me.pbxStep2.Size = New System.Drawing.Size(103, 103)
        Me.pbxStep2.TabIndex = 9
        Me.pbxStep2.TabStop = False
        '
        'btnAdvanced
        '
        Me.btnAdvanced.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnAdvanced.Location = New System.Drawing.Point(277, 460)
        Me.btnAdvanced.Name = "btnAdvanced"
        Me.btnAdvanced.Size = New System.Drawing.Size(125, 30)
        Me.btnAdvanced.TabIndex = 8
        Me.btnAdvanced.Text = "Advanced Settings"
        Me.btnAdvanced.UseVisualStyleBackColor = True
        '
        'pbxStep3
        '
        Me.pbxStep3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbxStep3.Image = My.Resources.Resources.CSIcon
        Me.pbxStep3.Location = New System.Drawing.Point(221, 129)
        Me.pbxStep3.Name = "pbxStep3"
        Me.pbxStep3.Size = New System.Drawing.Size(103, 103)
        Me.pbxStep3.TabIndex = 3
        Me.pbxStep3.TabStop = False
        '
        'pbxStep1
        '
        Me.pbxStep1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbxStep1.Image = CType(resources.GetObject("pbxStep1.Image"), System.Drawing.Image)
        Me.pbxStep1.InitialImage = CType(resources.GetObject("pbxStep1.InitialImage"), System.Drawing.Image)
        Me.pbxStep1.Location = New System.Drawing.Point(97, 129)
        Me.pbxStep1.Name = "pbxStep1"
        Me.pbxStep1.Size = New System.Drawing.Size(103, 103)
        Me.pbxStep1.TabIndex = 10
        Me.pbxStep1.TabStop = False
        '
        'lblHome
        '
        Me.lblHome.Font = New System.Drawing.Font("Trebuchet MS", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHome.Location = New System.Drawing.Point(20, 30)
        Me.lblHome.Name = "lblHome"
        Me.lblHome.Size = New System.Drawing.Size(133, 28)
        Me.lblHome.TabIndex = 0
        Me.lblHome.Text = "Home"
        Me.lblHome.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pbxStep4
        '
        Me.pbxStep4.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbxStep4.Image = My.Resources.Resources.CR
        Me.pbxStep4.Location = New System.Drawing.Point(221, 252)
        Me.pbxStep4.Name = "pbxStep4"
        Me.pbxStep4.Size = New System.Drawing.Size(103, 103)
        Me.pbxStep4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbxStep4.TabIndex = 11
        Me.pbxStep4.TabStop = False
        '
        'btnUpdateTCEnrollments
        '
        Me.btnUpdateTCEnrollments.Enabled = False
        Me.btnUpdateTCEnrollments.FlatAppearance.BorderSize = 2
        Me.btnUpdateTCEnrollments.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnUpdateTCEnrollments.Location = New System.Drawing.Point(14, 463)
        Me.btnUpdateTCEnrollments.Name = "btnUpdateTCEnrollments"
        Me.btnUpdateTCEnrollments.Size = New System.Drawing.Size(110, 37)
        Me.btnUpdateTCEnrollments.TabIndex = 10
        Me.btnUpdateTCEnrollments.Text = "Update Timeclocks"
        Me.btnUpdateTCEnrollments.UseVisualStyleBackColor = True
        '
        'pnlWelcomeMessage
        '
        Me.pnlWelcomeMessage.Controls.Add(Me.Label1)
        Me.pnlWelcomeMessage.Controls.Add(Me.txtWelcomeMessage2)
        Me.pnlWelcomeMessage.Controls.Add(Me.txtWelcomeMessage1)
        Me.pnlWelcomeMessage.Controls.Add(Me.lblWelcomeMessageText)
        Me.pnlWelcomeMessage.Controls.Add(Me.btnWelcomeOK)
        Me.pnlWelcomeMessage.Controls.Add(Me.txtWelcomeMessage)
        Me.pnlWelcomeMessage.Controls.Add(Me.lblWelcomeMessage)
        Me.pnlWelcomeMessage.Location = New System.Drawing.Point(180, 376)
        Me.pnlWelcomeMessage.Name = "pnlWelcomeMessage"
        Me.pnlWelcomeMessage.Size = New System.Drawing.Size(286, 440)
        Me.pnlWelcomeMessage.TabIndex = 54
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(130, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(125, 24)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "(20 Characters per line)"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtWelcomeMessage2
        '
        Me.txtWelcomeMessage2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtWelcomeMessage2.Location = New System.Drawing.Point(20, 110)
        Me.txtWelcomeMessage2.Name = "txtWelcomeMessage2"
        Me.txtWelcomeMessage2.Size = New System.Drawing.Size(226, 21)
        Me.txtWelcomeMessage2.TabIndex = 3
        Me.txtWelcomeMessage2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtWelcomeMessage1
        '
        Me.txtWelcomeMessage1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtWelcomeMessage1.Location = New System.Drawing.Point(20, 85)
        Me.txtWelcomeMessage1.Name = "txtWelcomeMessage1"
        Me.txtWelcomeMessage1.Size = New System.Drawing.Size(226, 21)
        Me.txtWelcomeMessage1.TabIndex = 2
        Me.txtWelcomeMessage1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblWelcomeMessageText
        '
        Me.lblWelcomeMessageText.Location = New System.Drawing.Point(20, 144)
        Me.lblWelcomeMessageText.Name = "lblWelcomeMessageText"
        Me.lblWelcomeMessageText.Size = New System.Drawing.Size(180, 13)
        Me.lblWelcomeMessageText.TabIndex = 3
        '
        'btnWelcomeOK
        '
        Me.btnWelcomeOK.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.btnWelcomeOK.Location = New System.Drawing.Point(173, 172)
        Me.btnWelcomeOK.Name = "btnWelcomeOK"
        Me.btnWelcomeOK.Size = New System.Drawing.Size(76, 30)
        Me.btnWelcomeOK.TabIndex = 4
        Me.btnWelcomeOK.Text = "OK"
        Me.btnWelcomeOK.UseVisualStyleBackColor = True
        '
        'txtWelcomeMessage
        '
        Me.txtWelcomeMessage.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtWelcomeMessage.Location = New System.Drawing.Point(20, 60)
        Me.txtWelcomeMessage.Multiline = True
        Me.txtWelcomeMessage.Name = "txtWelcomeMessage"
        Me.txtWelcomeMessage.Size = New System.Drawing.Size(226, 21)
        Me.txtWelcomeMessage.TabIndex = 1
        Me.txtWelcomeMessage.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblWelcomeMessage
        '
        Me.lblWelcomeMessage.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblWelcomeMessage.Location = New System.Drawing.Point(20, 20)
        Me.lblWelcomeMessage.Name = "lblWelcomeMessage"
        Me.lblWelcomeMessage.Size = New System.Drawing.Size(115, 24)
        Me.lblWelcomeMessage.TabIndex = 0
        Me.lblWelcomeMessage.Text = "Welcome Message:"
        Me.lblWelcomeMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoLunchKeyDisable
        '
        Me.rdoLunchKeyDisable.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoLunchKeyDisable.Location = New System.Drawing.Point(20, 81)
        Me.rdoLunchKeyDisable.Name = "rdoLunchKeyDisable"
        Me.rdoLunchKeyDisable.Size = New System.Drawing.Size(114, 18)
        Me.rdoLunchKeyDisable.TabIndex = 2
        Me.rdoLunchKeyDisable.TabStop = True
        Me.rdoLunchKeyDisable.Text = "Disable"
        Me.rdoLunchKeyDisable.UseVisualStyleBackColor = True
        '
        'rdoLunchKeyEnable
        '
        Me.rdoLunchKeyEnable.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoLunchKeyEnable.Location = New System.Drawing.Point(20, 53)
        Me.rdoLunchKeyEnable.Name = "rdoLunchKeyEnable"
        Me.rdoLunchKeyEnable.Size = New System.Drawing.Size(112, 18)
        Me.rdoLunchKeyEnable.TabIndex = 1
        Me.rdoLunchKeyEnable.TabStop = True
        Me.rdoLunchKeyEnable.Text = "Enable"
        Me.rdoLunchKeyEnable.UseVisualStyleBackColor = True
        '
        'lblLunchKey
        '
        Me.lblLunchKey.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLunchKey.Location = New System.Drawing.Point(20, 20)
        Me.lblLunchKey.Name = "lblLunchKey"
        Me.lblLunchKey.Size = New System.Drawing.Size(100, 24)
        Me.lblLunchKey.TabIndex = 0
        Me.lblLunchKey.Text = "Lunch Key:"
        Me.lblLunchKey.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTransferType
        '
        Me.pnlTransferType.Controls.Add(Me.cboTransferJob)
        Me.pnlTransferType.Controls.Add(Me.cboTransferDept)
        Me.pnlTransferType.Controls.Add(Me.rdoTransferBoth)
        Me.pnlTransferType.Controls.Add(Me.rdoTransferJob)
        Me.pnlTransferType.Controls.Add(Me.rdoTransferDepartment)
        Me.pnlTransferType.Location = New System.Drawing.Point(0, 160)
        Me.pnlTransferType.Name = "pnlTransferType"
        Me.pnlTransferType.Size = New System.Drawing.Size(286, 97)
        Me.pnlTransferType.TabIndex = 2
        '
        'cboTransferJob
        '
        Me.cboTransferJob.FormattingEnabled = True
        Me.cboTransferJob.Items.AddRange(New Object() {" 1", " 2", " 3", " 4", " 5", " 6", " 7", " 8", " 9", "10", "11", "12"})
        Me.cboTransferJob.Location = New System.Drawing.Point(225, 0)
        Me.cboTransferJob.MaxDropDownItems = 15
        Me.cboTransferJob.Name = "cboTransferJob"
        Me.cboTransferJob.Size = New System.Drawing.Size(46, 21)
        Me.cboTransferJob.TabIndex = 4
        '
        'cboTransferDept
        '
        Me.cboTransferDept.FormattingEnabled = True
        Me.cboTransferDept.Items.AddRange(New Object() {" 1", " 2", " 3", " 4", " 5", " 6", " 7", " 8", " 9", "10", "11", "12"})
        Me.cboTransferDept.Location = New System.Drawing.Point(165, 0)
        Me.cboTransferDept.MaxDropDownItems = 15
        Me.cboTransferDept.Name = "cboTransferDept"
        Me.cboTransferDept.Size = New System.Drawing.Size(46, 21)
        Me.cboTransferDept.TabIndex = 3
        '
        'rdoTransferBoth
        '
        Me.rdoTransferBoth.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTransferBoth.Location = New System.Drawing.Point(20, 56)
        Me.rdoTransferBoth.Name = "rdoTransferBoth"
        Me.rdoTransferBoth.Size = New System.Drawing.Size(140, 18)
        Me.rdoTransferBoth.TabIndex = 2
        Me.rdoTransferBoth.TabStop = True
        Me.rdoTransferBoth.Text = "Transfer Dept and Job"
        Me.rdoTransferBoth.UseVisualStyleBackColor = True
        '
        'rdoTransferJob
        '
        Me.rdoTransferJob.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTransferJob.Location = New System.Drawing.Point(20, 28)
        Me.rdoTransferJob.Name = "rdoTransferJob"
        Me.rdoTransferJob.Size = New System.Drawing.Size(132, 18)
        Me.rdoTransferJob.TabIndex = 1
        Me.rdoTransferJob.TabStop = True
        Me.rdoTransferJob.Text = "Transfer Job"
        Me.rdoTransferJob.UseVisualStyleBackColor = True
        '
        'rdoTransferDepartment
        '
        Me.rdoTransferDepartment.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTransferDepartment.Location = New System.Drawing.Point(20, 0)
        Me.rdoTransferDepartment.Name = "rdoTransferDepartment"
        Me.rdoTransferDepartment.Size = New System.Drawing.Size(132, 18)
        Me.rdoTransferDepartment.TabIndex = 0
        Me.rdoTransferDepartment.TabStop = True
        Me.rdoTransferDepartment.Text = "Transfer Department"
        Me.rdoTransferDepartment.UseVisualStyleBackColor = True
        '
        'pnlGPTransfers
        '
        Me.pnlGPTransfers.Controls.Add(Me.rdoTransfersDisabled)
        Me.pnlGPTransfers.Controls.Add(Me.rdoTransfersEnabled)
        Me.pnlGPTransfers.Location = New System.Drawing.Point(0, 53)
        Me.pnlGPTransfers.Name = "pnlGPTransfers"
        Me.pnlGPTransfers.Size = New System.Drawing.Size(286, 65)
        Me.pnlGPTransfers.TabIndex = 1
        '
        'rdoTransfersDisabled
        '
        Me.rdoTransfersDisabled.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoTransfersDisabled.Location = New System.Drawing.Point(20, 28)
        Me.rdoTransfersDisabled.Name = "rdoTransfersDisabled"
        Me.rdoTransfersDisabled.Size = New System.Drawing.Size(132, 18)
        Me.rdoTransfersDisabled.TabIndex = 1
        Me.rdoTransfersDisabled.Text = "Transfers Disabled"
        Me.rdoTransfersDisabled.UseVisualStyleBackColor = True
        '
        'rdoTransfersEnabled
        '
        Me.rdoTransfersEnabled.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTransfersEnabled.Location = New System.Drawing.Point(20, 0)
        Me.rdoTransfersEnabled.Name = "rdoTransfersEnabled"
        Me.rdoTransfersEnabled.Size = New System.Drawing.Size(132, 18)
        Me.rdoTransfersEnabled.TabIndex = 0
        Me.rdoTransfersEnabled.Text = "Transfers Enabled"
        Me.rdoTransfersEnabled.UseVisualStyleBackColor = True
        '
        'lblTransfers
        '
        Me.lblTransfers.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblTransfers.Location = New System.Drawing.Point(20, 20)
        Me.lblTransfers.Name = "lblTransfers"
        Me.lblTransfers.Size = New System.Drawing.Size(100, 24)
        Me.lblTransfers.TabIndex = 0
        Me.lblTransfers.Text = "Transfer Key:"
        Me.lblTransfers.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTandGR
        '
        Me.pnlTandGR.Controls.Add(Me.lblCurrencyFormat)
        Me.pnlTandGR.Controls.Add(Me.lblTandGREntryType)
        Me.pnlTandGR.Controls.Add(Me.pnlCurrencyType)
        Me.pnlTandGR.Controls.Add(Me.pnlTipsandGRSel)
        Me.pnlTandGR.Controls.Add(Me.rdoTandGRDisable)
        Me.pnlTandGR.Controls.Add(Me.rdoTandGREnable)
        Me.pnlTandGR.Controls.Add(Me.lblTandGR)
        Me.pnlTandGR.Location = New System.Drawing.Point(131, 416)
        Me.pnlTandGR.Name = "pnlTandGR"
        Me.pnlTandGR.Size = New System.Drawing.Size(286, 440)
        Me.pnlTandGR.TabIndex = 57
        Me.pnlTandGR.Visible = False
        '
        'lblCurrencyFormat
        '
        Me.lblCurrencyFormat.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurrencyFormat.Location = New System.Drawing.Point(20, 229)
        Me.lblCurrencyFormat.Name = "lblCurrencyFormat"
        Me.lblCurrencyFormat.Size = New System.Drawing.Size(200, 24)
        Me.lblCurrencyFormat.TabIndex = 6
        Me.lblCurrencyFormat.Text = "Currency Format:"
        Me.lblCurrencyFormat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTandGREntryType
        '
        Me.lblTandGREntryType.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTandGREntryType.Location = New System.Drawing.Point(20, 127)
        Me.lblTandGREntryType.Name = "lblTandGREntryType"
        Me.lblTandGREntryType.Size = New System.Drawing.Size(100, 24)
        Me.lblTandGREntryType.TabIndex = 5
        Me.lblTandGREntryType.Text = "Entry Type:"
        Me.lblTandGREntryType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlCurrencyType
        '
        Me.pnlCurrencyType.Controls.Add(Me.rdoTandGRUSD)
        Me.pnlCurrencyType.Controls.Add(Me.rdoTandGRAUD)
        Me.pnlCurrencyType.Controls.Add(Me.rdoTandGREuro)
        Me.pnlCurrencyType.Controls.Add(Me.rdoTandGRPound)
        Me.pnlCurrencyType.Location = New System.Drawing.Point(0, 262)
        Me.pnlCurrencyType.Name = "pnlCurrencyType"
        Me.pnlCurrencyType.Size = New System.Drawing.Size(286, 69)
        Me.pnlCurrencyType.TabIndex = 4
        '
        'rdoTandGRUSD
        '
        Me.rdoTandGRUSD.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTandGRUSD.Location = New System.Drawing.Point(20, 0)
        Me.rdoTandGRUSD.Name = "rdoTandGRUSD"
        Me.rdoTandGRUSD.Size = New System.Drawing.Size(104, 24)
        Me.rdoTandGRUSD.TabIndex = 3
        Me.rdoTandGRUSD.TabStop = True
        Me.rdoTandGRUSD.Text = "US $"
        Me.rdoTandGRUSD.UseVisualStyleBackColor = True
        '
        'rdoTandGRAUD
        '
        Me.rdoTandGRAUD.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTandGRAUD.Location = New System.Drawing.Point(143, 0)
        Me.rdoTandGRAUD.Name = "rdoTandGRAUD"
        Me.rdoTandGRAUD.Size = New System.Drawing.Size(104, 24)
        Me.rdoTandGRAUD.TabIndex = 2
        Me.rdoTandGRAUD.TabStop = True
        Me.rdoTandGRAUD.Text = "AUD $"
        Me.rdoTandGRAUD.UseVisualStyleBackColor = True
        '
        'rdoTandGREuro
        '
        Me.rdoTandGREuro.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTandGREuro.Location = New System.Drawing.Point(143, 28)
        Me.rdoTandGREuro.Name = "rdoTandGREuro"
        Me.rdoTandGREuro.Size = New System.Drawing.Size(104, 24)
        Me.rdoTandGREuro.TabIndex = 1
        Me.rdoTandGREuro.TabStop = True
        Me.rdoTandGREuro.Text = "Euro € "
        Me.rdoTandGREuro.UseVisualStyleBackColor = True
        '
        'rdoTandGRPound
        '
        Me.rdoTandGRPound.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTandGRPound.Location = New System.Drawing.Point(20, 28)
        Me.rdoTandGRPound.Name = "rdoTandGRPound"
        Me.rdoTandGRPound.Size = New System.Drawing.Size(104, 24)
        Me.rdoTandGRPound.TabIndex = 0
        Me.rdoTandGRPound.TabStop = True
        Me.rdoTandGRPound.Text = "UK Pound £"
        Me.rdoTandGRPound.UseVisualStyleBackColor = True
        '
        'pnlTipsandGRSel
        '
        Me.pnlTipsandGRSel.Controls.Add(Me.rdoTipsandGR)
        Me.pnlTipsandGRSel.Controls.Add(Me.rdoTips)
        Me.pnlTipsandGRSel.Location = New System.Drawing.Point(0, 160)
        Me.pnlTipsandGRSel.Name = "pnlTipsandGRSel"
        Me.pnlTipsandGRSel.Size = New System.Drawing.Size(286, 57)
        Me.pnlTipsandGRSel.TabIndex = 3
        '
        'rdoTipsandGR
        '
        Me.rdoTipsandGR.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTipsandGR.Location = New System.Drawing.Point(20, 28)
        Me.rdoTipsandGR.Name = "rdoTipsandGR"
        Me.rdoTipsandGR.Size = New System.Drawing.Size(186, 18)
        Me.rdoTipsandGR.TabIndex = 1
        Me.rdoTipsandGR.TabStop = True
        Me.rdoTipsandGR.Text = "Tips and Gross Receipts"
        Me.rdoTipsandGR.UseVisualStyleBackColor = True
        '
        'rdoTips
        '
        Me.rdoTips.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTips.Location = New System.Drawing.Point(20, 0)
        Me.rdoTips.Name = "rdoTips"
        Me.rdoTips.Size = New System.Drawing.Size(186, 18)
        Me.rdoTips.TabIndex = 0
        Me.rdoTips.TabStop = True
        Me.rdoTips.Text = "Tips Only"
        Me.rdoTips.UseVisualStyleBackColor = True
        '
        'rdoTandGRDisable
        '
        Me.rdoTandGRDisable.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoTandGRDisable.Location = New System.Drawing.Point(20, 81)
        Me.rdoTandGRDisable.Name = "rdoTandGRDisable"
        Me.rdoTandGRDisable.Size = New System.Drawing.Size(186, 18)
        Me.rdoTandGRDisable.TabIndex = 2
        Me.rdoTandGRDisable.Text = "Tips and Gross Receipts Disabled"
        Me.rdoTandGRDisable.UseVisualStyleBackColor = True
        '
        'rdoTandGREnable
        '
        Me.rdoTandGREnable.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.rdoTandGREnable.Location = New System.Drawing.Point(20, 53)
        Me.rdoTandGREnable.Name = "rdoTandGREnable"
        Me.rdoTandGREnable.Size = New System.Drawing.Size(186, 18)
        Me.rdoTandGREnable.TabIndex = 1
        Me.rdoTandGREnable.Text = "Tips and Gross Receipts Enabled"
        Me.rdoTandGREnable.UseVisualStyleBackColor = True
        '
        'lblTandGR
        '
        Me.lblTandGR.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTandGR.Location = New System.Drawing.Point(20, 20)
        Me.lblTandGR.Name = "lblTandGR"
        Me.lblTandGR.Size = New System.Drawing.Size(200, 24)
        Me.lblTandGR.TabIndex = 0
        Me.lblTandGR.Text = "Tips and Gross Receipts Key:"
        Me.lblTandGR.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTimeclockStatus
        '
        Me.pnlTimeclockStatus.Controls.Add(Me.lblHostNameData)
        Me.pnlTimeclockStatus.Controls.Add(Me.lblHostNameTitle)
        Me.pnlTimeclockStatus.Controls.Add(Me.lblTimeclockStatus)
        Me.pnlTimeclockStatus.Location = New System.Drawing.Point(203, 359)
        Me.pnlTimeclockStatus.Name = "pnlTimeclockStatus"
        Me.pnlTimeclockStatus.Size = New System.Drawing.Size(286, 440)
        Me.pnlTimeclockStatus.TabIndex = 60
        '
        'lblHostNameData
        '
        Me.lblHostNameData.Location = New System.Drawing.Point(140, 87)
        Me.lblHostNameData.Name = "lblHostNameData"
        Me.lblHostNameData.Size = New System.Drawing.Size(150, 36)
        Me.lblHostNameData.TabIndex = 3
        '
        'lblHostNameTitle
        '
        Me.lblHostNameTitle.Location = New System.Drawing.Point(20, 87)
        Me.lblHostNameTitle.Name = "lblHostNameTitle"
        Me.lblHostNameTitle.Size = New System.Drawing.Size(246, 36)
        Me.lblHostNameTitle.TabIndex = 2
        Me.lblHostNameTitle.Text = "Host Computer Name:"
        '
        'lblTimeclockStatus
        '
        Me.lblTimeclockStatus.Location = New System.Drawing.Point(20, 57)
        Me.lblTimeclockStatus.Name = "lblTimeclockStatus"
        Me.lblTimeclockStatus.Size = New System.Drawing.Size(246, 36)
        Me.lblTimeclockStatus.TabIndex = 1
        '
        'lblAEEDownloadPath
        '
        Me.lblAEEDownloadPath.Location = New System.Drawing.Point(20, 85)
        Me.lblAEEDownloadPath.Name = "lblAEEDownloadPath"
        Me.lblAEEDownloadPath.Size = New System.Drawing.Size(101, 13)
        Me.lblAEEDownloadPath.TabIndex = 4
        Me.lblAEEDownloadPath.Text = "AEE Download Path"
        '
        'lblAEEEventPath
        '
        Me.lblAEEEventPath.Location = New System.Drawing.Point(20, 117)
        Me.lblAEEEventPath.Name = "lblAEEEventPath"
        Me.lblAEEEventPath.Size = New System.Drawing.Size(101, 13)
        Me.lblAEEEventPath.TabIndex = 5
        Me.lblAEEEventPath.Text = "AEE Event Path"
        '
        'lblAEEDataPath
        '
        Me.lblAEEDataPath.Location = New System.Drawing.Point(20, 149)
        Me.lblAEEDataPath.Name = "lblAEEDataPath"
        Me.lblAEEDataPath.Size = New System.Drawing.Size(101, 13)
        Me.lblAEEDataPath.TabIndex = 6
        Me.lblAEEDataPath.Text = "AEE Data Path"
        '
        'lblAESDownloads
        '
        Me.lblAESDownloads.Location = New System.Drawing.Point(20, 85)
        Me.lblAESDownloads.Name = "lblAESDownloads"
        Me.lblAESDownloads.Size = New System.Drawing.Size(101, 13)
        Me.lblAESDownloads.TabIndex = 7
        Me.lblAESDownloads.Text = "AES Download Path"
        '
        'lblAESDirConScripts
        '
        Me.lblAESDirConScripts.Location = New System.Drawing.Point(20, 181)
        Me.lblAESDirConScripts.Name = "lblAESDirConScripts"
        Me.lblAESDirConScripts.Size = New System.Drawing.Size(101, 13)
        Me.lblAESDirConScripts.TabIndex = 8
        Me.lblAESDirConScripts.Text = "AES Scripts Path"
        '
        'lblAESEvents
        '
        Me.lblAESEvents.Location = New System.Drawing.Point(20, 149)
        Me.lblAESEvents.Name = "lblAESEvents"
        Me.lblAESEvents.Size = New System.Drawing.Size(101, 13)
        Me.lblAESEvents.TabIndex = 9
        Me.lblAESEvents.Text = "AES Event Path"
        '
        'lblAESPunchData
        '
        Me.lblAESPunchData.Location = New System.Drawing.Point(20, 117)
        Me.lblAESPunchData.Name = "lblAESPunchData"
        Me.lblAESPunchData.Size = New System.Drawing.Size(101, 13)
        Me.lblAESPunchData.TabIndex = 10
        Me.lblAESPunchData.Text = "AES Data Path"
        '
        'txtAEEDownloadPath
        '
        Me.txtAEEDownloadPath.Location = New System.Drawing.Point(125, 82)
        Me.txtAEEDownloadPath.Name = "txtAEEDownloadPath"
        Me.txtAEEDownloadPath.Size = New System.Drawing.Size(150, 21)
        Me.txtAEEDownloadPath.TabIndex = 14
        '
        'txtAEEEventPath
        '
        Me.txtAEEEventPath.Location = New System.Drawing.Point(125, 114)
        Me.txtAEEEventPath.Name = "txtAEEEventPath"
        Me.txtAEEEventPath.Size = New System.Drawing.Size(150, 21)
        Me.txtAEEEventPath.TabIndex = 15
        '
        'txtAEEDataPath
        '
        Me.txtAEEDataPath.Location = New System.Drawing.Point(125, 146)
        Me.txtAEEDataPath.Name = "txtAEEDataPath"
        Me.txtAEEDataPath.Size = New System.Drawing.Size(150, 21)
        Me.txtAEEDataPath.TabIndex = 16
        '
        'txtAESDownloads
        '
        Me.txtAESDownloads.Location = New System.Drawing.Point(125, 82)
        Me.txtAESDownloads.Name = "txtAESDownloads"
        Me.txtAESDownloads.Size = New System.Drawing.Size(150, 21)
        Me.txtAESDownloads.TabIndex = 17
        '
        'txtAESDirConScripts
        '
        Me.txtAESDirConScripts.Location = New System.Drawing.Point(125, 178)
        Me.txtAESDirConScripts.Name = "txtAESDirConScripts"
        Me.txtAESDirConScripts.Size = New System.Drawing.Size(150, 21)
        Me.txtAESDirConScripts.TabIndex = 18
        '
        'txtAESEvents
        '
        Me.txtAESEvents.Location = New System.Drawing.Point(125, 146)
        Me.txtAESEvents.Name = "txtAESEvents"
        Me.txtAESEvents.Size = New System.Drawing.Size(150, 21)
        Me.txtAESEvents.TabIndex = 19
        '
        'txtAESPunchData
        '
        Me.txtAESPunchData.Location = New System.Drawing.Point(125, 114)
        Me.txtAESPunchData.Name = "txtAESPunchData"
        Me.txtAESPunchData.Size = New System.Drawing.Size(150, 21)
        Me.txtAESPunchData.TabIndex = 20
        '
        'pnlConfigureAEE
        '
        Me.pnlConfigureAEE.Controls.Add(Me.btnStopAEE)
        Me.pnlConfigureAEE.Controls.Add(Me.txtAEEScriptsPath)
        Me.pnlConfigureAEE.Controls.Add(Me.lblAEEScriptsPath)
        Me.pnlConfigureAEE.Controls.Add(Me.btnConfigureAEEOK)
        Me.pnlConfigureAEE.Controls.Add(Me.btnConfigureAEECancel)
        Me.pnlConfigureAEE.Controls.Add(Me.lblConfigureAEE)
        Me.pnlConfigureAEE.Controls.Add(Me.txtAEEDataPath)
        Me.pnlConfigureAEE.Controls.Add(Me.lblAEEDownloadPath)
        Me.pnlConfigureAEE.Controls.Add(Me.lblAEEEventPath)
        Me.pnlConfigureAEE.Controls.Add(Me.lblAEEDataPath)
        Me.pnlConfigureAEE.Controls.Add(Me.txtAEEDownloadPath)
        Me.pnlConfigureAEE.Controls.Add(Me.txtAEEEventPath)
        Me.pnlConfigureAEE.Location = New System.Drawing.Point(193, 367)
        Me.pnlConfigureAEE.Name = "pnlConfigureAEE"
        Me.pnlConfigureAEE.Size = New System.Drawing.Size(286, 440)
        Me.pnlConfigureAEE.TabIndex = 62
        '
        'btnStopAEE
        '
        Me.btnStopAEE.Location = New System.Drawing.Point(199, 181)
        Me.btnStopAEE.Name = "btnStopAEE"
        Me.btnStopAEE.Size = New System.Drawing.Size(76, 30)
        Me.btnStopAEE.TabIndex = 23
        Me.btnStopAEE.Text = stopEngineText
        Me.btnStopAEE.UseVisualStyleBackColor = True
        '
        'txtAEEScriptsPath
        '
        Me.txtAEEScriptsPath.Location = New System.Drawing.Point(125, 50)
        Me.txtAEEScriptsPath.Name = "txtAEEScriptsPath"
        Me.txtAEEScriptsPath.Size = New System.Drawing.Size(150, 21)
        Me.txtAEEScriptsPath.TabIndex = 22
        '
        'lblAEEScriptsPath
        '
        Me.lblAEEScriptsPath.Location = New System.Drawing.Point(20, 53)
        Me.lblAEEScriptsPath.Name = "lblAEEScriptsPath"
        Me.lblAEEScriptsPath.Size = New System.Drawing.Size(101, 13)
        Me.lblAEEScriptsPath.TabIndex = 21
        Me.lblAEEScriptsPath.Text = "AEE Scripts Path"
        Me.lblAEEScriptsPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnConfigureAEEOK
        '
        Me.btnConfigureAEEOK.Location = New System.Drawing.Point(190, 346)
        Me.btnConfigureAEEOK.Name = "btnConfigureAEEOK"
        Me.btnConfigureAEEOK.Size = New System.Drawing.Size(76, 30)
        Me.btnConfigureAEEOK.TabIndex = 20
        Me.btnConfigureAEEOK.Text = "OK"
        Me.btnConfigureAEEOK.UseVisualStyleBackColor = True
        '
        'btnConfigureAEECancel
        '
        Me.btnConfigureAEECancel.Location = New System.Drawing.Point(20, 346)
        Me.btnConfigureAEECancel.Name = "btnConfigureAEECancel"
        Me.btnConfigureAEECancel.Size = New System.Drawing.Size(76, 30)
        Me.btnConfigureAEECancel.TabIndex = 19
        Me.btnConfigureAEECancel.Text = "Cancel"
        Me.btnConfigureAEECancel.UseVisualStyleBackColor = True
        '
        'lblConfigureAEE
        '
        Me.lblConfigureAEE.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConfigureAEE.Location = New System.Drawing.Point(20, 20)
        Me.lblConfigureAEE.Name = "lblConfigureAEE"
        Me.lblConfigureAEE.Size = New System.Drawing.Size(250, 24)
        Me.lblConfigureAEE.TabIndex = 17
        Me.lblConfigureAEE.Text = "AEE Configuration:"
        Me.lblConfigureAEE.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlConfigureAES
        '
        Me.pnlConfigureAES.Controls.Add(Me.btnConfigurePorts)
        Me.pnlConfigureAES.Controls.Add(Me.btnStopAES)
        Me.pnlConfigureAES.Controls.Add(Me.txtAESModemScripts)
        Me.pnlConfigureAES.Controls.Add(Me.lblAESModemScripts)
        Me.pnlConfigureAES.Controls.Add(Me.btnConfigureAESOK)
        Me.pnlConfigureAES.Controls.Add(Me.btnConfigureAESCancel)
        Me.pnlConfigureAES.Controls.Add(Me.lblConfigureAES)
        Me.pnlConfigureAES.Controls.Add(Me.txtAESDirConScripts)
        Me.pnlConfigureAES.Controls.Add(Me.lblAESDownloads)
        Me.pnlConfigureAES.Controls.Add(Me.txtAESPunchData)
        Me.pnlConfigureAES.Controls.Add(Me.lblAESDirConScripts)
        Me.pnlConfigureAES.Controls.Add(Me.txtAESEvents)
        Me.pnlConfigureAES.Controls.Add(Me.lblAESEvents)
        Me.pnlConfigureAES.Controls.Add(Me.lblAESPunchData)
        Me.pnlConfigureAES.Controls.Add(Me.txtAESDownloads)
        Me.pnlConfigureAES.Location = New System.Drawing.Point(155, 390)
        Me.pnlConfigureAES.Name = "pnlConfigureAES"
        Me.pnlConfigureAES.Size = New System.Drawing.Size(286, 440)
        Me.pnlConfigureAES.TabIndex = 63
        '
        'btnConfigurePorts
        '
        Me.btnConfigurePorts.Location = New System.Drawing.Point(199, 257)
        Me.btnConfigurePorts.Name = "btnConfigurePorts"
        Me.btnConfigurePorts.Size = New System.Drawing.Size(76, 30)
        Me.btnConfigurePorts.TabIndex = 28
        Me.btnConfigurePorts.Text = "Config Ports"
        Me.btnConfigurePorts.UseVisualStyleBackColor = True
        Me.btnConfigurePorts.Visible = False
        '
        'btnStopAES
        '
        Me.btnStopAES.Location = New System.Drawing.Point(199, 213)
        Me.btnStopAES.Name = "btnStopAES"
        Me.btnStopAES.Size = New System.Drawing.Size(76, 30)
        Me.btnStopAES.TabIndex = 27
        Me.btnStopAES.Text = stopEngineText
        Me.btnStopAES.UseVisualStyleBackColor = True
        '
        'txtAESModemScripts
        '
        Me.txtAESModemScripts.Location = New System.Drawing.Point(126, 50)
        Me.txtAESModemScripts.Name = "txtAESModemScripts"
        Me.txtAESModemScripts.Size = New System.Drawing.Size(150, 21)
        Me.txtAESModemScripts.TabIndex = 26
        Me.txtAESModemScripts.Visible = False
        '
        'lblAESModemScripts
        '
        Me.lblAESModemScripts.Location = New System.Drawing.Point(20, 53)
        Me.lblAESModemScripts.Name = "lblAESModemScripts"
        Me.lblAESModemScripts.Size = New System.Drawing.Size(101, 13)
        Me.lblAESModemScripts.TabIndex = 25
        Me.lblAESModemScripts.Text = "AES Modem Scripts"
        Me.lblAESModemScripts.Visible = False
        '
        'btnConfigureAESOK
        '
        Me.btnConfigureAESOK.Location = New System.Drawing.Point(190, 346)
        Me.btnConfigureAESOK.Name = "btnConfigureAESOK"
        Me.btnConfigureAESOK.Size = New System.Drawing.Size(76, 30)
        Me.btnConfigureAESOK.TabIndex = 24
        Me.btnConfigureAESOK.Text = "OK"
        Me.btnConfigureAESOK.UseVisualStyleBackColor = True
        '
        'btnConfigureAESCancel
        '
        Me.btnConfigureAESCancel.Location = New System.Drawing.Point(20, 346)
        Me.btnConfigureAESCancel.Name = "btnConfigureAESCancel"
        Me.btnConfigureAESCancel.Size = New System.Drawing.Size(76, 30)
        Me.btnConfigureAESCancel.TabIndex = 23
        Me.btnConfigureAESCancel.Text = "Cancel"
        Me.btnConfigureAESCancel.UseVisualStyleBackColor = True
        '
        'lblConfigureAES
        '
        Me.lblConfigureAES.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConfigureAES.Location = New System.Drawing.Point(20, 20)
        Me.lblConfigureAES.Name = "lblConfigureAES"
        Me.lblConfigureAES.Size = New System.Drawing.Size(225, 24)
        Me.lblConfigureAES.TabIndex = 21
        Me.lblConfigureAES.Text = "AES Configuration:"
        Me.lblConfigureAES.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTimeclockConnections
        '
        Me.pnlTimeclockConnections.Controls.Add(Me.cbTCSerialSerNum)
        Me.pnlTimeclockConnections.Controls.Add(Me.cbTCEthSerNum)
        Me.pnlTimeclockConnections.Controls.Add(Me.btnTCSerNumRefresh)
        Me.pnlTimeclockConnections.Controls.Add(Me.btnTCPortConfig)
        Me.pnlTimeclockConnections.Controls.Add(Me.btnTCNext)
        Me.pnlTimeclockConnections.Controls.Add(Me.lblTCCommType)
        Me.pnlTimeclockConnections.Controls.Add(Me.btnTCSave)
        Me.pnlTimeclockConnections.Controls.Add(Me.txtTCClockSerial)
        Me.pnlTimeclockConnections.Controls.Add(Me.lblTCClockSerial)
        Me.pnlTimeclockConnections.Controls.Add(Me.btnTCRefresh)
        Me.pnlTimeclockConnections.Controls.Add(Me.txtTCPortNo)
        Me.pnlTimeclockConnections.Controls.Add(Me.cboTCClockName)
        Me.pnlTimeclockConnections.Controls.Add(Me.txtTCPhoneNo)
        Me.pnlTimeclockConnections.Controls.Add(Me.lblTCPortNo)
        Me.pnlTimeclockConnections.Controls.Add(Me.lblTCPhoneNumber)
        Me.pnlTimeclockConnections.Controls.Add(Me.rdoTCEthernet)
        Me.pnlTimeclockConnections.Controls.Add(Me.rdoTCDirect)
        Me.pnlTimeclockConnections.Controls.Add(Me.rdoTCModem)
        Me.pnlTimeclockConnections.Controls.Add(Me.lblTCClockName)
        Me.pnlTimeclockConnections.Controls.Add(Me.btnTCDelete)
        Me.pnlTimeclockConnections.Controls.Add(Me.btnTCChange)
        Me.pnlTimeclockConnections.Controls.Add(Me.btnTCAdd)
        Me.pnlTimeclockConnections.Controls.Add(Me.lblTimeclockConnections)
        Me.pnlTimeclockConnections.Location = New System.Drawing.Point(1051, 115)
        Me.pnlTimeclockConnections.Name = "pnlTimeclockConnections"
        Me.pnlTimeclockConnections.Size = New System.Drawing.Size(432, 520)
        Me.pnlTimeclockConnections.TabIndex = 66
        Me.pnlTimeclockConnections.Visible = False
        '
        'cbTCSerialSerNum
        '
        Me.cbTCSerialSerNum.DropDownHeight = 150
        Me.cbTCSerialSerNum.FormattingEnabled = True
        Me.cbTCSerialSerNum.IntegralHeight = False
        Me.cbTCSerialSerNum.Location = New System.Drawing.Point(136, 246)
        Me.cbTCSerialSerNum.Name = "cbTCSerialSerNum"
        Me.cbTCSerialSerNum.Size = New System.Drawing.Size(95, 21)
        Me.cbTCSerialSerNum.TabIndex = 23
        Me.cbTCSerialSerNum.Visible = False
        '
        'cbTCEthSerNum
        '
        Me.cbTCEthSerNum.DropDownHeight = 150
        Me.cbTCEthSerNum.FormattingEnabled = True
        Me.cbTCEthSerNum.IntegralHeight = False
        Me.cbTCEthSerNum.Location = New System.Drawing.Point(136, 220)
        Me.cbTCEthSerNum.Name = "cbTCEthSerNum"
        Me.cbTCEthSerNum.Size = New System.Drawing.Size(95, 21)
        Me.cbTCEthSerNum.TabIndex = 22
        Me.cbTCEthSerNum.Visible = False
        '
        'btnTCSerNumRefresh
        '
        Me.btnTCSerNumRefresh.Enabled = False
        Me.btnTCSerNumRefresh.Location = New System.Drawing.Point(242, 193)
        Me.btnTCSerNumRefresh.Name = "btnTCSerNumRefresh"
        Me.btnTCSerNumRefresh.Size = New System.Drawing.Size(76, 30)
        Me.btnTCSerNumRefresh.TabIndex = 24
        Me.btnTCSerNumRefresh.Text = "Refresh"
        Me.btnTCSerNumRefresh.UseVisualStyleBackColor = True
        Me.btnTCSerNumRefresh.Visible = False
        '
        'btnTCPortConfig
        '
        Me.btnTCPortConfig.Location = New System.Drawing.Point(340, 248)
        Me.btnTCPortConfig.Name = "btnTCPortConfig"
        Me.btnTCPortConfig.Size = New System.Drawing.Size(75, 23)
        Me.btnTCPortConfig.TabIndex = 21
        Me.btnTCPortConfig.Text = "Configure"
        Me.btnTCPortConfig.UseVisualStyleBackColor = True
        '
        'btnTCNext
        '
        Me.btnTCNext.Location = New System.Drawing.Point(347, 135)
        Me.btnTCNext.Name = "btnTCNext"
        Me.btnTCNext.Size = New System.Drawing.Size(55, 30)
        Me.btnTCNext.TabIndex = 5
        Me.btnTCNext.Text = "Next"
        Me.btnTCNext.UseVisualStyleBackColor = True
        '
        'lblTCCommType
        '
        Me.lblTCCommType.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTCCommType.Location = New System.Drawing.Point(30, 193)
        Me.lblTCCommType.Name = "lblTCCommType"
        Me.lblTCCommType.Size = New System.Drawing.Size(104, 24)
        Me.lblTCCommType.TabIndex = 20
        Me.lblTCCommType.Text = "Connection Type:"
        Me.lblTCCommType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnTCSave
        '
        Me.btnTCSave.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTCSave.Location = New System.Drawing.Point(326, 460)
        Me.btnTCSave.Name = "btnTCSave"
        Me.btnTCSave.Size = New System.Drawing.Size(76, 30)
        Me.btnTCSave.TabIndex = 12
        Me.btnTCSave.Text = "OK"
        Me.btnTCSave.UseVisualStyleBackColor = True
        '
        'txtTCClockSerial
        '
        Me.txtTCClockSerial.Location = New System.Drawing.Point(148, 221)
        Me.txtTCClockSerial.Name = "txtTCClockSerial"
        Me.txtTCClockSerial.Size = New System.Drawing.Size(80, 21)
        Me.txtTCClockSerial.TabIndex = 9
        Me.txtTCClockSerial.Visible = False
        '
        'lblTCClockSerial
        '
        Me.lblTCClockSerial.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTCClockSerial.Location = New System.Drawing.Point(148, 193)
        Me.lblTCClockSerial.Name = "lblTCClockSerial"
        Me.lblTCClockSerial.Size = New System.Drawing.Size(75, 24)
        Me.lblTCClockSerial.TabIndex = 17
        Me.lblTCClockSerial.Text = "Clock Serial"
        Me.lblTCClockSerial.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnTCRefresh
        '
        Me.btnTCRefresh.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTCRefresh.Location = New System.Drawing.Point(30, 460)
        Me.btnTCRefresh.Name = "btnTCRefresh"
        Me.btnTCRefresh.Size = New System.Drawing.Size(76, 30)
        Me.btnTCRefresh.TabIndex = 13
        Me.btnTCRefresh.Text = "Cancel"
        Me.btnTCRefresh.UseVisualStyleBackColor = True
        '
        'txtTCPortNo
        '
        Me.txtTCPortNo.Location = New System.Drawing.Point(242, 247)
        Me.txtTCPortNo.Name = "txtTCPortNo"
        Me.txtTCPortNo.Size = New System.Drawing.Size(75, 21)
        Me.txtTCPortNo.TabIndex = 11
        '
        'cboTCClockName
        '
        Me.cboTCClockName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboTCClockName.FormattingEnabled = True
        Me.cboTCClockName.Location = New System.Drawing.Point(165, 139)
        Me.cboTCClockName.MaxLength = 100
        Me.cboTCClockName.Name = "cboTCClockName"
        Me.cboTCClockName.Size = New System.Drawing.Size(165, 21)
        Me.cboTCClockName.Sorted = True
        Me.cboTCClockName.TabIndex = 4
        '
        'txtTCPhoneNo
        '
        Me.txtTCPhoneNo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTCPhoneNo.Location = New System.Drawing.Point(242, 221)
        Me.txtTCPhoneNo.Name = "txtTCPhoneNo"
        Me.txtTCPhoneNo.Size = New System.Drawing.Size(75, 21)
        Me.txtTCPhoneNo.TabIndex = 10
        '
        'lblTCPortNo
        '
        Me.lblTCPortNo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTCPortNo.Location = New System.Drawing.Point(242, 294)
        Me.lblTCPortNo.Name = "lblTCPortNo"
        Me.lblTCPortNo.Size = New System.Drawing.Size(100, 24)
        Me.lblTCPortNo.TabIndex = 10
        Me.lblTCPortNo.Text = "Port"
        Me.lblTCPortNo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTCPhoneNumber
        '
        Me.lblTCPhoneNumber.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTCPhoneNumber.Location = New System.Drawing.Point(242, 193)
        Me.lblTCPhoneNumber.Name = "lblTCPhoneNumber"
        Me.lblTCPhoneNumber.Size = New System.Drawing.Size(100, 24)
        Me.lblTCPhoneNumber.TabIndex = 9
        Me.lblTCPhoneNumber.Text = "Phone"
        Me.lblTCPhoneNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoTCEthernet
        '
        Me.rdoTCEthernet.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoTCEthernet.Location = New System.Drawing.Point(30, 220)
        Me.rdoTCEthernet.Name = "rdoTCEthernet"
        Me.rdoTCEthernet.Size = New System.Drawing.Size(90, 24)
        Me.rdoTCEthernet.TabIndex = 6
        Me.rdoTCEthernet.TabStop = True
        Me.rdoTCEthernet.Text = "Ethernet"
        Me.rdoTCEthernet.UseVisualStyleBackColor = True
        '
        'rdoTCDirect
        '
        Me.rdoTCDirect.AutoSize = True
        Me.rdoTCDirect.Location = New System.Drawing.Point(30, 250)
        Me.rdoTCDirect.Name = "rdoTCDirect"
        Me.rdoTCDirect.Size = New System.Drawing.Size(53, 17)
        Me.rdoTCDirect.TabIndex = 8
        Me.rdoTCDirect.TabStop = True
        Me.rdoTCDirect.Text = "Direct"
        Me.rdoTCDirect.UseVisualStyleBackColor = True
        '
        'rdoTCModem
        '
        Me.rdoTCModem.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoTCModem.Location = New System.Drawing.Point(30, 280)
        Me.rdoTCModem.Name = "rdoTCModem"
        Me.rdoTCModem.Size = New System.Drawing.Size(90, 24)
        Me.rdoTCModem.TabIndex = 7
        Me.rdoTCModem.TabStop = True
        Me.rdoTCModem.Text = "Modem"
        Me.rdoTCModem.UseVisualStyleBackColor = True
        Me.rdoTCModem.Visible = False
        '
        'lblTCClockName
        '
        Me.lblTCClockName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTCClockName.Location = New System.Drawing.Point(30, 139)
        Me.lblTCClockName.Name = "lblTCClockName"
        Me.lblTCClockName.Size = New System.Drawing.Size(129, 24)
        Me.lblTCClockName.TabIndex = 4
        Me.lblTCClockName.Text = "Enter/Select Clock Name"
        Me.lblTCClockName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnTCDelete
        '
        Me.btnTCDelete.Location = New System.Drawing.Point(242, 85)
        Me.btnTCDelete.Name = "btnTCDelete"
        Me.btnTCDelete.Size = New System.Drawing.Size(76, 30)
        Me.btnTCDelete.TabIndex = 3
        Me.btnTCDelete.Text = "Delete"
        Me.btnTCDelete.UseVisualStyleBackColor = True
        '
        'btnTCChange
        '
        Me.btnTCChange.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTCChange.Location = New System.Drawing.Point(136, 85)
        Me.btnTCChange.Name = "btnTCChange"
        Me.btnTCChange.Size = New System.Drawing.Size(76, 30)
        Me.btnTCChange.TabIndex = 2
        Me.btnTCChange.Text = "Change"
        Me.btnTCChange.UseVisualStyleBackColor = True
        '
        'btnTCAdd
        '
        Me.btnTCAdd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTCAdd.Location = New System.Drawing.Point(30, 85)
        Me.btnTCAdd.Name = "btnTCAdd"
        Me.btnTCAdd.Size = New System.Drawing.Size(76, 30)
        Me.btnTCAdd.TabIndex = 1
        Me.btnTCAdd.Text = "Add"
        Me.btnTCAdd.UseVisualStyleBackColor = True
        '
        'lblTimeclockConnections
        '
        Me.lblTimeclockConnections.Font = New System.Drawing.Font("Trebuchet MS", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTimeclockConnections.Location = New System.Drawing.Point(20, 30)
        Me.lblTimeclockConnections.Name = "lblTimeclockConnections"
        Me.lblTimeclockConnections.Size = New System.Drawing.Size(280, 28)
        Me.lblTimeclockConnections.TabIndex = 0
        Me.lblTimeclockConnections.Text = "Timeclock Connections"
        Me.lblTimeclockConnections.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTimeclockSetup
        '
        Me.pnlTimeclockSetup.Controls.Add(Me.pnlTSWorkArea)
        Me.pnlTimeclockSetup.Controls.Add(Me.cboTSClockName)
        Me.pnlTimeclockSetup.Controls.Add(Me.lblTSClockID)
        Me.pnlTimeclockSetup.Controls.Add(Me.lblTimeclockSetup)
        Me.pnlTimeclockSetup.Location = New System.Drawing.Point(59, 454)
        Me.pnlTimeclockSetup.Name = "pnlTimeclockSetup"
        Me.pnlTimeclockSetup.Size = New System.Drawing.Size(432, 610)
        Me.pnlTimeclockSetup.TabIndex = 67
        '
        'pnlTSWorkArea
        '
        Me.pnlTSWorkArea.Location = New System.Drawing.Point(146, 124)
        Me.pnlTSWorkArea.Name = "pnlTSWorkArea"
        Me.pnlTSWorkArea.Size = New System.Drawing.Size(286, 440)
        Me.pnlTSWorkArea.TabIndex = 5
        '
        'cboTSClockName
        '
        Me.cboTSClockName.FormattingEnabled = True
        Me.cboTSClockName.Location = New System.Drawing.Point(131, 87)
        Me.cboTSClockName.Name = "cboTSClockName"
        Me.cboTSClockName.Size = New System.Drawing.Size(121, 21)
        Me.cboTSClockName.Sorted = True
        Me.cboTSClockName.TabIndex = 2
        '
        'lblTSClockID
        '
        Me.lblTSClockID.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTSClockID.Location = New System.Drawing.Point(20, 84)
        Me.lblTSClockID.Name = "lblTSClockID"
        Me.lblTSClockID.Size = New System.Drawing.Size(93, 24)
        Me.lblTSClockID.TabIndex = 1
        Me.lblTSClockID.Text = "Select Timeclock"
        Me.lblTSClockID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTimeclockSetup
        '
        Me.lblTimeclockSetup.Font = New System.Drawing.Font("Trebuchet MS", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTimeclockSetup.Location = New System.Drawing.Point(20, 30)
        Me.lblTimeclockSetup.Name = "lblTimeclockSetup"
        Me.lblTimeclockSetup.Size = New System.Drawing.Size(220, 28)
        Me.lblTimeclockSetup.TabIndex = 0
        Me.lblTimeclockSetup.Text = "Timeclock Setup"
        Me.lblTimeclockSetup.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlSubMenu
        '
        Me.pnlSubMenu.Controls.Add(Me.btnUpdateClock)
        Me.pnlSubMenu.Controls.Add(Me.btnBackupSettings)
        Me.pnlSubMenu.Location = New System.Drawing.Point(549, 491)
        Me.pnlSubMenu.Name = "pnlSubMenu"
        Me.pnlSubMenu.Size = New System.Drawing.Size(146, 440)
        Me.pnlSubMenu.TabIndex = 4
        '
        'btnUpdateClock
        '
        Me.btnUpdateClock.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUpdateClock.Location = New System.Drawing.Point(17, 352)
        Me.btnUpdateClock.Name = "btnUpdateClock"
        Me.btnUpdateClock.Size = New System.Drawing.Size(111, 30)
        Me.btnUpdateClock.TabIndex = 0
        Me.btnUpdateClock.Text = "Update Clock"
        Me.btnUpdateClock.UseVisualStyleBackColor = True
        '
        'btnBackupSettings
        '
        Me.btnBackupSettings.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBackupSettings.Location = New System.Drawing.Point(17, 352)
        Me.btnBackupSettings.Name = "btnBackupSettings"
        Me.btnBackupSettings.Size = New System.Drawing.Size(111, 30)
        Me.btnBackupSettings.TabIndex = 0
        Me.btnBackupSettings.Text = "Backup settings"
        Me.btnBackupSettings.UseVisualStyleBackColor = True
        '
        'pnlAdvancedSettings
        '
        Me.pnlAdvancedSettings.Controls.Add(Me.PictureBox1)
        Me.pnlAdvancedSettings.Controls.Add(Me.pbarUpdateTimeclocks)
        Me.pnlAdvancedSettings.Controls.Add(Me.lblUpdateTCProgBar)
        Me.pnlAdvancedSettings.Controls.Add(Me.btnUpdateTCEnrollments)
        Me.pnlAdvancedSettings.Controls.Add(Me.pnlASWorkArea)
        Me.pnlAdvancedSettings.Controls.Add(Me.cboASClockName)
        Me.pnlAdvancedSettings.Controls.Add(Me.lblASClockName)
        Me.pnlAdvancedSettings.Controls.Add(Me.lblAdvancedSettings)
        Me.pnlAdvancedSettings.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlAdvancedSettings.Location = New System.Drawing.Point(47, 464)
        Me.pnlAdvancedSettings.Name = "pnlAdvancedSettings"
        Me.pnlAdvancedSettings.Size = New System.Drawing.Size(432, 520)
        Me.pnlAdvancedSettings.TabIndex = 68
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Black
        Me.PictureBox1.Location = New System.Drawing.Point(385, 100)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(51, 50)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 91
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.Visible = False
        '
        'pbarUpdateTimeclocks
        '
        Me.pbarUpdateTimeclocks.Location = New System.Drawing.Point(10, 100)
        Me.pbarUpdateTimeclocks.Name = "pbarUpdateTimeclocks"
        Me.pbarUpdateTimeclocks.Size = New System.Drawing.Size(180, 18)
        Me.pbarUpdateTimeclocks.TabIndex = 77
        Me.pbarUpdateTimeclocks.Visible = False
        '
        'pnlASWorkArea
        '
        Me.pnlASWorkArea.Controls.Add(Me.btnASWorkNext)
        Me.pnlASWorkArea.Controls.Add(Me.cboASWorkClockName)
        Me.pnlASWorkArea.Controls.Add(Me.lblASWorkClockName)
        Me.pnlASWorkArea.Location = New System.Drawing.Point(566, 191)
        Me.pnlASWorkArea.Name = "pnlASWorkArea"
        Me.pnlASWorkArea.Size = New System.Drawing.Size(286, 564)
        Me.pnlASWorkArea.TabIndex = 9
        '
        'btnASWorkNext
        '
        Me.btnASWorkNext.Location = New System.Drawing.Point(227, 20)
        Me.btnASWorkNext.Name = "btnASWorkNext"
        Me.btnASWorkNext.Size = New System.Drawing.Size(45, 21)
        Me.btnASWorkNext.TabIndex = 10
        Me.btnASWorkNext.Text = "Next"
        Me.btnASWorkNext.UseVisualStyleBackColor = True
        '
        'cboASWorkClockName
        '
        Me.cboASWorkClockName.FormattingEnabled = True
        Me.cboASWorkClockName.Location = New System.Drawing.Point(107, 20)
        Me.cboASWorkClockName.Name = "cboASWorkClockName"
        Me.cboASWorkClockName.Size = New System.Drawing.Size(112, 21)
        Me.cboASWorkClockName.Sorted = True
        Me.cboASWorkClockName.TabIndex = 10
        '
        'lblASWorkClockName
        '
        Me.lblASWorkClockName.Location = New System.Drawing.Point(20, 20)
        Me.lblASWorkClockName.Name = "lblASWorkClockName"
        Me.lblASWorkClockName.Size = New System.Drawing.Size(106, 24)
        Me.lblASWorkClockName.TabIndex = 9
        Me.lblASWorkClockName.Text = "Select Timeclock"
        Me.lblASWorkClockName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboASClockName
        '
        Me.cboASClockName.FormattingEnabled = True
        Me.cboASClockName.Location = New System.Drawing.Point(131, 87)
        Me.cboASClockName.Name = "cboASClockName"
        Me.cboASClockName.Size = New System.Drawing.Size(121, 21)
        Me.cboASClockName.Sorted = True
        Me.cboASClockName.TabIndex = 8
        '
        'lblASClockName
        '
        Me.lblASClockName.Location = New System.Drawing.Point(20, 84)
        Me.lblASClockName.Name = "lblASClockName"
        Me.lblASClockName.Size = New System.Drawing.Size(93, 24)
        Me.lblASClockName.TabIndex = 7
        Me.lblASClockName.Text = "Select Timeclock"
        Me.lblASClockName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAdvancedSettings
        '
        Me.lblAdvancedSettings.Font = New System.Drawing.Font("Trebuchet MS", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdvancedSettings.Location = New System.Drawing.Point(20, 30)
        Me.lblAdvancedSettings.Name = "lblAdvancedSettings"
        Me.lblAdvancedSettings.Size = New System.Drawing.Size(313, 28)
        Me.lblAdvancedSettings.TabIndex = 0
        Me.lblAdvancedSettings.Text = "Advanced Settings"
        Me.lblAdvancedSettings.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboLanguage
        '
        Me.cboLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLanguage.FormattingEnabled = True
        Me.cboLanguage.Items.AddRange(New Object() {"English", "French", "Spanish"})
        Me.cboLanguage.Location = New System.Drawing.Point(19, 410)
        Me.cboLanguage.Name = "cboLanguage"
        Me.cboLanguage.Size = New System.Drawing.Size(205, 21)
        Me.cboLanguage.TabIndex = 14
        '
        'pnlPassword
        '
        Me.pnlPassword.Controls.Add(Me.btnPasswordOK)
        Me.pnlPassword.Controls.Add(Me.btnPasswordCancel)
        Me.pnlPassword.Location = New System.Drawing.Point(57, 461)
        Me.pnlPassword.Name = "pnlPassword"
        Me.pnlPassword.Size = New System.Drawing.Size(286, 440)
        Me.pnlPassword.TabIndex = 74
        '
        'btnPasswordOK
        '
        Me.btnPasswordOK.Location = New System.Drawing.Point(190, 346)
        Me.btnPasswordOK.Name = "btnPasswordOK"
        Me.btnPasswordOK.Size = New System.Drawing.Size(76, 30)
        Me.btnPasswordOK.TabIndex = 2
        Me.btnPasswordOK.Text = "OK"
        Me.btnPasswordOK.UseVisualStyleBackColor = True
        '
        'btnPasswordCancel
        '
        Me.btnPasswordCancel.Location = New System.Drawing.Point(20, 346)
        Me.btnPasswordCancel.Name = "btnPasswordCancel"
        Me.btnPasswordCancel.Size = New System.Drawing.Size(76, 30)
        Me.btnPasswordCancel.TabIndex = 1
        Me.btnPasswordCancel.Text = "Cancel"
        Me.btnPasswordCancel.UseVisualStyleBackColor = True
        '
        'pnlBasicSetup
        '
        Me.pnlBasicSetup.Controls.Add(Me.chkboxHostSearch)
        Me.pnlBasicSetup.Controls.Add(Me.pnlListClocks)
        Me.pnlBasicSetup.Controls.Add(Me.chkboxUpdateHostName)
        Me.pnlBasicSetup.Controls.Add(Me.lblLanguage)
        Me.pnlBasicSetup.Controls.Add(Me.cboLanguage)
        Me.pnlBasicSetup.Controls.Add(Me.rdoNotUpdateTime)
        Me.pnlBasicSetup.Controls.Add(Me.rdoUpdateClockTime)
        Me.pnlBasicSetup.Controls.Add(Me.txtNewPassword)
        Me.pnlBasicSetup.Controls.Add(Me.lblNewPassword)
        Me.pnlBasicSetup.Controls.Add(Me.lblPassword)
        Me.pnlBasicSetup.Controls.Add(Me.cboTimeZone)
        Me.pnlBasicSetup.Controls.Add(Me.lblDSTSelect)
        Me.pnlBasicSetup.Controls.Add(Me.pnlGPTime)
        Me.pnlBasicSetup.Controls.Add(Me.pnlGPDate)
        Me.pnlBasicSetup.Controls.Add(Me.lblTimeFormat)
        Me.pnlBasicSetup.Controls.Add(Me.lblDateFormat)
        Me.pnlBasicSetup.Location = New System.Drawing.Point(357, 54)
        Me.pnlBasicSetup.Name = "pnlBasicSetup"
        Me.pnlBasicSetup.Size = New System.Drawing.Size(286, 440)
        Me.pnlBasicSetup.TabIndex = 69
        '
        'chkboxHostSearch
        '
        Me.chkboxHostSearch.AutoSize = True
        Me.chkboxHostSearch.Location = New System.Drawing.Point(19, 364)
        Me.chkboxHostSearch.Name = "chkboxHostSearch"
        Me.chkboxHostSearch.Size = New System.Drawing.Size(147, 17)
        Me.chkboxHostSearch.TabIndex = 15
        Me.chkboxHostSearch.Text = "Enable Clock Host Search"
        Me.chkboxHostSearch.UseVisualStyleBackColor = True
        '
        'chkboxUpdateHostName
        '
        Me.chkboxUpdateHostName.AutoSize = True
        Me.chkboxUpdateHostName.Location = New System.Drawing.Point(19, 334)
        Me.chkboxUpdateHostName.Name = "chkboxUpdateHostName"
        Me.chkboxUpdateHostName.Size = New System.Drawing.Size(224, 17)
        Me.chkboxUpdateHostName.TabIndex = 14
        Me.chkboxUpdateHostName.Text = "Update Hostname (Requires Clock Reset)"
        Me.chkboxUpdateHostName.UseVisualStyleBackColor = True
        '
        'lblLanguage
        '
        Me.lblLanguage.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLanguage.Location = New System.Drawing.Point(19, 385)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(229, 23)
        Me.lblLanguage.TabIndex = 15
        Me.lblLanguage.Text = "Timeclock Language"
        Me.lblLanguage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLanguage.Visible = False
        '
        'rdoNotUpdateTime
        '
        Me.rdoNotUpdateTime.AutoSize = True
        Me.rdoNotUpdateTime.Checked = True
        Me.rdoNotUpdateTime.Location = New System.Drawing.Point(136, 303)
        Me.rdoNotUpdateTime.Name = "rdoNotUpdateTime"
        Me.rdoNotUpdateTime.Size = New System.Drawing.Size(121, 17)
        Me.rdoNotUpdateTime.TabIndex = 13
        Me.rdoNotUpdateTime.TabStop = True
        Me.rdoNotUpdateTime.Text = "Do Not Update Time"
        Me.rdoNotUpdateTime.UseVisualStyleBackColor = True
        '
        'rdoUpdateClockTime
        '
        Me.rdoUpdateClockTime.AutoSize = True
        Me.rdoUpdateClockTime.Location = New System.Drawing.Point(19, 303)
        Me.rdoUpdateClockTime.Name = "rdoUpdateClockTime"
        Me.rdoUpdateClockTime.Size = New System.Drawing.Size(113, 17)
        Me.rdoUpdateClockTime.TabIndex = 12
        Me.rdoUpdateClockTime.Text = "Update Clock Time"
        Me.rdoUpdateClockTime.UseVisualStyleBackColor = True
        '
        'txtNewPassword
        '
        Me.txtNewPassword.Location = New System.Drawing.Point(125, 45)
        Me.txtNewPassword.Name = "txtNewPassword"
        Me.txtNewPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtNewPassword.Size = New System.Drawing.Size(100, 21)
        Me.txtNewPassword.TabIndex = 11
        '
        'lblNewPassword
        '
        Me.lblNewPassword.Location = New System.Drawing.Point(19, 48)
        Me.lblNewPassword.Name = "lblNewPassword"
        Me.lblNewPassword.Size = New System.Drawing.Size(101, 13)
        Me.lblNewPassword.TabIndex = 10
        Me.lblNewPassword.Text = "Password:"
        '
        'lblPassword
        '
        Me.lblPassword.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPassword.Location = New System.Drawing.Point(19, 12)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(250, 24)
        Me.lblPassword.TabIndex = 9
        Me.lblPassword.Text = "Timeclock Password: (4 - 7 Digits)"
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboTimeZone
        '
        Me.cboTimeZone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTimeZone.FormattingEnabled = True
        Me.cboTimeZone.Location = New System.Drawing.Point(19, 273)
        Me.cboTimeZone.Name = "cboTimeZone"
        Me.cboTimeZone.Size = New System.Drawing.Size(205, 21)
        Me.cboTimeZone.TabIndex = 8
        '
        'lblDSTSelect
        '
        Me.lblDSTSelect.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDSTSelect.Location = New System.Drawing.Point(19, 242)
        Me.lblDSTSelect.Name = "lblDSTSelect"
        Me.lblDSTSelect.Size = New System.Drawing.Size(229, 23)
        Me.lblDSTSelect.TabIndex = 6
        Me.lblDSTSelect.Text = "Daylight Savings Setting / Time Zone:"
        Me.lblDSTSelect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlGPTime
        '
        Me.pnlGPTime.Controls.Add(Me.rdoTimeFormat24)
        Me.pnlGPTime.Controls.Add(Me.rdoTimeFormat12)
        Me.pnlGPTime.Location = New System.Drawing.Point(-1, 190)
        Me.pnlGPTime.Name = "pnlGPTime"
        Me.pnlGPTime.Size = New System.Drawing.Size(286, 48)
        Me.pnlGPTime.TabIndex = 5
        '
        'pnlGPDate
        '
        Me.pnlGPDate.Controls.Add(Me.rdoUSFormat)
        Me.pnlGPDate.Controls.Add(Me.rdoEuropeanFormat)
        Me.pnlGPDate.Location = New System.Drawing.Point(-1, 106)
        Me.pnlGPDate.Name = "pnlGPDate"
        Me.pnlGPDate.Size = New System.Drawing.Size(286, 48)
        Me.pnlGPDate.TabIndex = 4
        '
        'pnlTransfers
        '
        Me.pnlTransfers.Controls.Add(Me.lblTransferFieldLen)
        Me.pnlTransfers.Controls.Add(Me.lblTransferType)
        Me.pnlTransfers.Controls.Add(Me.lblTransfers)
        Me.pnlTransfers.Controls.Add(Me.pnlTransferType)
        Me.pnlTransfers.Controls.Add(Me.pnlGPTransfers)
        Me.pnlTransfers.Location = New System.Drawing.Point(143, 401)
        Me.pnlTransfers.Name = "pnlTransfers"
        Me.pnlTransfers.Size = New System.Drawing.Size(286, 440)
        Me.pnlTransfers.TabIndex = 70
        '
        'lblTransferFieldLen
        '
        Me.lblTransferFieldLen.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTransferFieldLen.Location = New System.Drawing.Point(165, 127)
        Me.lblTransferFieldLen.Name = "lblTransferFieldLen"
        Me.lblTransferFieldLen.Size = New System.Drawing.Size(100, 20)
        Me.lblTransferFieldLen.TabIndex = 5
        Me.lblTransferFieldLen.Text = "Field Length:"
        '
        'lblTransferType
        '
        Me.lblTransferType.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblTransferType.Location = New System.Drawing.Point(20, 127)
        Me.lblTransferType.Name = "lblTransferType"
        Me.lblTransferType.Size = New System.Drawing.Size(100, 20)
        Me.lblTransferType.TabIndex = 4
        Me.lblTransferType.Text = "Transfer Type:"
        '
        'pnlLunchKey
        '
        Me.pnlLunchKey.Controls.Add(Me.lblLunchKey)
        Me.pnlLunchKey.Controls.Add(Me.rdoLunchKeyDisable)
        Me.pnlLunchKey.Controls.Add(Me.rdoLunchKeyEnable)
        Me.pnlLunchKey.Location = New System.Drawing.Point(324, 77)
        Me.pnlLunchKey.Name = "pnlLunchKey"
        Me.pnlLunchKey.Size = New System.Drawing.Size(286, 440)
        Me.pnlLunchKey.TabIndex = 71
        '
        'pnlLastPunch
        '
        Me.pnlLastPunch.Controls.Add(Me.pnlPinEntry)
        Me.pnlLastPunch.Controls.Add(Me.Label3)
        Me.pnlLastPunch.Controls.Add(Me.nudRepunchInterval)
        Me.pnlLastPunch.Controls.Add(Me.lblSeconds)
        Me.pnlLastPunch.Controls.Add(Me.lblRepunchInterval)
        Me.pnlLastPunch.Controls.Add(Me.rdoLastPunchDisable)
        Me.pnlLastPunch.Controls.Add(Me.rdoLastPunchEnable)
        Me.pnlLastPunch.Controls.Add(Me.lblLastPunch)
        Me.pnlLastPunch.Location = New System.Drawing.Point(219, 347)
        Me.pnlLastPunch.Name = "pnlLastPunch"
        Me.pnlLastPunch.Size = New System.Drawing.Size(286, 440)
        Me.pnlLastPunch.TabIndex = 72
        '
        'pnlPinEntry
        '
        Me.pnlPinEntry.Controls.Add(Me.rdoDisablePinEntry)
        Me.pnlPinEntry.Controls.Add(Me.rdoEnablePinEntry)
        Me.pnlPinEntry.Controls.Add(Me.lblAllowPinEntry)
        Me.pnlPinEntry.Location = New System.Drawing.Point(20, 127)
        Me.pnlPinEntry.Name = "pnlPinEntry"
        Me.pnlPinEntry.Size = New System.Drawing.Size(246, 78)
        Me.pnlPinEntry.TabIndex = 9
        '
        'rdoDisablePinEntry
        '
        Me.rdoDisablePinEntry.AutoSize = True
        Me.rdoDisablePinEntry.Location = New System.Drawing.Point(0, 61)
        Me.rdoDisablePinEntry.Name = "rdoDisablePinEntry"
        Me.rdoDisablePinEntry.Size = New System.Drawing.Size(59, 17)
        Me.rdoDisablePinEntry.TabIndex = 10
        Me.rdoDisablePinEntry.TabStop = True
        Me.rdoDisablePinEntry.Text = "Disable"
        Me.rdoDisablePinEntry.UseVisualStyleBackColor = True
        '
        'rdoEnablePinEntry
        '
        Me.rdoEnablePinEntry.AutoSize = True
        Me.rdoEnablePinEntry.Location = New System.Drawing.Point(0, 33)
        Me.rdoEnablePinEntry.Name = "rdoEnablePinEntry"
        Me.rdoEnablePinEntry.Size = New System.Drawing.Size(57, 17)
        Me.rdoEnablePinEntry.TabIndex = 9
        Me.rdoEnablePinEntry.TabStop = True
        Me.rdoEnablePinEntry.Text = "Enable"
        Me.rdoEnablePinEntry.UseVisualStyleBackColor = True
        '
        'lblAllowPinEntry
        '
        Me.lblAllowPinEntry.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAllowPinEntry.Location = New System.Drawing.Point(0, 0)
        Me.lblAllowPinEntry.Name = "lblAllowPinEntry"
        Me.lblAllowPinEntry.Size = New System.Drawing.Size(104, 24)
        Me.lblAllowPinEntry.TabIndex = 8
        Me.lblAllowPinEntry.Text = "Allow Pin Entry:"
        Me.lblAllowPinEntry.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(20, 270)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(104, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Allow Repunch after"
        '
        'nudRepunchInterval
        '
        Me.nudRepunchInterval.Location = New System.Drawing.Point(128, 269)
        Me.nudRepunchInterval.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.nudRepunchInterval.Name = "nudRepunchInterval"
        Me.nudRepunchInterval.Size = New System.Drawing.Size(39, 21)
        Me.nudRepunchInterval.TabIndex = 6
        '
        'lblSeconds
        '
        Me.lblSeconds.AutoSize = True
        Me.lblSeconds.Location = New System.Drawing.Point(169, 270)
        Me.lblSeconds.Name = "lblSeconds"
        Me.lblSeconds.Size = New System.Drawing.Size(52, 13)
        Me.lblSeconds.TabIndex = 5
        Me.lblSeconds.Text = "Minute(s)"
        '
        'lblRepunchInterval
        '
        Me.lblRepunchInterval.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRepunchInterval.Location = New System.Drawing.Point(20, 233)
        Me.lblRepunchInterval.Name = "lblRepunchInterval"
        Me.lblRepunchInterval.Size = New System.Drawing.Size(196, 24)
        Me.lblRepunchInterval.TabIndex = 3
        Me.lblRepunchInterval.Text = "Repunch Interval: (0-99 Minutes)"
        Me.lblRepunchInterval.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rdoLastPunchDisable
        '
        Me.rdoLastPunchDisable.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoLastPunchDisable.Location = New System.Drawing.Point(20, 81)
        Me.rdoLastPunchDisable.Name = "rdoLastPunchDisable"
        Me.rdoLastPunchDisable.Size = New System.Drawing.Size(104, 18)
        Me.rdoLastPunchDisable.TabIndex = 2
        Me.rdoLastPunchDisable.TabStop = True
        Me.rdoLastPunchDisable.Text = "Disable"
        Me.rdoLastPunchDisable.UseVisualStyleBackColor = True
        '
        'rdoLastPunchEnable
        '
        Me.rdoLastPunchEnable.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoLastPunchEnable.Location = New System.Drawing.Point(20, 53)
        Me.rdoLastPunchEnable.Name = "rdoLastPunchEnable"
        Me.rdoLastPunchEnable.Size = New System.Drawing.Size(104, 18)
        Me.rdoLastPunchEnable.TabIndex = 1
        Me.rdoLastPunchEnable.TabStop = True
        Me.rdoLastPunchEnable.Text = "Enable"
        Me.rdoLastPunchEnable.UseVisualStyleBackColor = True
        '
        'lblLastPunch
        '
        Me.lblLastPunch.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLastPunch.Location = New System.Drawing.Point(20, 20)
        Me.lblLastPunch.Name = "lblLastPunch"
        Me.lblLastPunch.Size = New System.Drawing.Size(130, 24)
        Me.lblLastPunch.TabIndex = 0
        Me.lblLastPunch.Text = "Last Punch Key:"
        Me.lblLastPunch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlConfigureEnrollment
        '
        Me.pnlConfigureEnrollment.Controls.Add(Me.rdoEnrollTwoFinger)
        Me.pnlConfigureEnrollment.Controls.Add(Me.btnEnrollmentOK)
        Me.pnlConfigureEnrollment.Controls.Add(Me.rdoEnrollNoFinger)
        Me.pnlConfigureEnrollment.Controls.Add(Me.rdoEnrollOneFinger)
        Me.pnlConfigureEnrollment.Controls.Add(Me.lblEnrollment)
        Me.pnlConfigureEnrollment.Location = New System.Drawing.Point(257, 325)
        Me.pnlConfigureEnrollment.Name = "pnlConfigureEnrollment"
        Me.pnlConfigureEnrollment.Size = New System.Drawing.Size(286, 440)
        Me.pnlConfigureEnrollment.TabIndex = 75
        '
        'rdoEnrollTwoFinger
        '
        Me.rdoEnrollTwoFinger.AutoSize = True
        Me.rdoEnrollTwoFinger.Location = New System.Drawing.Point(20, 95)
        Me.rdoEnrollTwoFinger.Name = "rdoEnrollTwoFinger"
        Me.rdoEnrollTwoFinger.Size = New System.Drawing.Size(135, 17)
        Me.rdoEnrollTwoFinger.TabIndex = 3
        Me.rdoEnrollTwoFinger.TabStop = True
        Me.rdoEnrollTwoFinger.Text = "Enroll with Two Fingers"
        Me.rdoEnrollTwoFinger.UseVisualStyleBackColor = True
        '
        'btnEnrollmentOK
        '
        Me.btnEnrollmentOK.Location = New System.Drawing.Point(190, 346)
        Me.btnEnrollmentOK.Name = "btnEnrollmentOK"
        Me.btnEnrollmentOK.Size = New System.Drawing.Size(76, 30)
        Me.btnEnrollmentOK.TabIndex = 75
        Me.btnEnrollmentOK.Text = "OK"
        Me.btnEnrollmentOK.UseVisualStyleBackColor = True
        '
        'rdoEnrollNoFinger
        '
        Me.rdoEnrollNoFinger.AutoSize = True
        Me.rdoEnrollNoFinger.Location = New System.Drawing.Point(20, 45)
        Me.rdoEnrollNoFinger.Name = "rdoEnrollNoFinger"
        Me.rdoEnrollNoFinger.Size = New System.Drawing.Size(112, 17)
        Me.rdoEnrollNoFinger.TabIndex = 1
        Me.rdoEnrollNoFinger.TabStop = True
        Me.rdoEnrollNoFinger.Text = "Disable Enrollment"
        Me.rdoEnrollNoFinger.UseVisualStyleBackColor = True
        '
        'rdoEnrollOneFinger
        '
        Me.rdoEnrollOneFinger.AutoSize = True
        Me.rdoEnrollOneFinger.Location = New System.Drawing.Point(20, 70)
        Me.rdoEnrollOneFinger.Name = "rdoEnrollOneFinger"
        Me.rdoEnrollOneFinger.Size = New System.Drawing.Size(130, 17)
        Me.rdoEnrollOneFinger.TabIndex = 2
        Me.rdoEnrollOneFinger.TabStop = True
        Me.rdoEnrollOneFinger.Text = "Enroll with One Finger"
        Me.rdoEnrollOneFinger.UseVisualStyleBackColor = True
        '
        'lblEnrollment
        '
        Me.lblEnrollment.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEnrollment.Location = New System.Drawing.Point(20, 20)
        Me.lblEnrollment.Name = "lblEnrollment"
        Me.lblEnrollment.Size = New System.Drawing.Size(130, 24)
        Me.lblEnrollment.TabIndex = 0
        Me.lblEnrollment.Text = "Enrollment options:"
        Me.lblEnrollment.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Button1
        '
        Me.Button1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Button1.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
        Me.Button1.Location = New System.Drawing.Point(560, 0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(28, 38)
        Me.Button1.TabIndex = 73
        Me.Button1.UseVisualStyleBackColor = True
        '
        'pnlConfigurePorts
        '
        Me.pnlConfigurePorts.Controls.Add(Me.btnConfigurePortsCancel)
        Me.pnlConfigurePorts.Controls.Add(Me.lblAESPorts)
        Me.pnlConfigurePorts.Controls.Add(Me.btnConfigurePortsOK)
        Me.pnlConfigurePorts.Controls.Add(Me.pnlPorts)
        Me.pnlConfigurePorts.Controls.Add(Me.lblConfigurePorts)
        Me.pnlConfigurePorts.Location = New System.Drawing.Point(701, 171)
        Me.pnlConfigurePorts.Name = "pnlConfigurePorts"
        Me.pnlConfigurePorts.Size = New System.Drawing.Size(286, 440)
        Me.pnlConfigurePorts.TabIndex = 76
        '
        'btnConfigurePortsCancel
        '
        Me.btnConfigurePortsCancel.Location = New System.Drawing.Point(20, 346)
        Me.btnConfigurePortsCancel.Name = "btnConfigurePortsCancel"
        Me.btnConfigurePortsCancel.Size = New System.Drawing.Size(76, 30)
        Me.btnConfigurePortsCancel.TabIndex = 4
        Me.btnConfigurePortsCancel.Text = "Cancel"
        Me.btnConfigurePortsCancel.UseVisualStyleBackColor = True
        '
        'lblAESPorts
        '
        Me.lblAESPorts.AutoSize = True
        Me.lblAESPorts.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAESPorts.Location = New System.Drawing.Point(20, 20)
        Me.lblAESPorts.Name = "lblAESPorts"
        Me.lblAESPorts.Size = New System.Drawing.Size(75, 13)
        Me.lblAESPorts.TabIndex = 3
        Me.lblAESPorts.Text = "Serial Ports:"
        '
        'btnConfigurePortsOK
        '
        Me.btnConfigurePortsOK.Location = New System.Drawing.Point(190, 346)
        Me.btnConfigurePortsOK.Name = "btnConfigurePortsOK"
        Me.btnConfigurePortsOK.Size = New System.Drawing.Size(76, 30)
        Me.btnConfigurePortsOK.TabIndex = 1
        Me.btnConfigurePortsOK.Text = "OK"
        Me.btnConfigurePortsOK.UseVisualStyleBackColor = True
        '
        'pnlPorts
        '
        Me.pnlPorts.AutoScroll = True
        Me.pnlPorts.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlPorts.Location = New System.Drawing.Point(20, 82)
        Me.pnlPorts.Name = "pnlPorts"
        Me.pnlPorts.Size = New System.Drawing.Size(246, 235)
        Me.pnlPorts.TabIndex = 0
        '
        'lblConfigurePorts
        '
        Me.lblConfigurePorts.AutoSize = True
        Me.lblConfigurePorts.Location = New System.Drawing.Point(20, 43)
        Me.lblConfigurePorts.Name = "lblConfigurePorts"
        Me.lblConfigurePorts.Size = New System.Drawing.Size(197, 26)
        Me.lblConfigurePorts.TabIndex = 2
        Me.lblConfigurePorts.Text = "Check Box to configure and enable port" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Uncheck to disable p" & _
            "ort." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Timer1
        '
        Me.Timer1.Interval = 1500
        '
        'NotifyIconCommProblem
        '
        Me.NotifyIconCommProblem.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Warning
        Me.NotifyIconCommProblem.BalloonTipText = "PRIRORIO Timeclock Collection Error Detected"
        Me.NotifyIconCommProblem.BalloonTipTitle = "Warning"
        Me.NotifyIconCommProblem.ContextMenuStrip = Me.ContextMenuCommProblem
        Me.NotifyIconCommProblem.Text = "PRIRORIO Timeclock Collection Error Detected"
        '
        'ContextMenuCommProblem
        '
        Me.ContextMenuCommProblem.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CommProbMenuItemViewLog, Me.CommProbMenuItemOpenTCM})
        Me.ContextMenuCommProblem.Name = "ContextMenuCommProblem"
        Me.ContextMenuCommProblem.Size = New System.Drawing.Size(267, 48)
        '
        'CommProbMenuItemViewLog
        '
        Me.CommProbMenuItemViewLog.DoubleClickEnabled = True
        Me.CommProbMenuItemViewLog.Name = "CommProbMenuItemViewLog"
        Me.CommProbMenuItemViewLog.Size = New System.Drawing.Size(266, 22)
        Me.CommProbMenuItemViewLog.Text = "View Error Log"
        '
        'CommProbMenuItemOpenTCM
        '
        Me.CommProbMenuItemOpenTCM.Name = "CommProbMenuItemOpenTCM"
        Me.CommProbMenuItemOpenTCM.Size = New System.Drawing.Size(266, 22)
        Me.CommProbMenuItemOpenTCM.Text = "Open PRIRORIO Time Collection Manager"
        '
        'NotifyIconTimer
        '
        Me.NotifyIconTimer.Interval = 500
        '
        'PnlBackupRestoreSettings
        '
        Me.PnlBackupRestoreSettings.Controls.Add(Me.lblBackRestorePRIRORIOHostConfig)
        Me.PnlBackupRestoreSettings.Controls.Add(Me.lblBackRestoreCollectionSched)
        Me.PnlBackupRestoreSettings.Controls.Add(Me.lblBackRestoreTCSettings)
        Me.PnlBackupRestoreSettings.Controls.Add(Me.btnBackupRestoreSettingsOK)
        Me.PnlBackupRestoreSettings.Controls.Add(Me.btnBackupRestoreSettingsCancel)
        Me.PnlBackupRestoreSettings.Controls.Add(Me.cboPRIRORIOHostConfig)
        Me.PnlBackupRestoreSettings.Controls.Add(Me.cboCollectionSchedule)
        Me.PnlBackupRestoreSettings.Controls.Add(Me.cboTimeclockSetup)
        Me.PnlBackupRestoreSettings.Controls.Add(Me.lblBackupSettings)
        Me.PnlBackupRestoreSettings.Location = New System.Drawing.Point(25, 72)
        Me.PnlBackupRestoreSettings.Name = "PnlBackupRestoreSettings"
        Me.PnlBackupRestoreSettings.Size = New System.Drawing.Size(286, 440)
        Me.PnlBackupRestoreSettings.TabIndex = 72
        '
        'lblBackRestorePRIRORIOHostConfig
        '
        Me.lblBackRestorePRIRORIOHostConfig.AutoSize = True
        Me.lblBackRestorePRIRORIOHostConfig.Location = New System.Drawing.Point(20, 108)
        Me.lblBackRestorePRIRORIOHostConfig.Name = "lblBackRestorePRIRORIOHostConfig"
        Me.lblBackRestorePRIRORIOHostConfig.Size = New System.Drawing.Size(120, 13)
        Me.lblBackRestorePRIRORIOHostConfig.TabIndex = 0
        Me.lblBackRestorePRIRORIOHostConfig.Text = "PRIRORIO Host Configuration"
        '
        'lblBackRestoreCollectionSched
        '
        Me.lblBackRestoreCollectionSched.AutoSize = True
        Me.lblBackRestoreCollectionSched.Location = New System.Drawing.Point(20, 83)
        Me.lblBackRestoreCollectionSched.Name = "lblBackRestoreCollectionSched"
        Me.lblBackRestoreCollectionSched.Size = New System.Drawing.Size(99, 13)
        Me.lblBackRestoreCollectionSched.TabIndex = 0
        Me.lblBackRestoreCollectionSched.Text = "Collection Schedule"
        '
        'lblBackRestoreTCSettings
        '
        Me.lblBackRestoreTCSettings.AutoSize = True
        Me.lblBackRestoreTCSettings.Location = New System.Drawing.Point(20, 58)
        Me.lblBackRestoreTCSettings.Name = "lblBackRestoreTCSettings"
        Me.lblBackRestoreTCSettings.Size = New System.Drawing.Size(94, 13)
        Me.lblBackRestoreTCSettings.TabIndex = 0
        Me.lblBackRestoreTCSettings.Text = "Timeclock Settings"
        '
        'btnBackupRestoreSettingsOK
        '
        Me.btnBackupRestoreSettingsOK.Location = New System.Drawing.Point(190, 346)
        Me.btnBackupRestoreSettingsOK.Name = "btnBackupRestoreSettingsOK"
        Me.btnBackupRestoreSettingsOK.Size = New System.Drawing.Size(76, 30)
        Me.btnBackupRestoreSettingsOK.TabIndex = 8
        Me.btnBackupRestoreSettingsOK.Text = "OK"
        Me.btnBackupRestoreSettingsOK.UseVisualStyleBackColor = True
        '
        'btnBackupRestoreSettingsCancel
        '
        Me.btnBackupRestoreSettingsCancel.Location = New System.Drawing.Point(20, 346)
        Me.btnBackupRestoreSettingsCancel.Name = "btnBackupRestoreSettingsCancel"
        Me.btnBackupRestoreSettingsCancel.Size = New System.Drawing.Size(76, 30)
        Me.btnBackupRestoreSettingsCancel.TabIndex = 7
        Me.btnBackupRestoreSettingsCancel.Text = "Cancel"
        Me.btnBackupRestoreSettingsCancel.UseVisualStyleBackColor = True
        '
        'cboPRIRORIOHostConfig
        '
        Me.cboPRIRORIOHostConfig.AutoSize = True
        Me.cboPRIRORIOHostConfig.Checked = True
        Me.cboPRIRORIOHostConfig.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cboPRIRORIOHostConfig.Location = New System.Drawing.Point(22, 107)
        Me.cboPRIRORIOHostConfig.Name = "cboPRIRORIOHostConfig"
        Me.cboPRIRORIOHostConfig.Size = New System.Drawing.Size(139, 17)
        Me.cboPRIRORIOHostConfig.TabIndex = 5
        Me.cboPRIRORIOHostConfig.Text = "PRIRORIO Host Configuration"
        Me.cboPRIRORIOHostConfig.UseVisualStyleBackColor = True
        '
        'cboCollectionSchedule
        '
        Me.cboCollectionSchedule.AutoSize = True
        Me.cboCollectionSchedule.Checked = True
        Me.cboCollectionSchedule.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cboCollectionSchedule.Location = New System.Drawing.Point(22, 82)
        Me.cboCollectionSchedule.Name = "cboCollectionSchedule"
        Me.cboCollectionSchedule.Size = New System.Drawing.Size(118, 17)
        Me.cboCollectionSchedule.TabIndex = 4
        Me.cboCollectionSchedule.Text = "Collection Schedule"
        Me.cboCollectionSchedule.UseVisualStyleBackColor = True
        '
        'cboTimeclockSetup
        '
        Me.cboTimeclockSetup.AutoSize = True
        Me.cboTimeclockSetup.Checked = True
        Me.cboTimeclockSetup.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cboTimeclockSetup.Location = New System.Drawing.Point(22, 57)
        Me.cboTimeclockSetup.Name = "cboTimeclockSetup"
        Me.cboTimeclockSetup.Size = New System.Drawing.Size(113, 17)
        Me.cboTimeclockSetup.TabIndex = 3
        Me.cboTimeclockSetup.Text = "Timeclock Settings"
        Me.cboTimeclockSetup.UseVisualStyleBackColor = True
        '
        'lblBackupSettings
        '
        Me.lblBackupSettings.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBackupSettings.Location = New System.Drawing.Point(20, 20)
        Me.lblBackupSettings.Name = "lblBackupSettings"
        Me.lblBackupSettings.Size = New System.Drawing.Size(242, 24)
        Me.lblBackupSettings.TabIndex = 0
        Me.lblBackupSettings.Text = "backup / restore:"
        Me.lblBackupSettings.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(600, 612)
        Me.Controls.Add(Me.pnlStartup)
        Me.Controls.Add(Me.pnlConfigureEnrollment)
        Me.Controls.Add(Me.pnlBasicSetup)
        Me.Controls.Add(Me.pnlTimeclockConnections)
        Me.Controls.Add(Me.pnlAdvancedSettings)
        Me.Controls.Add(Me.pnlManageEnrollments)
        Me.Controls.Add(Me.pnlConfigurePorts)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.lblProgramName)
        Me.Controls.Add(Me.WelcomeBackground)
        Me.Controls.Add(Me.TaskListBackground)
        Me.Controls.Add(Me.pnlLunchKey)
        Me.Controls.Add(Me.pnlTimeclockSetup)
        Me.Controls.Add(Me.pnlTimeclockStatus)
        Me.Controls.Add(Me.pnlConfigureAES)
        Me.Controls.Add(Me.pnlConfigureHost)
        Me.Controls.Add(Me.pnlLastPunch)
        Me.Controls.Add(Me.pnlConfigureAEE)
        Me.Controls.Add(Me.pnlWelcomeMessage)
        Me.Controls.Add(Me.PnlBackupRestoreSettings)
        Me.Controls.Add(Me.pnlCollSchedule)
        Me.Controls.Add(Me.pnlTransfers)
        Me.Controls.Add(Me.pnlTandGR)
        Me.Controls.Add(Me.pnlPassword)
        Me.Controls.Add(Me.pnlSubMenu)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "MainForm"
        Me.Text = "dbsave"
        Me.pnlConfigureHost.ResumeLayout(False)
        Me.pnlConfigureHost.PerformLayout()
        Me.pnlCollSchedule.ResumeLayout(False)
        Me.pnlCollSchedule.PerformLayout()
        Me.pnlCollWeekly.ResumeLayout(False)
        Me.pnlCollWeekly.PerformLayout()
        CType(Me.numSelWeeks, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCollDaily.ResumeLayout(False)
        Me.pnlCollDaily.PerformLayout()
        CType(Me.numSelDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlManageEnrollments.ResumeLayout(False)
        Me.pnlManageEnrollments.PerformLayout()
        CType(Me.dgvManageEnroll, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlRegisterClock.ResumeLayout(False)
        Me.pnlRegisterClock.PerformLayout()
        Me.pnlListClocks.ResumeLayout(False)
        CType(Me.dgvClockList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlStartup.ResumeLayout(False)
        CType(Me.pbxStep2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbxStep3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbxStep1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbxStep4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlWelcomeMessage.ResumeLayout(False)
        Me.pnlWelcomeMessage.PerformLayout()
        Me.pnlTransferType.ResumeLayout(False)
        Me.pnlGPTransfers.ResumeLayout(False)
        Me.pnlTandGR.ResumeLayout(False)
        Me.pnlCurrencyType.ResumeLayout(False)
        Me.pnlTipsandGRSel.ResumeLayout(False)
        Me.pnlTimeclockStatus.ResumeLayout(False)
        Me.pnlConfigureAEE.ResumeLayout(False)
        Me.pnlConfigureAEE.PerformLayout()
        Me.pnlConfigureAES.ResumeLayout(False)
        Me.pnlConfigureAES.PerformLayout()
        Me.pnlTimeclockConnections.ResumeLayout(False)
        Me.pnlTimeclockConnections.PerformLayout()
        Me.pnlTimeclockSetup.ResumeLayout(False)
        Me.pnlSubMenu.ResumeLayout(False)
        Me.pnlAdvancedSettings.ResumeLayout(False)
        Me.pnlAdvancedSettings.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlASWorkArea.ResumeLayout(False)
        Me.pnlPassword.ResumeLayout(False)
        Me.pnlBasicSetup.ResumeLayout(False)
        Me.pnlBasicSetup.PerformLayout()
        Me.pnlGPTime.ResumeLayout(False)
        Me.pnlGPDate.ResumeLayout(False)
        Me.pnlTransfers.ResumeLayout(False)
        Me.pnlLunchKey.ResumeLayout(False)
        Me.pnlLastPunch.ResumeLayout(False)
        Me.pnlLastPunch.PerformLayout()
        Me.pnlPinEntry.ResumeLayout(False)
        Me.pnlPinEntry.PerformLayout()
        CType(Me.nudRepunchInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlConfigureEnrollment.ResumeLayout(False)
        Me.pnlConfigureEnrollment.PerformLayout()
        Me.pnlConfigurePorts.ResumeLayout(False)
        Me.pnlConfigurePorts.PerformLayout()
        Me.ContextMenuCommProblem.ResumeLayout(False)
        Me.PnlBackupRestoreSettings.ResumeLayout(False)
        Me.PnlBackupRestoreSettings.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
