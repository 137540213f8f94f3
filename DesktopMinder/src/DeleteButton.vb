''' <summary>
''' Builds the delete button in two forms that share one name, glyph and tip: a plain Button docked
''' left for panels, and a ToolStripButton aligned right for tool strips. Both start disabled, are
''' passed to GlyphButtons.Keep, and run the given action when clicked.
''' </summary>
Public NotInheritable Class DeleteButton

    ''' <summary>
    ''' Shown in SettingsShortcuts.GlyphFace; AccessibleName carries the tip so the button also has
    ''' a name in words.
    ''' </summary>
    Public Const Glyph As String = ChrW(&HE74D)

    ''' <summary>
    ''' Both forms use this name, so a lookup by name finds either one.
    ''' </summary>
    Public Const ButtonName As String = "Delete"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Tips and Does may be Nothing, giving no tooltip or no click handler; callers must enable the
    ''' button themselves.
    ''' </summary>
    Friend Shared Function Docked(Tips As ToolTip, Tip As String, Does As Action) As Button
        ' With TabStop False the button is skipped by Tab, and with CausesValidation False a click
        ' does not validate the control that loses focus.
        Dim Made As New Button With {
            .Name = ButtonName,
            .AccessibleName = Tip,
            .Text = Glyph,
            .Dock = DockStyle.Left,
            .Width = 30,
            .Font = New Font(SettingsShortcuts.GlyphFace, 10, FontStyle.Regular, GraphicsUnit.Point),
            .TextAlign = ContentAlignment.MiddleCenter,
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = True,
            .TabStop = False,
            .CausesValidation = False,
            .Enabled = False
        }
        ' Removes the flat border, leaving only the glyph.
        Made.FlatAppearance.BorderSize = 0
        GlyphButtons.Keep(Made)
        If Tips IsNot Nothing Then Tips.SetToolTip(Made, Tip)
        If Does IsNot Nothing Then AddHandler Made.Click, Sub(Sender As Object, E As EventArgs) Does.Invoke()
        Return Made
    End Function

    ''' <summary>
    ''' The tip goes in ToolTipText, so no ToolTip component is needed here; AutoSize False keeps
    ''' the 26 by 20 size.
    ''' </summary>
    Friend Shared Function Pinned(Tip As String, Does As Action) As ToolStripButton
        Dim Made As ToolStripButton = New ToolStripButton With {
            .Name = ButtonName,
            .AccessibleName = Tip,
            .ToolTipText = Tip,
            .Text = Glyph,
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Font = New Font(SettingsShortcuts.GlyphFace, 9, FontStyle.Regular, GraphicsUnit.Point),
            .Alignment = ToolStripItemAlignment.Right,
            .AutoSize = False,
            .Size = New Size(26, 20),
            .Margin = New Padding(0, 0, 2, 0),
            .Enabled = False,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        GlyphButtons.Keep(Made)
        If Does IsNot Nothing Then AddHandler Made.Click, Sub(Sender As Object, E As EventArgs) Does.Invoke()
        Return Made
    End Function

End Class
