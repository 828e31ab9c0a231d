' Runs one scheduled collect-and-send pass. Unless a firmware update is in progress, it marks the
' manager as running, clears the clock selection, loads settings and transmits punches. It then
' records the result in the comm error flag before clearing the running mark. The settings class
' supplies one shared synchronized instance and, in Windows Forms builds, saves settings at
' shutdown.
Imports IXVINOR

Module ComMgr

    Sub Main()

        Dim bConfFound As Boolean = False

        debugWTL(DebugLevels.Critical, "   Com Mgr Started for Scheduled Collect/Send")

        ' A firmware update takes precedence, so the pass logs and returns without changing the
        ' running flag or the error flag.
        If UpdatingFirmware() Then
            debugWTL(DebugLevels.Critical, "Collection called during firmware update. Exiting with no action.")
        Else
            ' The running mark is cleared only after both result branches finish.
            ComMgrRunning = True
            selectedClocks = Nothing
            InitMySettings()

            ' Any zero return counts as success, even when nothing was sent. bConfFound starts
            ' False, so the confirmation is logged only if SendADP sets it.
            If (SendADP(bConfFound) = 0) Then ' send all GotClocks to ADP
                SetCommErrorFlag(False)
                If bConfFound = True Then
                    debugWTL(DebugLevels.Critical, "Punch transmit successful. Confirmation number = " & myConf)
                Else
                    debugWTL(DebugLevels.Critical, "Collection complete. No punches found.")
                End If
            Else
                debugWTL(DebugLevels.Critical, ("...Found comm error. Creating file " & schedCommErrNotifyFlagFile))
                debugWTL(DebugLevels.Critical, "Error on Punch Transmit, check log.")
                SetCommErrorFlag(True)
            End If
            ComMgrRunning = False
        End If

    End Sub

End Module

Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        ''' <summary>
        ''' Synchronized wraps the single instance so that access to it from several threads is
        ''' serialized.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               ' The outer test skips the lock once the handler exists. The inner test stops two
               ' threads from both attaching it.
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace
