Namespace My

    Partial Friend Class MyApplication

        ' Prepares the program's services, then decides whether it is to run at all:
        ' it may be uninstalling, another copy may already be running, or an update
        ' may still be finishing.
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Try
                ' Relative paths resolve against the program folder; failure is ignored.
                IO.Directory.SetCurrentDirectory(AppContext.BaseDirectory)
            Catch ex As Exception
            End Try
            FenreVel.MagickNative.Ready()
            FenreVel.ToolTips.ServeAllMenus()
            FenreVel.MailCharsets.Ready()
            ExitNotes.Install()
            Helpers.Wire()
            ' A delegate, so the preference is read on each call, not fixed now.
            FenreVel.MediaBox.SoftwareDecoding = Function() Preferences.DecodeFilmsOnProcessor

            ' Checked before the instance claim, so it proceeds even with another copy running;
            ' cancelling skips the main window.
            If Uninstalling.Requested() Then
                Uninstalling.Begin()
                e.Cancel = True
                Return
            End If
            If Not SingleInstance.Claim() Then
                SingleInstance.WakeTheOther()
                e.Cancel = True
                Return
            End If
            If Updating.FinishWaitingAtStart() Then
                e.Cancel = True
                Return
            End If

            SettingsShortcuts.Ready()
            PimFolders.Ready()
            PimFolders.TakeInContacts("")
            DocumentFaces.Start()
        End Sub

    End Class

End Namespace
