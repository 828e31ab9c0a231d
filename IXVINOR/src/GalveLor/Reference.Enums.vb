Option Strict On
Option Explicit On

Imports System
Imports System.Xml.Serialization
Imports System.Diagnostics

Namespace GalveLor
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="AELogLevel", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEEngine")>  _
    Public Enum AELogLevel
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Off = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Fatal = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [Error] = 2
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Warn = 3
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Info = 4
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Debug = 5
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Trace = 6
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="ClockConnectMode", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEClocks")>  _
    Public Enum ClockConnectMode
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CLOCK = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        HOST = 1
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="ClockErrorMode", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEClocks")>  _
    Public Enum ClockErrorMode
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ManualReset = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        AutoReset = 1
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="ClockModelType", [Namespace]:="http://schemas.datacontract.org/2004/07/GALVEFEN.AEClocks")>  _
    Public Enum ClockModelType
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        UNKNOWN = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PRODIGY = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        MAXIMUS = 2
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        MAXIMUSCOLOR = 3
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        OPTIMUS = 4
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        FALCON = 5
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        OEM = 6
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        EAGLE = 7
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PEOPLEPOINT = 8
    End Enum
    
End Namespace
