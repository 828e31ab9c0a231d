' Customizes application startup by holding the splash screen for a minimum time and, on a second
' launch, activating the running main form.
Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Function OnInitialize(ByVal commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
            ' Wait at least three seconds
            My.Application.MinimumSplashScreenDisplayTime = 3000

            ' The base call continues normal startup, and its return value decides whether the
            ' application goes on running.
            Return MyBase.OnInitialize(commandLineArgs)
        End Function

        Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            ' The new launch's arguments in e are ignored.
            My.Application.MainForm.Activate()
        End Sub
    End Class


End Namespace
