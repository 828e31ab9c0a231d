' Data holder whose public fields bundle a target clock, status form, wait limit and results.
Option Compare Text
Public Class ClockConnectInfo
    Public EngineName As String
    Public TargetClock As General.Clock
    Public UpDateDlg As StatusFrm
    Public MaxWaitTime As Integer
    Public FoundClock As IXVINOR.GalveLor.ClockDetails
    Public Result As Integer
End Class
