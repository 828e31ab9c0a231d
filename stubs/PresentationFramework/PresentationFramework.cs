// Stand-in for the two WPF (PresentationFramework) members IXVINOR's main window uses:
// System.Windows.MessageBox and Microsoft.Win32.OpenFileDialog. WPF does not run on Mono, so these
// show the Windows Forms dialogs instead.
using System;
using WinForms = System.Windows.Forms;

namespace System.Windows
{
    public enum MessageBoxButton { OK = 0, OKCancel = 1, YesNoCancel = 3, YesNo = 4 }
    public enum MessageBoxResult { None = 0, OK = 1, Cancel = 2, Yes = 6, No = 7 }

    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText, string caption = "", MessageBoxButton button = MessageBoxButton.OK) =>
            (MessageBoxResult)(int)WinForms.MessageBox.Show(messageBoxText, caption, (WinForms.MessageBoxButtons)(int)button);
    }
}

namespace Microsoft.Win32
{
    public class OpenFileDialog
    {
        public string Filter { get; set; }
        public string InitialDirectory { get; set; }
        public string FileName { get; set; } = "";

        public bool? ShowDialog()
        {
            using (var dlg = new WinForms.OpenFileDialog { Filter = Filter, InitialDirectory = InitialDirectory, FileName = FileName })
            {
                bool ok = dlg.ShowDialog() == WinForms.DialogResult.OK;
                if (ok) FileName = dlg.FileName;
                return ok;
            }
        }
    }
}
