Option Compare Text
Option Strict On
Option Explicit On



<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0" _
 ),  _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
Public NotInheritable Class Settings
    Inherits Global.System.Configuration.ApplicationSettingsBase
    
    Private Shared defaultInstance As Settings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New Settings()),Settings)
    
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
Private Shared addedHandler As Boolean

Private Shared addedHandlerLockObject As New Object

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
    If My.Application.SaveMySettingsOnExit Then
        My.Settings.Save()
    End If
End Sub
#End If
#End Region
    
    Public Shared ReadOnly Property [Default]() As Settings
        Get
            
#If _MyType = "WindowsForms" Then
           If Not addedHandler Then
                SyncLock addedHandlerLockObject
                    If Not addedHandler Then
                        AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                        addedHandler = True
                    End If
                End SyncLock
            End If
#End If
            Return defaultInstance
        End Get
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\ProgramData\Calteto-Time\IxnoNor\Ethernet\Downloads")>  _
    Public Property AEEDownloadPath() As String
        Get
            Return CType(Me("AEEDownloadPath"),String)
        End Get
        Set
            Me("AEEDownloadPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\ProgramData\Calteto-Time\IxnoNor\Ethernet\Events")>  _
    Public Property AEEEventPath() As String
        Get
            Return CType(Me("AEEEventPath"),String)
        End Get
        Set
            Me("AEEEventPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\ProgramData\Calteto-Time\IxnoNor\Ethernet\Data")>  _
    Public Property AEEDataPath() As String
        Get
            Return CType(Me("AEEDataPath"),String)
        End Get
        Set
            Me("AEEDataPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\ProgramData\Calteto-Time\IxnoNor\Serial\Downloads")>  _
    Public Property AESDownloads() As String
        Get
            Return CType(Me("AESDownloads"),String)
        End Get
        Set
            Me("AESDownloads") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\ProgramData\Calteto-Time\IxnoNor\Serial\Scripts")>  _
    Public Property AESDirConScripts() As String
        Get
            Return CType(Me("AESDirConScripts"),String)
        End Get
        Set
            Me("AESDirConScripts") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\ProgramData\Calteto-Time\IxnoNor\Serial\Events")>  _
    Public Property AESEvents() As String
        Get
            Return CType(Me("AESEvents"),String)
        End Get
        Set
            Me("AESEvents") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\ProgramData\Calteto-Time\IxnoNor\Serial\Data")>  _
    Public Property AESPunchData() As String
        Get
            Return CType(Me("AESPunchData"),String)
        End Get
        Set
            Me("AESPunchData") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\ProgramData\Calteto-Time\IxnoNor\Ethernet\Scripts")>  _
    Public Property AEEScriptPath() As String
        Get
            Return CType(Me("AEEScriptPath"),String)
        End Get
        Set
            Me("AEEScriptPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\ProgramData\Calteto-Time\IxnoNor\Serial\ModemScripts")>  _
    Public Property AESModemScripts() As String
        Get
            Return CType(Me("AESModemScripts"),String)
        End Get
        Set
            Me("AESModemScripts") = value
        End Set
    End Property
    
    <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString)>  _
    Public ReadOnly Property IXVINORConnectionString() As String
        Get
            Return CType(Me("IXVINORConnectionString"),String)
        End Get
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property PRIRORIONamespace() As String
        Get
            Return CType(Me("PRIRORIONamespace"),String)
        End Get
        Set
            Me("PRIRORIONamespace") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property PRIRORIOCookieDomain() As String
        Get
            Return CType(Me("PRIRORIOCookieDomain"),String)
        End Get
        Set
            Me("PRIRORIOCookieDomain") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property PRIRORIOAuthWebService() As String
        Get
            Return CType(Me("PRIRORIOAuthWebService"),String)
        End Get
        Set
            Me("PRIRORIOAuthWebService") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property PRIRORIORegistered() As Integer
        Get
            Return CType(Me("PRIRORIORegistered"),Integer)
        End Get
        Set
            Me("PRIRORIORegistered") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property PRIRORIOCustNo() As String
        Get
            Return CType(Me("PRIRORIOCustNo"),String)
        End Get
        Set
            Me("PRIRORIOCustNo") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property FirstTime() As String
        Get
            Return CType(Me("FirstTime"),String)
        End Get
        Set
            Me("FirstTime") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8741/clockupgrade")>  _
    Public Property PRIRORIOCloudUpgradeURL() As String
        Get
            Return CType(Me("PRIRORIOCloudUpgradeURL"),String)
        End Get
        Set
            Me("PRIRORIOCloudUpgradeURL") = value
        End Set
    End Property
End Class

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.IXVINOR.Settings
            Get
                Return Global.IXVINOR.Settings.Default
            End Get
        End Property
    End Module
End Namespace
