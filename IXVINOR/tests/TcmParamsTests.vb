Imports System.Xml.Linq

Public Class TcmParamsTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "IXVINOR.Tests." & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Each setting differs from its default where it can (European dates, 24-hour time, lunch key
    ''' on, pound currency, repunch 7), so every XML element below shows the clock's value, not a
    ''' default.
    ''' </summary>
    Private Shared Function SampleClock() As General.Clock
        Dim clk As New General.Clock
        General.defaultClockVal(clk)
        clk.ClockID = "TST00002"
        clk.ClockSerial = "4711"
        clk.CommType = "E"
        clk.DateFormat = General.DATEFORMATEU
        clk.TimeFormat = General.TIMEFORMAT24
        clk.TimeZone = "Europe/Berlin"
        clk.LunchKey = 1
        clk.CurrencySymbol = General.curPound
        clk.RepunchInterval = 7
        Return clk
    End Function

    <Fact>
    Public Sub WriteParams_WritesTheClockSettingsAsXml()
        Dim xmlFile = Path.Combine(dir, "params.xml")
        Assert.Equal(0, New TCMXmlDnldParams().WriteParams(xmlFile, SampleClock()))

        Dim root = XElement.Load(xmlFile)
        Assert.Equal("dld_parameters", root.Name.LocalName)
        Assert.Equal("DD/MM/YY", root.Element("DateFormat").Value)
        Assert.Equal("24HR", root.Element("TimeFormat").Value)
        Assert.Equal("Europe/Berlin", root.Element("TimeZone").Value)
        ' A lunch key of 1 is written as "true".
        Assert.Equal("true", root.Element("Lunchkey").Value)
        Assert.Equal("GBP", root.Element("CurrencySymbol").Value)
        Assert.Equal("7", root.Element("RepunchInterval").Value)
        ' No password set: the default one is sent, in plain text.
        Assert.Equal("0000000", root.Element("Password").Value)
        Assert.Equal("false", root.Element("Password").Attribute("encrypted").Value)
    End Sub

    <Fact>
    Public Sub TCMParamsDownload_WrapsTheXmlAsAZZDownload()
        Dim dld = Path.Combine(dir, "TST00002_TCMParams.dld")
        Assert.Equal(0, General.TCMParamsDownload(SampleClock(), True, dld))

        Dim header = File.ReadAllLines(dld)(0)
        ' Header fields are split on ChrW(&H1E). Field 0 opens with ZZDLOAD, field 2 is the path
        ' on the clock, and field 3 must parse as a positive integer.
        Dim fields = header.Split(ChrW(&H1E))
        Assert.StartsWith("ZZDLOAD", fields(0))
        Assert.Equal("1234", fields(1))
        Assert.Equal("/ucs/tcmparams.xml", fields(2))
        Assert.True(CInt(fields(3)) > 0)
        ' The temporary XML is removed once it is wrapped.
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), General.defTCMXmlParamsFile)))
    End Sub

    <Fact>
    Public Sub WriteParams_WithoutAFileName_FailsWithTheReason()
        ' An empty file name gives -1 and a reason in General.LastErrorMessage rather than an
        ' exception.
        Assert.Equal(-1, New TCMXmlDnldParams().WriteParams("", SampleClock()))
        Assert.Contains("Missing or invalid filename", General.LastErrorMessage)
    End Sub

    <Fact>
    Public Sub SetupLines_FollowTheClockType_AndTakeTheEnrollmentWhereTheFieldIs()
        ' Falcon versions start with P too; only PSF marks an S700.
        Assert.Equal(General.TerminalType.Falcon, General.TerminalTypeFromTerminalInfo("P8500CH_R_15-00-13-P_2.24.1/SYS-D_1.62.00-A_2.05.22T"))
        ' Only the PSF prefix marks an S700. The Falcon string also starts with P.
        Assert.Equal(General.TerminalType.S700, General.TerminalTypeFromTerminalInfo("PSFC707913_V4.80C"))
        Dim clk = SampleClock()
        clk.Enrollment = 1
        ' line(n) joins n fields F0 to F(n-1) with ChrW(&H1E); for example, line(3) is F0, F1 and
        ' F2 with two separators between them.
        Dim line = Function(n As Integer) String.Join(ChrW(&H1E), Enumerable.Range(0, n).Select(Function(i) "F" & i))
        ' A 10-field line keeps its 10 fields, with trailing separators trimmed. With 11 fields,
        ' the field at REGISTER_CLOCK exists and receives OneFingerReq, because Enrollment is 1.
        Assert.Equal(10, General.Build_L05C00_Cmd(clk, line(10)).TrimEnd(ChrW(&H1E)).Split(ChrW(&H1E)).Length)
        Assert.Equal(General.OneFingerReq, General.Build_L05C00_Cmd(clk, line(11)).Split(ChrW(&H1E))(General.REGISTER_CLOCK))
    End Sub
End Class
