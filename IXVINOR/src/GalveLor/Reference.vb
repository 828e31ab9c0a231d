' Defines the serializable event-argument classes that carry engine, clock and
' communication-channel notifications between processes. Each class is a data contract: the
' DataContractAttribute fixes its wire name and namespace, and each DataMember property is written
' under its own property name. Two small hierarchies share the shape: IxnoNorEventArg is extended
' by IxnoNorClockEventArg, and CommChanDataEventArgs by ClockDataEventArgs, with KnownType on each
' base so a derived instance sent through a base-typed member can be read back. Every class stores
' values in private fields, raises PropertyChanged from its setters only when the value differs,
' and keeps unrecognised incoming members in ExtensionData.
Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

Namespace GalveLor
    
    ''' <summary>
    ''' Carries an engine notification: the engine's id and name, an event kind, a state and
    ''' free-text details. The contract name and namespace here, not the VB class name, are what the
    ''' other side matches on, so changing either breaks exchange with peers that still use the old
    ''' values. The KnownType entry is required so that an IxnoNorClockEventArg passed where this
    ''' type is declared is recognised on deserialization rather than rejected.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="IxnoNorEventArg", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine"),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(IXVINOR.GalveLor.IxnoNorClockEventArg))>  _
    Public Class IxnoNorEventArg
        Inherits System.EventArgs
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds members present in incoming XML that this contract does not declare, so a round
        ''' trip keeps them. It is excluded from SerializableAttribute-based serialization, so only
        ''' the data contract path preserves such members.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets SerializableAttribute-based deserialization accept a stream that
        ''' lacks this field, leaving it at its default instead of failing. The same applies to
        ''' every field marked this way in the file.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DetailsField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EngineEventField As IXVINOR.GalveLor.EngineEventType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EngineIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EngineNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EngineStateField As IXVINOR.GalveLor.EngineStateType
        
        ''' <summary>
        ''' Hidden from property grids by Browsable(False); the serializer, not application code, is
        ''' the expected reader and writer of this value.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The element name on the wire is the property name, so renaming any DataMember property
        ''' changes the contract. None set IsRequired, so a missing element leaves the field at
        ''' Nothing, False or the type's default.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Details() As String
            Get
                Return Me.DetailsField
            End Get
            Set
                ' The comparison is by reference, not by text: assigning a different String
                ' instance with equal contents still stores it and raises PropertyChanged, while
                ' reassigning the same instance raises nothing.
                If (Object.ReferenceEquals(Me.DetailsField, value) <> true) Then
                    Me.DetailsField = value
                    Me.RaisePropertyChanged("Details")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EngineEvent() As IXVINOR.GalveLor.EngineEventType
            Get
                Return Me.EngineEventField
            End Get
            Set
                ' Unlike the String properties, this one compares with Equals, so assigning an
                ' equal value raises no notification.
                If (Me.EngineEventField.Equals(value) <> true) Then
                    Me.EngineEventField = value
                    Me.RaisePropertyChanged("EngineEvent")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EngineID() As String
            Get
                Return Me.EngineIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EngineIDField, value) <> true) Then
                    Me.EngineIDField = value
                    Me.RaisePropertyChanged("EngineID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EngineState() As IXVINOR.GalveLor.EngineStateType
            Get
                Return Me.EngineStateField
            End Get
            Set
                If (Me.EngineStateField.Equals(value) <> true) Then
                    Me.EngineStateField = value
                    Me.RaisePropertyChanged("EngineState")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Listeners receive the property name only; they must read the new value back from the
        ''' sender.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected so that derived classes, such as IxnoNorClockEventArg, can raise this class's
        ''' event from their own setters. RaiseEvent does nothing when no handler is attached, so
        ''' setters are cheap with no subscribers.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Extends the engine notification with clock data: static clock details and a nested clock
    ''' status record. Both are serialized as nested objects under this contract, which shares the
    ''' base contract's namespace.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="IxnoNorClockEventArg", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine"),  _
     System.SerializableAttribute()>  _
    Public Class IxnoNorClockEventArg
        Inherits IXVINOR.GalveLor.IxnoNorEventArg
        
        ''' <summary>
        ''' Both fields are reference-typed; a Nothing value is kept as is and is written as an
        ''' absent or nil member.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockDetailsInfoField As IXVINOR.GalveLor.ClockDetails
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockStatusInfoField As IXVINOR.GalveLor.ClockStatusEventArgs
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClockDetailsInfo() As IXVINOR.GalveLor.ClockDetails
            Get
                Return Me.ClockDetailsInfoField
            End Get
            Set
                ' Compared by reference, so mutating the existing ClockDetails object in place
                ' raises no notification here; only assigning another instance does.
                If (Object.ReferenceEquals(Me.ClockDetailsInfoField, value) <> true) Then
                    Me.ClockDetailsInfoField = value
                    Me.RaisePropertyChanged("ClockDetailsInfo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClockStatusInfo() As IXVINOR.GalveLor.ClockStatusEventArgs
            Get
                Return Me.ClockStatusInfoField
            End Get
            Set
                ' Same reference rule as ClockDetailsInfo: changes inside the held
                ' ClockStatusEventArgs are reported by that object's own PropertyChanged, not by
                ' this property.
                If (Object.ReferenceEquals(Me.ClockStatusInfoField, value) <> true) Then
                    Me.ClockStatusInfoField = value
                    Me.RaisePropertyChanged("ClockStatusInfo")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries a block of raw bytes from a communication channel with a flag for direction. Its
    ''' contract namespace differs from the engine classes, and the KnownType entry lets
    ''' ClockDataEventArgs travel where this type is declared.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="CommChanDataEventArgs", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEComm"),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(IXVINOR.GalveLor.ClockDataEventArgs))>  _
    Public Class CommChanDataEventArgs
        Inherits System.EventArgs
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' The array is stored as given, with no copy, so the caller and this object share one
        ''' buffer.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DataBytesField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsOutputField As Boolean
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DataBytes() As Byte()
            Get
                Return Me.DataBytesField
            End Get
            Set
                ' Reference comparison on an array means editing bytes inside the current array
                ' raises nothing; to notify listeners of new content, assign a new array.
                ' Assigning Nothing when a buffer is held does raise, since the references differ.
                If (Object.ReferenceEquals(Me.DataBytesField, value) <> true) Then
                    Me.DataBytesField = value
                    Me.RaisePropertyChanged("DataBytes")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IsOutput() As Boolean
            Get
                Return Me.IsOutputField
            End Get
            Set
                ' Boolean Equals compares values, so setting False on a new instance, where the
                ' field already defaults to False, raises no notification.
                If (Me.IsOutputField.Equals(value) <> true) Then
                    Me.IsOutputField = value
                    Me.RaisePropertyChanged("IsOutput")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Also reached by ClockDataEventArgs, which has no event of its own and raises through
        ''' this method.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Channel data tied to one clock. The EngineID here is a separate member from
    ''' IxnoNorEventArg.EngineID, since the two classes share no base but EventArgs.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ClockDataEventArgs", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEClocks"),  _
     System.SerializableAttribute()>  _
    Public Class ClockDataEventArgs
        Inherits IXVINOR.GalveLor.CommChanDataEventArgs
        
        ''' <summary>
        ''' These fields sit alongside the inherited DataBytes and IsOutput; the serializer writes
        ''' the base class's members first, then these under this class's own contract namespace.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EngineIDField As String
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClockID() As String
            Get
                Return Me.ClockIDField
            End Get
            Set
                ' Reference comparison as in the base class: an equal but distinct String instance
                ' still counts as a change.
                If (Object.ReferenceEquals(Me.ClockIDField, value) <> true) Then
                    Me.ClockIDField = value
                    Me.RaisePropertyChanged("ClockID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClockName() As String
            Get
                Return Me.ClockNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ClockNameField, value) <> true) Then
                    Me.ClockNameField = value
                    Me.RaisePropertyChanged("ClockName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EngineID() As String
            Get
                Return Me.EngineIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EngineIDField, value) <> true) Then
                    Me.EngineIDField = value
                    Me.RaisePropertyChanged("EngineID")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reports one clock status change with separate message and status pairs for the clock itself,
    ''' its sequence and its task, plus an error message and a sequence identifier. It has no base
    ''' contract beyond EventArgs and is reached both directly and as the nested ClockStatusInfo of
    ''' IxnoNorClockEventArg.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ClockStatusEventArgs", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEClocks"),  _
     System.SerializableAttribute()>  _
    Public Class ClockStatusEventArgs
        Inherits System.EventArgs
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockErrorMessageField As String
        
        ''' <summary>
        ''' The enum-typed and Guid fields below default to their zero values when absent from
        ''' incoming data, since none are marked required.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockEventTypeField As IXVINOR.GalveLor.ClockStatusEventType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockMessageField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClockStatusField As IXVINOR.GalveLor.ClockStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SequenceMessageField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SequenceStatusField As IXVINOR.GalveLor.ClockSequencesStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TaskMessageField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TaskStatusField As IXVINOR.GalveLor.ClockTaskCtrlStatus
        
        ''' <summary>
        ''' The only Guid in these contracts; when it is not sent it stays Guid.Empty, so callers
        ''' cannot tell "not sent" from an empty id.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private sequenceIDField As System.Guid
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClockErrorMessage() As String
            Get
                Return Me.ClockErrorMessageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ClockErrorMessageField, value) <> true) Then
                    Me.ClockErrorMessageField = value
                    Me.RaisePropertyChanged("ClockErrorMessage")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClockEventType() As IXVINOR.GalveLor.ClockStatusEventType
            Get
                Return Me.ClockEventTypeField
            End Get
            Set
                If (Me.ClockEventTypeField.Equals(value) <> true) Then
                    Me.ClockEventTypeField = value
                    Me.RaisePropertyChanged("ClockEventType")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClockID() As String
            Get
                Return Me.ClockIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ClockIDField, value) <> true) Then
                    Me.ClockIDField = value
                    Me.RaisePropertyChanged("ClockID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClockMessage() As String
            Get
                Return Me.ClockMessageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ClockMessageField, value) <> true) Then
                    Me.ClockMessageField = value
                    Me.RaisePropertyChanged("ClockMessage")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClockName() As String
            Get
                Return Me.ClockNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ClockNameField, value) <> true) Then
                    Me.ClockNameField = value
                    Me.RaisePropertyChanged("ClockName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClockStatus() As IXVINOR.GalveLor.ClockStatus
            Get
                Return Me.ClockStatusField
            End Get
            Set
                If (Me.ClockStatusField.Equals(value) <> true) Then
                    Me.ClockStatusField = value
                    Me.RaisePropertyChanged("ClockStatus")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SequenceMessage() As String
            Get
                Return Me.SequenceMessageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SequenceMessageField, value) <> true) Then
                    Me.SequenceMessageField = value
                    Me.RaisePropertyChanged("SequenceMessage")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SequenceStatus() As IXVINOR.GalveLor.ClockSequencesStatus
            Get
                Return Me.SequenceStatusField
            End Get
            Set
                If (Me.SequenceStatusField.Equals(value) <> true) Then
                    Me.SequenceStatusField = value
                    Me.RaisePropertyChanged("SequenceStatus")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TaskMessage() As String
            Get
                Return Me.TaskMessageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TaskMessageField, value) <> true) Then
                    Me.TaskMessageField = value
                    Me.RaisePropertyChanged("TaskMessage")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TaskStatus() As IXVINOR.GalveLor.ClockTaskCtrlStatus
            Get
                Return Me.TaskStatusField
            End Get
            Set
                If (Me.TaskStatusField.Equals(value) <> true) Then
                    Me.TaskStatusField = value
                    Me.RaisePropertyChanged("TaskStatus")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The lowercase name is the wire name, so it cannot be recased without breaking the
        ''' contract. With the serializer's default ordinal ordering, uppercase letters sort before
        ''' lowercase, so this member is written after TaskStatus rather than between ClockStatus
        ''' and SequenceMessage.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property sequenceID() As System.Guid
            Get
                Return Me.sequenceIDField
            End Get
            Set
                ' Guid.Equals compares by value: two separately created Guids holding the same
                ' value are equal, so reassigning one raises nothing.
                If (Me.sequenceIDField.Equals(value) <> true) Then
                    Me.sequenceIDField = value
                    Me.RaisePropertyChanged("sequenceID")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Every setter in this class routes through here, passing its own property name as a
        ''' literal, so a property rename must update that string too or listeners will see a stale
        ''' name.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
