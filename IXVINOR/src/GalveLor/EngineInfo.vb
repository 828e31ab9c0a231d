' Carries an engine's identifier, name, details, configuration type and state as a contract that
' both the data contract serializer and binary serialization can read and write. Each property
' setter stores a new value only when it differs from the current one and then raises
' PropertyChanged with that property's name, so bound listeners get one notification per actual
' change. Unknown members met while reading are held in ExtensionData so that writing the object
' back out does not drop them.
Option Compare Text
Option Strict On
Option Explicit On

Imports System

Namespace GalveLor
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="EngineInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/GalveLor"),  _
     System.SerializableAttribute()>  _
    Partial Public Class EngineInfo
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Marked NonSerialized so binary serialization skips the preserved unknown members; the
        ''' data contract serializer reaches them through ExtensionData instead.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept streams that lack this field, leaving
        ''' it at its default value; the same holds for each field below.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ConfigTypeNameField As IXVINOR.GalveLor.EngineConfigType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DetailsField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EngineIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As IXVINOR.GalveLor.EngineStateType
        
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
        Public Property ConfigTypeName() As IXVINOR.GalveLor.EngineConfigType
            Get
                Return Me.ConfigTypeNameField
            End Get
            Set
                ' Compares with Equals, so assigning a configuration type equal to the current one
                ' stores nothing and raises no event.
                If (Me.ConfigTypeNameField.Equals(value) <> true) Then
                    Me.ConfigTypeNameField = value
                    Me.RaisePropertyChanged("ConfigTypeName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Details() As String
            Get
                Return Me.DetailsField
            End Get
            Set
                ' ReferenceEquals compares instances, not text: a different string object with the
                ' same characters is still stored and raises Details, while assigning Nothing over
                ' Nothing raises nothing.
                If (Object.ReferenceEquals(Me.DetailsField, value) <> true) Then
                    Me.DetailsField = value
                    Me.RaisePropertyChanged("Details")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EngineID() As String
            Get
                Return Me.EngineIDField
            End Get
            Set
                ' Same reference rule as Details, so an equal but separate EngineID string still
                ' notifies listeners.
                If (Object.ReferenceEquals(Me.EngineIDField, value) <> true) Then
                    Me.EngineIDField = value
                    Me.RaisePropertyChanged("EngineID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NameField, value) <> true) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property State() As IXVINOR.GalveLor.EngineStateType
            Get
                Return Me.StateField
            End Get
            Set
                ' Equals comparison, as for ConfigTypeName, so only a differing state is stored
                ' and notified.
                If (Me.StateField.Equals(value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Subclasses can call this to notify for their own members; with no handlers attached,
        ''' RaiseEvent does nothing.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
