Option Strict On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BookmarksDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Question = New Label()
        Browsers = New CheckedListBox()
        Note = New Label()
        OK = New Button()
        Cancel = New Button()
        SuspendLayout()
        ' 
        ' Question
        ' 
        Question.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Question.Location = New Point(14, 12)
        Question.Name = "Question"
        Question.Size = New Size(392, 36)
        Question.TabIndex = 0
        Question.Text = "Copy the bookmarks from these browsers on to the Internet desktop, " &
    "as shortcuts in the folders they are kept in?"
        ' 
        ' Browsers
        ' 
        Browsers.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Browsers.CheckOnClick = True
        Browsers.FormattingEnabled = True
        Browsers.IntegralHeight = False
        Browsers.Location = New Point(14, 54)
        Browsers.Name = "Browsers"
        Browsers.Size = New Size(392, 132)
        Browsers.TabIndex = 1
        ' 
        ' Note
        ' 
        Note.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
        Note.ForeColor = Color.DimGray
        Note.Location = New Point(14, 194)
        Note.Name = "Note"
        Note.Size = New Size(392, 34)
        Note.TabIndex = 2
        Note.Text = "An address kept by more than one browser is copied once. Cancel adds no de" &
    "sktop."
        ' 
        ' OK
        ' 
        OK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        OK.Location = New Point(230, 236)
        OK.Name = "OK"
        OK.Size = New Size(84, 28)
        OK.TabIndex = 3
        OK.Text = "OK"
        OK.UseVisualStyleBackColor = True
        ' 
        ' Cancel
        ' 
        Cancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Cancel.DialogResult = DialogResult.Cancel
        Cancel.Location = New Point(322, 236)
        Cancel.Name = "Cancel"
        Cancel.Size = New Size(84, 28)
        Cancel.TabIndex = 4
        Cancel.Text = "Cancel"
        Cancel.UseVisualStyleBackColor = True
        ' 
        ' BookmarksDialog
        ' 
        AcceptButton = OK
        CancelButton = Cancel
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(420, 276)
        Controls.Add(Question)
        Controls.Add(Browsers)
        Controls.Add(Note)
        Controls.Add(OK)
        Controls.Add(Cancel)
        Font = New Font("Segoe UI", 9F)
        MinimizeBox = False
        MinimumSize = New Size(360, 260)
        Name = "BookmarksDialog"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Bookmarks"
        ResumeLayout(False)
    End Sub

    Friend WithEvents Question As Label
    Friend WithEvents Browsers As CheckedListBox
    Friend WithEvents Note As Label
    Friend WithEvents OK As Button
    Friend WithEvents Cancel As Button
End Class
