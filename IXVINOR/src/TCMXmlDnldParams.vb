Option Compare Text
Option Explicit On
Option Strict On

#Region "Imports Statements"
Imports System.Xml.Serialization
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml

#End Region

#Region "Public Classes"

<System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")> _
Public Class TCMXmlDnldParamsPassword

    Private encryptedField As Boolean = False

    Private valueField As String

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property encrypted() As Boolean
        Get
            Return Me.encryptedField
        End Get
        Set(value As Boolean)
            Me.encryptedField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlTextAttribute()> _
    Public Property Value() As String
        Get
            Return Me.valueField
        End Get
        Set(value As String)
            Me.valueField = value
        End Set
    End Property
End Class

<XmlRoot("dld_parameters")> _
Public Class TCMXmlDnldParams

#Region "Private Class Member Variables"
    Private passwordField As TCMXmlDnldParamsPassword = New TCMXmlDnldParamsPassword 'parametersTypePassword

    Private dateFormatField As parametersTypeDateFormat

    Private timeFormatField As parametersTypeTimeFormat

    Private timeZoneField As String

    Private welcomeMessageField As String

    Private lunchkeyField As Boolean

    Private transfersKeyField As Boolean

    Private transfersJobField As Boolean

    Private transfersDeptField As Boolean

    Private deptLengthField As Integer

    Private jobLengthField As Integer

    Private tipsAndGRField As Boolean

    Private tipsOnlyField As Boolean

    Private tipsPlusGrField As Boolean

    Private lastPunchField As Boolean

    Private pinEntryField As Boolean

    Private currencySymbolField As parametersTypeCurrencySymbol

    Private repunchIntervalField As Integer

    Private enrollmentField As Integer

    Private parameterSourceField As parametersTypeParameterSource

    ' set the default Name Space
    Private dfltXmlNameSpace As String = "dld_parameters"

#End Region

