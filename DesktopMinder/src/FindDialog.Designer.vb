<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FindDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lbl_FindWhat = New Label()
        FindWhat = New TextBox()
        lbl_ReplaceWith = New Label()
        ReplaceWith = New TextBox()
        chk_MatchCase = New CheckBox()
        chk_WholeWord = New CheckBox()
        chk_Upward = New CheckBox()
        lbl_Use = New Label()
        chk_Plain = New RadioButton()
        chk_Wildcards = New RadioButton()
        chk_Regular = New RadioButton()
        chk_Highlight = New CheckBox()
        lbl_Status = New Label()
        cmd_FindNext = New Button()
        cmd_Replace = New Button()
        cmd_ReplaceAll = New Button()
        cmd_Close = New Button()
        SuspendLayout()
        ' 
        ' lbl_FindWhat
        ' 
        lbl_FindWhat.Location = New Point(14, 14)
        lbl_FindWhat.Name = "lbl_FindWhat"
        lbl_FindWhat.Size = New Size(84, 23)
        lbl_FindWhat.TabIndex = 0
        lbl_FindWhat.Text = "Find what"
        lbl_FindWhat.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' FindWhat
        ' 
        FindWhat.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        FindWhat.Location = New Point(100, 14)
        FindWhat.Name = "FindWhat"
        FindWhat.Size = New Size(336, 23)
        FindWhat.TabIndex = 1
        ' 
        ' lbl_ReplaceWith
        ' 
        lbl_ReplaceWith.Location = New Point(14, 44)
        lbl_ReplaceWith.Name = "lbl_ReplaceWith"
        lbl_ReplaceWith.Size = New Size(84, 23)
        lbl_ReplaceWith.TabIndex = 2
        lbl_ReplaceWith.Text = "Replace with"
        lbl_ReplaceWith.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' ReplaceWith
        ' 
        ReplaceWith.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ReplaceWith.Location = New Point(100, 44)
        ReplaceWith.Name = "ReplaceWith"
        ReplaceWith.Size = New Size(336, 23)
        ReplaceWith.TabIndex = 3
        ' 
        ' chk_MatchCase
        ' 
        chk_MatchCase.Location = New Point(100, 76)
        chk_MatchCase.Name = "chk_MatchCase"
        chk_MatchCase.Size = New Size(100, 22)
        chk_MatchCase.TabIndex = 4
        chk_MatchCase.Text = "Match &case"
        chk_MatchCase.UseVisualStyleBackColor = True
        ' 
        ' chk_WholeWord
        ' 
        chk_WholeWord.Location = New Point(206, 76)
        chk_WholeWord.Name = "chk_WholeWord"
        chk_WholeWord.Size = New Size(104, 22)
        chk_WholeWord.TabIndex = 5
        chk_WholeWord.Text = "&Whole word"
        chk_WholeWord.UseVisualStyleBackColor = True
        ' 
        ' chk_Upward
        ' 
        chk_Upward.Location = New Point(316, 76)
        chk_Upward.Name = "chk_Upward"
        chk_Upward.Size = New Size(120, 22)
        chk_Upward.TabIndex = 6
        chk_Upward.Text = "Search &up"
        chk_Upward.UseVisualStyleBackColor = True
        ' 
        ' lbl_Use
        ' 
        lbl_Use.Location = New Point(14, 104)
        lbl_Use.Name = "lbl_Use"
        lbl_Use.Size = New Size(84, 22)
        lbl_Use.TabIndex = 7
        lbl_Use.Text = "Read as"
        lbl_Use.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' chk_Plain
        ' 
        chk_Plain.Location = New Point(100, 104)
        chk_Plain.Name = "chk_Plain"
        chk_Plain.Size = New Size(84, 22)
        chk_Plain.TabIndex = 8
        chk_Plain.Text = "&Plain text"
        chk_Plain.UseVisualStyleBackColor = True
        ' 
        ' chk_Wildcards
        ' 
        chk_Wildcards.Location = New Point(186, 104)
        chk_Wildcards.Name = "chk_Wildcards"
        chk_Wildcards.Size = New Size(126, 22)
        chk_Wildcards.TabIndex = 9
        chk_Wildcards.Text = "Wil&dcards (* and ?)"
        chk_Wildcards.UseVisualStyleBackColor = True
        ' 
        ' chk_Regular
        ' 
        chk_Regular.Location = New Point(314, 104)
        chk_Regular.Name = "chk_Regular"
        chk_Regular.Size = New Size(126, 22)
        chk_Regular.TabIndex = 10
        chk_Regular.Text = "Regular &expression"
        chk_Regular.UseVisualStyleBackColor = True
        ' 
        ' chk_Highlight
        ' 
        chk_Highlight.Location = New Point(100, 132)
        chk_Highlight.Name = "chk_Highlight"
        chk_Highlight.Size = New Size(200, 22)
        chk_Highlight.TabIndex = 11
        chk_Highlight.Text = "&Highlight all matches"
        chk_Highlight.UseVisualStyleBackColor = True
        ' 
        ' lbl_Status
        ' 
        lbl_Status.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lbl_Status.AutoEllipsis = True
        lbl_Status.ForeColor = Color.DimGray
        lbl_Status.Location = New Point(14, 164)
        lbl_Status.Name = "lbl_Status"
        lbl_Status.Size = New Size(422, 22)
        lbl_Status.TabIndex = 12
        lbl_Status.Text = ""
        lbl_Status.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cmd_FindNext
        ' 
        cmd_FindNext.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmd_FindNext.Location = New Point(88, 196)
        cmd_FindNext.Name = "cmd_FindNext"
        cmd_FindNext.Size = New Size(90, 27)
        cmd_FindNext.TabIndex = 13
        cmd_FindNext.Text = "Find &Next"
        cmd_FindNext.UseVisualStyleBackColor = True
        ' 
        ' cmd_Replace
        ' 
        cmd_Replace.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmd_Replace.Location = New Point(184, 196)
        cmd_Replace.Name = "cmd_Replace"
        cmd_Replace.Size = New Size(80, 27)
        cmd_Replace.TabIndex = 14
        cmd_Replace.Text = "&Replace"
        cmd_Replace.UseVisualStyleBackColor = True
        ' 
        ' cmd_ReplaceAll
        ' 
        cmd_ReplaceAll.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmd_ReplaceAll.Location = New Point(270, 196)
        cmd_ReplaceAll.Name = "cmd_ReplaceAll"
        cmd_ReplaceAll.Size = New Size(90, 27)
        cmd_ReplaceAll.TabIndex = 15
        cmd_ReplaceAll.Text = "Replace &All"
        cmd_ReplaceAll.UseVisualStyleBackColor = True
        ' 
        ' cmd_Close
        ' 
        cmd_Close.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmd_Close.Location = New Point(366, 196)
        cmd_Close.Name = "cmd_Close"
        cmd_Close.Size = New Size(70, 27)
        cmd_Close.TabIndex = 16
        cmd_Close.Text = "Close"
        cmd_Close.UseVisualStyleBackColor = True
        ' 
        ' FindDialog
        ' 
        AcceptButton = cmd_FindNext
        CancelButton = cmd_Close
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(450, 236)
        Controls.Add(lbl_FindWhat)
        Controls.Add(FindWhat)
        Controls.Add(lbl_ReplaceWith)
        Controls.Add(ReplaceWith)
        Controls.Add(chk_MatchCase)
        Controls.Add(chk_WholeWord)
        Controls.Add(chk_Upward)
        Controls.Add(lbl_Use)
        Controls.Add(chk_Plain)
        Controls.Add(chk_Wildcards)
        Controls.Add(chk_Regular)
        Controls.Add(chk_Highlight)
        Controls.Add(lbl_Status)
        Controls.Add(cmd_FindNext)
        Controls.Add(cmd_Replace)
        Controls.Add(cmd_ReplaceAll)
        Controls.Add(cmd_Close)
        Font = New Font("Segoe UI", 9F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "FindDialog"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Text = "Find"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lbl_FindWhat As Label
    Friend WithEvents FindWhat As TextBox
    Friend WithEvents lbl_ReplaceWith As Label
    Friend WithEvents ReplaceWith As TextBox
    Friend WithEvents chk_MatchCase As CheckBox
    Friend WithEvents chk_WholeWord As CheckBox
    Friend WithEvents chk_Upward As CheckBox
    Friend WithEvents lbl_Use As Label
    Friend WithEvents chk_Plain As RadioButton
    Friend WithEvents chk_Wildcards As RadioButton
    Friend WithEvents chk_Regular As RadioButton
    Friend WithEvents chk_Highlight As CheckBox
    Friend WithEvents lbl_Status As Label
    Friend WithEvents cmd_FindNext As Button
    Friend WithEvents cmd_Replace As Button
    Friend WithEvents cmd_ReplaceAll As Button
    Friend WithEvents cmd_Close As Button
End Class
