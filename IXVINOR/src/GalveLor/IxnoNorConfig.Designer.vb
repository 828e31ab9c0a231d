Option Compare Text
Option Strict On
Option Explicit On


Imports System.Runtime.Serialization

Namespace GalveLor
<Global.System.Runtime.Serialization.DataContractAttribute(Name:="IxnoNorConfig", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.Runtime.Serialization.KnownTypeAttribute(GetType(IxnoNorEnetConfig)),  _
 Global.System.Runtime.Serialization.KnownTypeAttribute(GetType(IxnoNorSerialConfig))>  _
Public Class IxnoNorConfig
    Inherits Object
    Implements Global.System.Runtime.Serialization.IExtensibleDataObject, Global.System.ComponentModel.INotifyPropertyChanged
    
    <Global.System.NonSerializedAttribute()>  _
    Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private AllowedConnectionsField As EngineAllowedConnections
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ClockErrorResetModeField As ClockErrorMode
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DataFormatStringField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DataTimeFormatField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DownloadPathField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EngineDescriptionField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EngineEnabledField As Boolean
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EngineLogLevelField As AELogLevel
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EngineNameField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EventPathField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private MaxTerminalsField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private OfflineTimeoutField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ScriptMaxRetryField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ScriptPathField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ScriptRetryIntervalField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private TimeServerField As Boolean
    
    <Global.System.ComponentModel.BrowsableAttribute(false)>  _
    Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property AllowedConnections() As EngineAllowedConnections
        Get
            Return Me.AllowedConnectionsField
        End Get
        Set
            If (Me.AllowedConnectionsField.Equals(value) <> true) Then
                Me.AllowedConnectionsField = value
                Me.RaisePropertyChanged("AllowedConnections")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ClockErrorResetMode() As ClockErrorMode
        Get
            Return Me.ClockErrorResetModeField
        End Get
        Set
            If (Me.ClockErrorResetModeField.Equals(value) <> true) Then
                Me.ClockErrorResetModeField = value
                Me.RaisePropertyChanged("ClockErrorResetMode")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DataFormatString() As String
        Get
            Return Me.DataFormatStringField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DataFormatStringField, value) <> true) Then
                Me.DataFormatStringField = value
                Me.RaisePropertyChanged("DataFormatString")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DataTimeFormat() As String
        Get
            Return Me.DataTimeFormatField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DataTimeFormatField, value) <> true) Then
                Me.DataTimeFormatField = value
                Me.RaisePropertyChanged("DataTimeFormat")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DownloadPath() As String
        Get
            Return Me.DownloadPathField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DownloadPathField, value) <> true) Then
                Me.DownloadPathField = value
                Me.RaisePropertyChanged("DownloadPath")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EngineDescription() As String
        Get
            Return Me.EngineDescriptionField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EngineDescriptionField, value) <> true) Then
                Me.EngineDescriptionField = value
                Me.RaisePropertyChanged("EngineDescription")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EngineEnabled() As Boolean
        Get
            Return Me.EngineEnabledField
        End Get
        Set
            If (Me.EngineEnabledField.Equals(value) <> true) Then
                Me.EngineEnabledField = value
                Me.RaisePropertyChanged("EngineEnabled")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EngineLogLevel() As AELogLevel
        Get
            Return Me.EngineLogLevelField
        End Get
        Set
            If (Me.EngineLogLevelField.Equals(value) <> true) Then
                Me.EngineLogLevelField = value
                Me.RaisePropertyChanged("EngineLogLevel")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EngineName() As String
        Get
            Return Me.EngineNameField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EngineNameField, value) <> true) Then
                Me.EngineNameField = value
                Me.RaisePropertyChanged("EngineName")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EventPath() As String
        Get
            Return Me.EventPathField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EventPathField, value) <> true) Then
                Me.EventPathField = value
                Me.RaisePropertyChanged("EventPath")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property MaxTerminals() As Integer
        Get
            Return Me.MaxTerminalsField
        End Get
        Set
            If (Me.MaxTerminalsField.Equals(value) <> true) Then
                Me.MaxTerminalsField = value
                Me.RaisePropertyChanged("MaxTerminals")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property OfflineTimeout() As Integer
        Get
            Return Me.OfflineTimeoutField
        End Get
        Set
            If (Me.OfflineTimeoutField.Equals(value) <> true) Then
                Me.OfflineTimeoutField = value
                Me.RaisePropertyChanged("OfflineTimeout")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ScriptMaxRetry() As Integer
        Get
            Return Me.ScriptMaxRetryField
        End Get
        Set
            If (Me.ScriptMaxRetryField.Equals(value) <> true) Then
                Me.ScriptMaxRetryField = value
                Me.RaisePropertyChanged("ScriptMaxRetry")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ScriptPath() As String
        Get
            Return Me.ScriptPathField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ScriptPathField, value) <> true) Then
                Me.ScriptPathField = value
                Me.RaisePropertyChanged("ScriptPath")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ScriptRetryInterval() As Integer
        Get
            Return Me.ScriptRetryIntervalField
        End Get
        Set
            If (Me.ScriptRetryIntervalField.Equals(value) <> true) Then
                Me.ScriptRetryIntervalField = value
                Me.RaisePropertyChanged("ScriptRetryInterval")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property TimeServer() As Boolean
        Get
            Return Me.TimeServerField
        End Get
        Set
            If (Me.TimeServerField.Equals(value) <> true) Then
                Me.TimeServerField = value
                Me.RaisePropertyChanged("TimeServer")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
    
End Class

