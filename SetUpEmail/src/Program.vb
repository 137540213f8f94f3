Imports FenreVel
Imports System.Windows.Forms

Public Module Program

   <STAThread>
   Public Sub Main()
      Application.EnableVisualStyles()
      ' Must run before any window is created, or it throws.
      Application.SetCompatibleTextRenderingDefault(False)

      'If we're told to edit an existing mailbox, open the wizard with that account so the
      'user can change just what needs changing, rather than running the whole setup again.
      Try
         Dim inArgs = New CommandLineArgs
         Dim inputFile As String = inArgs.InputFile
         Dim acct As MailAccount = Nothing
         If Not String.IsNullOrWhiteSpace(inputFile) Then
            ' A path that is not an existing folder skips Read and gets the same notice as a
            ' folder that Read returns Nothing for.
            acct = If(System.IO.Directory.Exists(inputFile), MailAccount.Read(inputFile), Nothing)
            If acct Is Nothing Then
               MessageBox.Show(inputFile & vbCrLf _
                               & vbCrLf _
                               & "is not a mailbox, so there are no settings to change.", "Mailbox Settings", MessageBoxButtons.OK, MessageBoxIcon.Information)
               Exit Sub
            End If
         End If
         ' With no input path, acct stays Nothing, so the wizard runs a fresh setup.
         Application.Run(New Wizard(acct))
      Catch ex As Exception
         MessageBox.Show("Set Up Email could not start." & vbCrLf _
                         & vbCrLf _
                         & ex.Message, "Set Up Email", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      End Try

   End Sub

End Module
