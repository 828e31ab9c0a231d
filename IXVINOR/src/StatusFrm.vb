Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security
Imports System
Public Class StatusFrm

    Public Delegate Sub StatusNoParmsDelegate()
    Public Delegate Sub StatusMsgUpdateDelegate(ByVal msg As String, ByVal delay As Integer)
    Public Delegate Sub StatusSetProgressBarDelegate(ByVal value As Integer)
    Public Delegate Sub StatusTitleUpdateDelegate(ByVal msg As String)
    'System menu member variables and declarations here
    'VB Constants
    Private Const WM_SYSCOMMAND As Long = 274 '&H112
    Private Const WM_CLOSE As Long = 16 '&H10
    'Constants you can use with SC_Close
    Private Const SC_CLOSE As Integer = 61536 '&HF060
    'Determine what is enabled/disabled
    Private Const MF_BYCOMMAND As Integer = &H0
    Private Const MF_GRAYED As Integer = 1
    Private Const MF_ENABLED As Integer = &H0

    Private Declare Function GetSystemMenu Lib "user32" (ByVal hwnd As Integer, ByVal revert As Integer) As Integer
    Private Declare Function EnableMenuItem Lib "user32" (ByVal menu As Integer, ByVal ideEnableItem As Integer, ByVal enable As Integer) As Integer

    'Keep track if the user clicked  the cancel button
    Public Canceled As Boolean = False

    Public WriteOnly Property StatusMessage As String
        Set(value As String)
            Try

                StatusMsgLLbl.Text = value

                If StatusMsgLLbl.IsHandleCreated Then
                    If Me.IsHandleCreated Then
                        Me.Invalidate()
                    Else
                        Debug.WriteLine("No Dialog Window Handle in StatusMessage")
                    End If
                Else
                    Debug.WriteLine("No Status Label Window Handle in StatusMessage")
                End If
            Catch ex As Exception
                Debug.WriteLine(ex.Message)
            End Try

        End Set
    End Property
    Public Sub SetTitle(title As String)
        If Me.InvokeRequired Then
            BeginInvoke(New StatusTitleUpdateDelegate(AddressOf SetTitle), title)
        Else
            Me.Text = title
        End If
    End Sub

    Public Sub SetPrograssBar(value As Integer)
        If Me.InvokeRequired Then
            BeginInvoke(New StatusSetProgressBarDelegate(AddressOf SetPrograssBar), value)
        Else
            ProgressBar1.Value = value
        End If
    End Sub

    Public Sub SetMessage(msg As String, Optional delay As Integer = 0)
        Try
            'Use a delegate and begin invoke to prevent the secondary threads from being terminated.
            '   with a .NET TaskScheduler() exception
            If (Me.InvokeRequired) Then
                Dim ar As IAsyncResult = BeginInvoke(New StatusMsgUpdateDelegate(AddressOf SetMessage), msg, 0)
                If delay > 0 Then
                    Threading.Thread.Sleep(delay * 1000)
                End If
            Else
                MyClass.StatusMessage = msg
                If delay > 0 Then Threading.Thread.Sleep(delay * 1000)
            End If
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try

    End Sub

    Public Shadows Sub Close()
        If (Me.InvokeRequired) Then
            BeginInvoke(New StatusNoParmsDelegate(AddressOf Close))
        Else
            MyBase.Close()
        End If
    End Sub

    Public Shared Sub Disable(form As Form)
        Dim hSysMenu As Integer = GetSystemMenu(form.Handle.ToInt32(), 0)
        Dim menuItemStatus As Integer = EnableMenuItem(hSysMenu, SC_CLOSE, MF_GRAYED)
        Select Case menuItemStatus
            Case MF_BYCOMMAND
                Exit Select
            Case MF_GRAYED
                Exit Select
        End Select
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_SYSCOMMAND And CInt(m.WParam) = SC_CLOSE Then
            Debug.WriteLine(String.Format("System Command Received: Msg={0} WParam = {1} LParam={2}", m.Msg.ToString(), m.WParam.ToString(), m.LParam.ToString()))
            Exit Sub
        End If
        MyBase.WndProc(m)
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        'Default to having no progress bar or cancel button.  If they are needed then specify the
        'overloaded constructor
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(canCancel As Boolean, showProgress As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        EnableCancel = canCancel
        EnableProgress = showProgress

    End Sub

    '***********************************************************************************
    '* Description:
    '*     Form_Load event handler to disable the Close button in the system menu.
    '* Returns:
    '*     Nothing
    '***********************************************************************************\
    Private Sub StatusFrm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Disable(Me)
    End Sub

    Private Sub StatusFrm_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        Disable(Me)
    End Sub

    Private Property EnableProgress As Boolean
        Get
            Return ProgressBar1.Enabled
        End Get
        Set(value As Boolean)
            'Even when I set it to invisible The Progress bar still draws the default when 
            'enabled is False.  It paints the bar with solid black.  This makes it look 
            'like the progress bar is disabled.
            ProgressBar1.Enabled = True
            ProgressBar1.Visible = True
        End Set
    End Property
    Private Property EnableCancel As Boolean
        Get
            Return btnCancel.Enabled
        End Get
        Set(value As Boolean)
            btnCancel.Enabled = value
            btnCancel.Visible = value
        End Set
    End Property

#Region "Private Event Handlers"

    '***********************************************************************************
    '* Description:
    '*     Event handler to cancel support for the Cancel button if it exists.
    '* Parameters:
    '*     Sender - Standard Event Handler parameter
    '*     e - Standard Event Handler parameter
    '* Returns:
    '*     Nothing
    '***********************************************************************************\
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Canceled = True
    End Sub

#End Region


End Class
