''' <summary>
''' The main window as the program opens it: its Load builds the left menu, and each entry
''' shows its screen.
''' </summary>
<Collection("Program folder")>
Public Class NavigationTests
    Implements IDisposable

    Public Sub New()
        DatabaseTests.Cleanup()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DatabaseTests.Cleanup()
    End Sub

    <Fact>
    Public Sub EachMainMenuEntry_ShowsItsScreen()
        Using form As New MainForm
            form.Show()
            Application.DoEvents()
            ' Load created the database and opened Home with its four steps.
            Assert.True(File.Exists(General.GetDBSource()))
            Assert.True(Ctl(form, "pnlStartup").Visible)
            Assert.True({"pbxStep1", "pbxStep2", "pbxStep3", "pbxStep4"}.All(Function(p) Ctl(form, p).Visible))

            Dim links = form.Controls.OfType(Of LinkLabel)().Where(Function(l) "mainmenu".Equals(l.Tag)).ToList
            Assert.Equal({"Home", "Timeclock Connections", "Timeclock Setup", "Collection Schedule", "Cloud Upgrade", "Advanced Settings"},
                         links.OrderBy(Function(l) l.Top).Select(Function(l) l.Text).ToArray)

            Dim screens As New Dictionary(Of String, String) From {
                {"Timeclock Connections", "pnlTimeclockConnections"}, {"Timeclock Setup", "pnlTimeclockSetup"},
                {"Collection Schedule", "pnlCollSchedule"}, {"Cloud Upgrade", "pnlRegisterClock"},
                {"Advanced Settings", "pnlAdvancedSettings"}, {"Home", "pnlStartup"}}
            For Each entry In screens
                ' The menu is drawn anew for each screen, so the link is looked up each time.
                Click(form.Controls.OfType(Of LinkLabel)().First(Function(l) l.Text = entry.Key))
                Assert.True(Ctl(form, entry.Value).Visible, entry.Key)
                For Each other In screens.Values.Where(Function(v) v <> entry.Value And v <> "pnlAdvancedSettings")
                    Assert.False(Ctl(form, other).Visible, entry.Key & " also shows " & other)
                Next
            Next

            ' A submenu entry of Advanced Settings opens its page in the work area.
            Click(form.Controls.OfType(Of LinkLabel)().First(Function(l) l.Text = "Advanced Settings"))
            Dim subMenu = Ctl(form, "pnlSubMenu")
            Click(subMenu.Controls.OfType(Of Button)().First(Function(b) b.Text = "Configure AEE"))
            Assert.True(Ctl(form, "pnlConfigureAEE").Visible)

            ' About names the version of the window's title.
            Click(Ctl(form, "Button1"))
            Using about = Application.OpenForms.OfType(Of AboutTCM).Single
                Assert.EndsWith(" 5.1.1", form.Text)
                Assert.StartsWith("PRIRORIO Time Collection Manager - Version  5.1.1 - Date", about.Controls.Find("lblAboutTCM", True).Single.Text)
            End Using
        End Using
    End Sub
End Class
