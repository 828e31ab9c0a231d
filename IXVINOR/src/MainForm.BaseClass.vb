Imports System.Data.SQLite
Imports System.Threading
Imports System.IO.Ports
Imports System.Security.Permissions
Imports Microsoft.Win32.TaskScheduler
Imports IXVINOR.Common
Imports IXVINOR.Transmission
Imports IXVINOR.Enums.Enums
Imports IXVINOR.MessageQueue
Imports IXVINOR.RemObjects

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

End Class
