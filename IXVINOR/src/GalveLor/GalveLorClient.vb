' Declares the WCF client side of two services: contract interfaces that fix operation names and
' namespaces, ClientBase subclasses that forward each call to the channel, and the data contracts
' and enums the calls carry. A caller calls a client method, and the channel serializes the
' arguments with DataContractSerializer, sends them to the configured endpoint and deserializes
' the reply into these types. Wire compatibility rests entirely on the contract names, namespaces
' and member names declared here, so renaming a type, field or enum member changes the messages
' exchanged.
Option Strict On
Option Explicit On

Imports System.Runtime.Serialization
Imports System.ServiceModel

' The client side of the GalveLor service (GalveLor, GalveLorImplContracts.cs): its two contracts,
' the clients the code creates with New, and the data contracts and enums they carry. The names
' and namespaces match what the service's DataContractSerializer writes; the endpoints are in
' App.config under the configuration names below.
Namespace GalveLor

    ''' <summary>
    ''' The namespace becomes part of each operation's SOAP action, and ClientBase matches
    ''' ConfigurationName against the contract attribute of an endpoint in config, so both must stay
    ''' in step with the service and App.config.
    ''' </summary>
    <ServiceContract([Namespace]:="http://engine-service.example", ConfigurationName:="GalveLor.IGalveLor")>
    Public Interface IGalveLor
        <OperationContract()>
        Function GetEngines() As EngineInfo()
    End Interface

    <ServiceContract([Namespace]:="http://engine-service.example", ConfigurationName:="GalveLor.IIxnoNor")>
    Public Interface IIxnoNor
        ''' <summary>
        ''' The known types let a reply declared as IxnoNorConfig deserialize as IxnoNorEnetConfig
        ''' or IxnoNorSerialConfig; a further derived config type would need its own attribute here
        ''' and on the setter.
        ''' </summary>
        <OperationContract(), ServiceKnownType(GetType(IxnoNorEnetConfig)), ServiceKnownType(GetType(IxnoNorSerialConfig))>
        Function GetEngineConfiguration(ByVal engineID As String) As IxnoNorConfig

        ''' <summary>
        ''' The same two known types are needed on the setter so that a derived config instance can
        ''' be serialized into the request.
        ''' </summary>
        <OperationContract(), ServiceKnownType(GetType(IxnoNorEnetConfig)), ServiceKnownType(GetType(IxnoNorSerialConfig))>
        Function SetEngineConfiguration(ByVal engineID As String, ByVal cfg As IxnoNorConfig) As Integer

        ' The service declares the interface IAEClockDataStorage and sends its one concrete type.
        <OperationContract()>
        Function GetEngineStorageConfiguration(ByVal engineID As String) As IxnoNorClockFileStorage

        <OperationContract()>
        Function GetEngineClocksInfo(ByVal engineID As String, ByVal clockIDs As String()) As ClockInfo()

        <OperationContract()>
        Function GetEngineClockDetails(ByVal engineID As String, ByVal clockIDs As String()) As ClockDetails()

        <OperationContract()>
        Function AddEngineClock(ByVal engineID As String, ByVal details As ClockDetails) As Boolean

        <OperationContract()>
        Function SetEngineClockDetails(ByVal engineID As String, ByVal details As ClockDetails) As Boolean

        ''' <summary>
        ''' Command and options go through as plain strings with no checking, and the Integer result
        ''' is passed back as the service sends it.
        ''' </summary>
        <OperationContract()>
        Function SendEngineCommand(ByVal engineID As String, ByVal command As String, ByVal options As String) As Integer
    End Interface

    Partial Public Class GalveLorClient
        Inherits ClientBase(Of IGalveLor)
        Implements IGalveLor

        ''' <summary>
        ''' Channel is opened automatically by ClientBase on first use; service faults and
        ''' communication errors reach the caller as exceptions, and a faulted client cannot be
        ''' reused, so a new one must be created.
        ''' </summary>
        Public Function GetEngines() As EngineInfo() Implements IGalveLor.GetEngines
            Return Channel.GetEngines()
        End Function
    End Class

    Partial Public Class IxnoNorClient
        Inherits ClientBase(Of IIxnoNor)
        Implements IIxnoNor

        ''' <summary>
        ''' Each member only forwards to Channel with the same arguments, adding no caching, retry
        ''' or validation.
        ''' </summary>
        Public Function GetEngineConfiguration(ByVal engineID As String) As IxnoNorConfig Implements IIxnoNor.GetEngineConfiguration
            Return Channel.GetEngineConfiguration(engineID)
        End Function

        Public Function SetEngineConfiguration(ByVal engineID As String, ByVal cfg As IxnoNorConfig) As Integer Implements IIxnoNor.SetEngineConfiguration
            Return Channel.SetEngineConfiguration(engineID, cfg)
        End Function

        Public Function GetEngineStorageConfiguration(ByVal engineID As String) As IxnoNorClockFileStorage Implements IIxnoNor.GetEngineStorageConfiguration
            Return Channel.GetEngineStorageConfiguration(engineID)
        End Function

        Public Function GetEngineClocksInfo(ByVal engineID As String, ByVal clockIDs As String()) As ClockInfo() Implements IIxnoNor.GetEngineClocksInfo
            Return Channel.GetEngineClocksInfo(engineID, clockIDs)
        End Function

        Public Function GetEngineClockDetails(ByVal engineID As String, ByVal clockIDs As String()) As ClockDetails() Implements IIxnoNor.GetEngineClockDetails
            Return Channel.GetEngineClockDetails(engineID, clockIDs)
        End Function

        Public Function AddEngineClock(ByVal engineID As String, ByVal details As ClockDetails) As Boolean Implements IIxnoNor.AddEngineClock
            Return Channel.AddEngineClock(engineID, details)
        End Function

        Public Function SetEngineClockDetails(ByVal engineID As String, ByVal details As ClockDetails) As Boolean Implements IIxnoNor.SetEngineClockDetails
            Return Channel.SetEngineClockDetails(engineID, details)
        End Function

        Public Function SendEngineCommand(ByVal engineID As String, ByVal command As String, ByVal options As String) As Integer Implements IIxnoNor.SendEngineCommand
            Return Channel.SendEngineCommand(engineID, command, options)
        End Function
    End Class

    <DataContract(Name:="ClockInfo", [Namespace]:="http://schemas.datacontract.org/2004/07/GalveLor")>
    Partial Public Class ClockInfo
        ''' <summary>
        ''' With no Order or Name set, members are written in alphabetical order under their field
        ''' names, so the field names must match the service exactly. ClockInfo sits in a different
        ''' namespace from ClockDetails and the enums.
        ''' </summary>
        <DataMember()> Public Name As String
        <DataMember()> Public ClockID As String
        <DataMember()> Public EngineID As String
        ''' <summary>
        ''' Enums travel by member name; a value the client enum does not define makes
        ''' deserialization of the whole reply fail.
        ''' </summary>
        <DataMember()> Public ClockModel As ClockModelType
        <DataMember()> Public Status As ClockStatus
        <DataMember()> Public ClockMessage As String
        <DataMember()> Public TaskMessage As String
        <DataMember()> Public SequenceMessage As String
        <DataMember()> Public ErrorMessage As String
    End Class

    <DataContract(Name:="ClockDetails", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEClocks")>
    Partial Public Class ClockDetails
        ''' <summary>
        ''' ClockDetails uses the GALVEFEN.AEClocks namespace, shared with the clock enums; using
        ''' the ClockInfo namespace would leave every member at its default on deserialization.
        ''' </summary>
        <DataMember()> Public Name As String
        <DataMember()> Public ClockID As String
        <DataMember()> Public SerialNumber As String
        <DataMember()> Public OSVersion As String
        <DataMember()> Public AuxDevice As String
        <DataMember()> Public ProductID As String
        <DataMember()> Public ClockModel As ClockModelType
        <DataMember()> Public TerminalAddress As Integer
        ''' <summary>
        ''' The field name, with its doubled "rr", is also the element name on the wire, so renaming
        ''' it breaks the match with the service.
        ''' </summary>
        <DataMember()> Public TerminalCtrlAddrress As Integer
        <DataMember()> Public TerminalAppID As Integer
        <DataMember()> Public ConnectMode As ClockConnectMode
        <DataMember()> Public Comments As String
        <DataMember()> Public Location As String
        <DataMember()> Public TimeZone As String
        <DataMember()> Public NTPEnabled As Boolean
        <DataMember()> Public MAC As String
        <DataMember()> Public GroupName As String
        <DataMember()> Public EngineName As String
        <DataMember()> Public CommInterface As String
        ''' <summary>
        ''' GetTCStatus reads this field: Offline and Unknown become OffLine, and every other value
        ''' becomes OnLine.
        ''' </summary>
        <DataMember()> Public ClockStatus As ClockStatus
        <DataMember()> Public ClockMessage As String
        <DataMember()> Public ClockErrorMessage As String
        <DataMember()> Public ConnectionInfo As String
    End Class

    <DataContract(Name:="ClockStatus", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEClocks")>
    Public Enum ClockStatus
        ''' <summary>
        ''' The numeric values are used only in client code; on the wire each member is sent under
        ''' its own name.
        ''' </summary>
        <EnumMember()> Unknown = 0
        <EnumMember()> Offline = 1
        <EnumMember()> Connecting = 2
        <EnumMember()> Online = 3
        <EnumMember()> Running = 4
        <EnumMember()> Receiving = 5
        <EnumMember()> Paused = 6
        <EnumMember()> Disabled = 7
        <EnumMember()> NotOperational = 8
        ''' <summary>
        ''' The brackets only escape the keyword, so the member is still sent as Error.
        ''' </summary>
        <EnumMember()> [Error] = 9
    End Enum

    <DataContract(Name:="ClockStatusEventType", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEClocks")>
    Public Enum ClockStatusEventType
        <EnumMember()> STATUSUPDATE = 0
        <EnumMember()> TASKUPDATE = 1
        <EnumMember()> INFORMATION = 2
    End Enum

    <DataContract(Name:="ClockSequencesStatus", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEClocks")>
    Public Enum ClockSequencesStatus
        <EnumMember()> TASK_SEQUENCE_SUCCESS = 0
        <EnumMember()> TASK_SEQUENCE_ERROR = 1
        <EnumMember()> TASK_SEQUENCE_CANCELED = 2
        <EnumMember()> TASK_SEQUENCE_RUNNING = 3
        <EnumMember()> TASK_SEQUENCE_NOTRUN = 4
    End Enum

    <DataContract(Name:="ClockTaskCtrlStatus", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEClocks")>
    Public Enum ClockTaskCtrlStatus
        <EnumMember()> TASK_CTRL_STOPPED = 0
        <EnumMember()> TASK_CTRL_STARTING = 1
        <EnumMember()> TASK_CTRL_RUNNING = 2
        <EnumMember()> TASK_CTRL_PAUSED = 3
        <EnumMember()> TASK_CTRL_STOPPING = 4
    End Enum

    <DataContract(Name:="EngineStateType", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine")>
    Public Enum EngineStateType
        ''' <summary>
        ''' These upper-case spellings are the wire names and cannot be changed to match the casing
        ''' used by ClockStatus.
        ''' </summary>
        <EnumMember()> UNKNOWN = 0
        <EnumMember()> STOPPED = 1
        <EnumMember()> STOPPING = 2
        <EnumMember()> STARTING = 3
        <EnumMember()> RUNNING = 4
        <EnumMember()> PAUSED = 5
    End Enum

    <DataContract(Name:="EngineConfigType", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine")>
    Public Enum EngineConfigType
        ''' <summary>
        ''' Here Ethernet is 1 and Serial is 2, unlike IxnoNorEngineType, where Ethernet is 0 and
        ''' Serial is 1.
        ''' </summary>
        <EnumMember()> Unknown = 0
        <EnumMember()> Ethernet = 1
        <EnumMember()> Serial = 2
    End Enum

    <DataContract(Name:="EngineEventType", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine")>
    Public Enum EngineEventType
        <EnumMember()> StateChange = 0
        <EnumMember()> AddClock = 1
        <EnumMember()> RemoveClock = 2
        <EnumMember()> ClockUpdate = 3
        <EnumMember()> [Error] = 4
    End Enum

    <DataContract(Name:="EngineAllowedConnections", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine")>
    Public Enum EngineAllowedConnections
        <EnumMember()> Any = 0
        <EnumMember()> KnownHost = 1
        <EnumMember()> KnownMAC = 2
    End Enum

    <DataContract(Name:="SerialBaud", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEComm")>
    Public Enum SerialBaud
        ''' <summary>
        ''' Each value equals its bit rate, so CInt(SerialBaud.BPS_9600) gives 9600; the name, not
        ''' the number, is what gets serialized.
        ''' </summary>
        <EnumMember()> BPS_110 = 110
        <EnumMember()> BPS_300 = 300
        <EnumMember()> BPS_600 = 600
        <EnumMember()> BPS_1200 = 1200
        <EnumMember()> BPS_2400 = 2400
        <EnumMember()> BPS_4800 = 4800
        <EnumMember()> BPS_9600 = 9600
        <EnumMember()> BPS_14400 = 14400
        <EnumMember()> BPS_19200 = 19200
        <EnumMember()> BPS_38400 = 38400
        <EnumMember()> BPS_57600 = 57600
        <EnumMember()> BPS_115200 = 115200
        <EnumMember()> BPS_230400 = 230400
        <EnumMember()> BPS_460800 = 460800
        <EnumMember()> BPS_921600 = 921600
    End Enum

    ' Not a wire type: removeScripts compares its Integer engine selector with these.
    Public Enum IxnoNorEngineType
        ''' <summary>
        ''' Since this enum carries no contract attributes, its values are never serialized. An
        ''' Integer 1 here means serial, but as an EngineConfigType it would mean Ethernet, so the
        ''' two enums must not be cast into each other.
        ''' </summary>
        ENGINE_TYPE_ETHERNET = 0
        ENGINE_TYPE_SERIAL = 1
    End Enum

End Namespace