#Region "Public Class functions"
    ''' <summary>
    ''' Write the TCMXmlDnldParams object instance to an XML file for downloading.
    ''' </summary>
    ''' <param name="filename">Name of output file to create</param>
    ''' <returns>0 = no errors, -1 = errors</returns>
    ''' <remarks>This creates a simple version, does not include clock or other common info</remarks>
    Public Function WriteParams(ByRef filename As String) As Integer
        Try
            Call General.ClearLastError()

            Me.ParameterSource = parametersTypeParameterSource.TCM
            ' Create the XML file for downloading.
            Dim sw As New StreamWriter(filename)
            Dim xmlSerializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(TCMXmlDnldParams))

            xmlSerializer.Serialize(sw, Me)
            sw.Close()
            Return 0
        Catch ex As Exception
            General.SetError(-1, System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Serialize a TCMXmlDnldParams object instance to an XML file for downloading.
    ''' Encode the password using the serial number and mac address of the clock as a key
    ''' to produce an encoded password and encrypted = true in the file
    ''' Write the common clock parms from the clock info to the object instance
    ''' </summary>
    ''' <param name="filename">Output file for the XML</param>
    ''' <param name="clock">Clock info</param>
    ''' <returns>Return code: 0 = no errors, -1 = errors</returns>
    ''' <remarks></remarks>
    Public Function WriteParams(ByRef filename As String, ByRef clock As General.Clock) As Integer
        Try
            Call General.ClearLastError()

            'User TCM Parameter names
            If String.IsNullOrEmpty(filename) Then
                General.SetError(-1, System.Reflection.MethodInfo.GetCurrentMethod.Name & ": Missing or invalid filename specified.")
                Return -1
            End If
            '
            ' encrypt the password using Clock serial number + PRIRORIO + Clock mac address
            If String.IsNullOrEmpty(clock.Password) Then
                Me.Password.Value = "0000000"
            Else
                Me.Password.Value = clock.Password
            End If

            If Me.Password.encrypted Then
                ' Pad the serial number to a length of 12
                Dim strToEncode As String = clock.ClockSerial.PadLeft(12, "0"c) & "PRIRORIO" & clock.MacAddr.ToUpper
                ' Convert the string for use as key material
                Dim keyMaterial As Byte() = Encoding.ASCII.GetBytes(strToEncode)
                ' set the initialization vector
                Dim InitVector As Byte() = System.Security.Cryptography.Aes.Create.IV
                Dim res As Byte() = TCMXmlDnldParams.EncryptStringToBytes(Me.Password.Value, keyMaterial, InitVector)

                If Not res Is Nothing And res.Length > 0 Then
                    Me.Password.Value = Convert.ToBase64String(res)
                End If

            End If
            '
            ' Update the common clock parms
            If clock.DateFormat = DATEFORMATEU Then
                Me.DateFormat = parametersTypeDateFormat.DDMMYY
            Else
                Me.DateFormat = parametersTypeDateFormat.MMDDYY
            End If

            If clock.TimeFormat = TIMEFORMAT12 Then
                Me.TimeFormat = parametersTypeTimeFormat.Item12HR
            Else
                Me.TimeFormat = parametersTypeTimeFormat.Item24HR
            End If

            Me.TimeZone = clock.TimeZone
            Me.WelcomeMessage = clock.WelcomeMessage
            Me.Lunchkey = clock.LunchKey = LUNCHKEYENABLE

            Me.TransfersKey = clock.TransfersKey = 1
            Me.TransfersJob = clock.TransfersJob = 1
            Me.TransfersDept = clock.TransfersDept = 1

            Me.DeptLength = clock.DeptLength
            Me.JobLength = clock.JobLength

            Me.TipsAndGR = clock.TipsAndGR = 1
            Me.TipsOnly = clock.TipsOnly = 1
            Me.TipsPlusGr = clock.TipsPlusGR = 1
            Me.LastPunch = clock.LastPunch = LASTPUNCHENABLE

            Me.PinEntry = clock.PinEntry = 1

            ' For some reason the unicode characters do not send correctly to the clock
            ' When editing its awhile before the driver investigates the õ character
            ' Currently the å character sending munges the preceeds char so we also
            '   limit send to õ, å and $
            If clock.CurrencySymbol = "  $" Then
                Me.CurrencySymbol = parametersTypeCurrencySymbol.USD
            ElseIf clock.CurrencySymbol = General.curEuro Then
                Me.CurrencySymbol = parametersTypeCurrencySymbol.EUR
            ElseIf clock.CurrencySymbol = General.curPound Then
                Me.CurrencySymbol = parametersTypeCurrencySymbol.GBP
            ElseIf clock.CurrencySymbol = "$" Then
                Me.CurrencySymbol = parametersTypeCurrencySymbol.AUD
            Else
                Me.CurrencySymbol = parametersTypeCurrencySymbol.USD
            End If

            Me.RepunchInterval = clock.RepunchInterval
            Me.Enrollment = clock.Enrollment
            Me.ParameterSource = parametersTypeParameterSource.TCM
            ' no name space
            Dim ns As New XmlSerializerNamespaces()
            ns.Add(String.Empty, String.Empty)

            ' Create the XML file for downloading.
            Dim sw As New StreamWriter(filename)
            Dim xmlSerializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(TCMXmlDnldParams))

            xmlSerializer.Serialize(sw, Me, ns)
            sw.Close()
            Return 0
        Catch ex As Exception
            General.SetError(-1, System.Reflection.MethodBase.GetCurrentMethod.Name & ": " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Encrypts a plain text as a byte array
    ''' Used to encode the password element in the XML Download file
    ''' </summary>
    ''' <param name="plainText">The password value</param>
    ''' <param name="key">The clock key element value</param>
    ''' <param name="iv">The clock IV element value</param>
    ''' <returns>byte array encoding of password</returns>
    ''' <remarks>from MSDN AES Documentation</remarks>
    Public Shared Function EncryptStringToBytes(ByVal plainText As String, ByVal Key() As Byte, ByVal IV() As Byte) As Byte()
        ' Check arguments.
        If plainText Is Nothing OrElse plainText.Length <= 0 Then
            Throw New ArgumentNullException("plainText")
        End If
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If

        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If

        ' Declare the array of bytes that holds the encrypted data.
        Dim encrypted() As Byte
        ' Create an Aes object
        ' with the specified key and IV.
        Using AesCrypt As Aes = System.Security.Cryptography.Aes.Create
            AesCrypt.Mode = CipherMode.ECB
            AesCrypt.Key = Key
            AesCrypt.IV = IV
            ' Create an encryptor to perform the stream transform.
            Dim encryptor As ICryptoTransform = AesCrypt.CreateEncryptor(AesCrypt.Key, AesCrypt.IV)
            ' Create the streams used for encryption.
            Using msEncrypt As New MemoryStream
                Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                    Using swEncrypt As New StreamWriter(csEncrypt)
                        'Write all data to the stream.
                        swEncrypt.Write(plainText)
                    End Using
                    encrypted = msEncrypt.ToArray()
                End Using
            End Using
        End Using

        ' Return the encrypted bytes from the memory stream.
        Return encrypted
    End Function

    ''' <summary>
    ''' decrypt a byte array password string using the AES key and IV
    ''' This will be used by the clock driver, permits a round trip test of commands
    ''' </summary>
    ''' <param name="cipherText">The password byte array</param>
    ''' <param name="Key">The clock key element value = SerNo + PRIRORIO + macAddr</param>
    ''' <param name="IV">The clock IV element value</param>
    ''' <returns>The decrypted password string</returns>
    ''' <remarks>Adopted from MSDN Encryption documentation</remarks>
    Public Shared Function DecryptStringFromBytes(ByVal cipherText() As Byte, ByVal Key() As Byte, ByVal IV() As Byte) As String
        ' Check arguments.
        If cipherText Is Nothing OrElse cipherText.Length <= 0 Then
            Throw New ArgumentNullException("cipherText")
        End If

        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If

        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If

        ' Declare the string used to hold  the decrypted text.
        Dim plaintext As String = Nothing
        ' Create an Aes object with the specified key and IV.
        Using aesCrypt As Aes = System.Security.Cryptography.Aes.Create()
            aesCrypt.Mode = CipherMode.ECB
            aesCrypt.Key = Key
            aesCrypt.IV = IV
            ' Create a decryptor to perform the stream transform.
            Dim decryptor As ICryptoTransform = aesCrypt.CreateDecryptor(aesCrypt.Key, aesCrypt.IV)
            ' Create the streams used for decryption.
            Using msDecrypt As New MemoryStream(cipherText)
                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                    Using srDecrypt As New StreamReader(csDecrypt)
                        ' Read the decrypted bytes from the decrypting stream
                        ' and place them in a string.
                        plaintext = srDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using

        Return plaintext
    End Function

#End Region

#Region "Public Properties"
    Public Property Password() As TCMXmlDnldParamsPassword
        Get
            Return Me.passwordField
        End Get
        Set(value As TCMXmlDnldParamsPassword)
            Me.passwordField = value
        End Set
    End Property

    Public Property DateFormat() As parametersTypeDateFormat
        Get
            Return Me.dateFormatField
        End Get
        Set(value As parametersTypeDateFormat)
            Me.dateFormatField = value
        End Set
    End Property

    Public Property TimeFormat() As parametersTypeTimeFormat
        Get
            Return Me.timeFormatField
        End Get
        Set(value As parametersTypeTimeFormat)
            Me.timeFormatField = value
        End Set
    End Property

    Public Property TimeZone() As String
        Get
            Return Me.timeZoneField
        End Get
        Set(value As String)
            Me.timeZoneField = value
        End Set
    End Property

    Public Property WelcomeMessage() As String
        Get
            Return Me.welcomeMessageField
        End Get
        Set(value As String)
            Me.welcomeMessageField = value
        End Set
    End Property

    Public Property Lunchkey() As Boolean
        Get
            Return Me.lunchkeyField
        End Get
        Set(value As Boolean)
            Me.lunchkeyField = value
        End Set
    End Property

    Public Property TransfersKey() As Boolean
        Get
            Return Me.transfersKeyField
        End Get
        Set(value As Boolean)
            Me.transfersKeyField = value
        End Set
    End Property

    Public Property TransfersJob() As Boolean
        Get
            Return Me.transfersJobField
        End Get
        Set(value As Boolean)
            Me.transfersJobField = value
        End Set
    End Property

    Public Property TransfersDept() As Boolean
        Get
            Return Me.transfersDeptField
        End Get
        Set(value As Boolean)
            Me.transfersDeptField = value
        End Set
    End Property

    Public Property DeptLength() As Integer
        Get
            Return Me.deptLengthField
        End Get
        Set(value As Integer)
            Me.deptLengthField = value
        End Set
    End Property

    Public Property JobLength() As Integer
        Get
            Return Me.jobLengthField
        End Get
        Set(value As Integer)
            Me.jobLengthField = value
        End Set
    End Property

    Public Property TipsAndGR() As Boolean
        Get
            Return Me.tipsAndGRField
        End Get
        Set(value As Boolean)
            Me.tipsAndGRField = value
        End Set
    End Property

    Public Property TipsOnly() As Boolean
        Get
            Return Me.tipsOnlyField
        End Get
        Set(value As Boolean)
            Me.tipsOnlyField = value
        End Set
    End Property

    Public Property TipsPlusGr() As Boolean
        Get
            Return Me.tipsPlusGrField
        End Get
        Set(value As Boolean)
            Me.tipsPlusGrField = value
        End Set
    End Property

    Public Property LastPunch() As Boolean
        Get
            Return Me.lastPunchField
        End Get
        Set(value As Boolean)
            Me.lastPunchField = value
        End Set
    End Property

    Public Property PinEntry() As Boolean
        Get
            Return Me.pinEntryField
        End Get
        Set(value As Boolean)
            Me.pinEntryField = value
        End Set
    End Property

    Public Property CurrencySymbol() As parametersTypeCurrencySymbol
        Get
            Return Me.currencySymbolField
        End Get
        Set(value As parametersTypeCurrencySymbol)
            Me.currencySymbolField = value
        End Set
    End Property

    Public Property RepunchInterval() As Integer
        Get
            Return Me.repunchIntervalField
        End Get
        Set(value As Integer)
            Me.repunchIntervalField = value
        End Set
    End Property

    Public Property Enrollment() As Integer
        Get
            Return Me.enrollmentField
        End Get
        Set(value As Integer)
            Me.enrollmentField = value
        End Set
    End Property

    Public Property ParameterSource() As parametersTypeParameterSource
        Get
            Return Me.parameterSourceField
        End Get
        Set(value As parametersTypeParameterSource)
            Me.parameterSourceField = value
        End Set
    End Property

#End Region

End Class

#End Region

#Region "Enumerations"
Public Enum parametersTypeCurrencySymbol
    USD
    AUD
    GBP
    EUR
End Enum

Public Enum parametersTypeDateFormat
    <System.Xml.Serialization.XmlEnumAttribute("DD/MM/YY")> _
    DDMMYY
    <System.Xml.Serialization.XmlEnumAttribute("MM/DD/YY")> _
    MMDDYY
End Enum

Public Enum parametersTypeParameterSource
    TCM
    PRIRORIO
    CLK
End Enum

Public Enum parametersTypeTimeFormat
    <System.Xml.Serialization.XmlEnumAttribute("12HR")> _
    Item12HR
    <System.Xml.Serialization.XmlEnumAttribute("24HR")> _
    Item24HR
End Enum

#End Region