<Global.System.Runtime.Serialization.DataContractAttribute(Name:="IxnoNorEnetConfig", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class IxnoNorEnetConfig
    Inherits IxnoNorConfig
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DiscoverableField As Boolean
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ListenPortField As Integer
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property Discoverable() As Boolean
        Get
            Return Me.DiscoverableField
        End Get
        Set
            If (Me.DiscoverableField.Equals(value) <> true) Then
                Me.DiscoverableField = value
                Me.RaisePropertyChanged("Discoverable")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ListenPort() As Integer
        Get
            Return Me.ListenPortField
        End Get
        Set
            If (Me.ListenPortField.Equals(value) <> true) Then
                Me.ListenPortField = value
                Me.RaisePropertyChanged("ListenPort")
            End If
        End Set
    End Property
    
End Class

<Global.System.Runtime.Serialization.DataContractAttribute(Name:="IxnoNorSerialConfig", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class IxnoNorSerialConfig
    Inherits IxnoNorConfig
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private AutoDataPollField As Boolean
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DefaultBaudRateField As SerialBaud
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DefaultDataBitsField As Integer
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DefaultHandShakeField As Global.System.IO.Ports.Handshake
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DefaultParityField As Global.System.IO.Ports.Parity
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DefaultStopBitsField As Global.System.IO.Ports.StopBits
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EnableClockScanField As Boolean
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ModemScriptPathField As String
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property AutoDataPoll() As Boolean
        Get
            Return Me.AutoDataPollField
        End Get
        Set
            If (Me.AutoDataPollField.Equals(value) <> true) Then
                Me.AutoDataPollField = value
                Me.RaisePropertyChanged("AutoDataPoll")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DefaultBaudRate() As SerialBaud
        Get
            Return Me.DefaultBaudRateField
        End Get
        Set
            If (Me.DefaultBaudRateField.Equals(value) <> true) Then
                Me.DefaultBaudRateField = value
                Me.RaisePropertyChanged("DefaultBaudRate")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DefaultDataBits() As Integer
        Get
            Return Me.DefaultDataBitsField
        End Get
        Set
            If (Me.DefaultDataBitsField.Equals(value) <> true) Then
                Me.DefaultDataBitsField = value
                Me.RaisePropertyChanged("DefaultDataBits")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DefaultHandShake() As Global.System.IO.Ports.Handshake
        Get
            Return Me.DefaultHandShakeField
        End Get
        Set
            If (Me.DefaultHandShakeField.Equals(value) <> true) Then
                Me.DefaultHandShakeField = value
                Me.RaisePropertyChanged("DefaultHandShake")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DefaultParity() As Global.System.IO.Ports.Parity
        Get
            Return Me.DefaultParityField
        End Get
        Set
            If (Me.DefaultParityField.Equals(value) <> true) Then
                Me.DefaultParityField = value
                Me.RaisePropertyChanged("DefaultParity")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DefaultStopBits() As Global.System.IO.Ports.StopBits
        Get
            Return Me.DefaultStopBitsField
        End Get
        Set
            If (Me.DefaultStopBitsField.Equals(value) <> true) Then
                Me.DefaultStopBitsField = value
                Me.RaisePropertyChanged("DefaultStopBits")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EnableClockScan() As Boolean
        Get
            Return Me.EnableClockScanField
        End Get
        Set
            If (Me.EnableClockScanField.Equals(value) <> true) Then
                Me.EnableClockScanField = value
                Me.RaisePropertyChanged("EnableClockScan")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ModemScriptPath() As String
        Get
            Return Me.ModemScriptPathField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ModemScriptPathField, value) <> true) Then
                Me.ModemScriptPathField = value
                Me.RaisePropertyChanged("ModemScriptPath")
            End If
        End Set
    End Property
    
End Class

<Global.System.Runtime.Serialization.DataContractAttribute(Name:="IxnoNorClockFileStorage", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class IxnoNorClockFileStorage
    Inherits Object
    Implements Global.System.Runtime.Serialization.IExtensibleDataObject, Global.System.ComponentModel.INotifyPropertyChanged
    
    <Global.System.NonSerializedAttribute()>  _
    Private extensionDataField As Global.System.Runtime.Serialization.ExtensionDataObject
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private AppendDatetoDataFileField As Boolean
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private CommonDataFileField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DataDirectoryField As String
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private UseCommonDataFileField As Boolean
    
    <Global.System.ComponentModel.BrowsableAttribute(false)>  _
    Public Property ExtensionData() As Global.System.Runtime.Serialization.ExtensionDataObject Implements Global.System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property AppendDatetoDataFile() As Boolean
        Get
            Return Me.AppendDatetoDataFileField
        End Get
        Set
            If (Me.AppendDatetoDataFileField.Equals(value) <> true) Then
                Me.AppendDatetoDataFileField = value
                Me.RaisePropertyChanged("AppendDatetoDataFile")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property CommonDataFile() As String
        Get
            Return Me.CommonDataFileField
        End Get
        Set
            If (Object.ReferenceEquals(Me.CommonDataFileField, value) <> true) Then
                Me.CommonDataFileField = value
                Me.RaisePropertyChanged("CommonDataFile")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property DataDirectory() As String
        Get
            Return Me.DataDirectoryField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DataDirectoryField, value) <> true) Then
                Me.DataDirectoryField = value
                Me.RaisePropertyChanged("DataDirectory")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property UseCommonDataFile() As Boolean
        Get
            Return Me.UseCommonDataFileField
        End Get
        Set
            If (Me.UseCommonDataFileField.Equals(value) <> true) Then
                Me.UseCommonDataFileField = value
                Me.RaisePropertyChanged("UseCommonDataFile")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
    
End Class
End Namespace
