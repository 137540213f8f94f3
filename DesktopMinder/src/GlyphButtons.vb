Friend NotInheritable Class GlyphButtons

    'Make a button that shows only a glyph read as a NORMAL control: bold when enabled and
    'regular, in the grey disabled text colour, when disabled. Keep this hook persistent so a
    'program can toggle the button's Enabled freely. Fires on every actual change plus once
    'when called.
    Private Sub New()
    End Sub

    Public Shared Sub Keep(ByVal Button As System.Windows.Forms.Button)
        If Button Is Nothing Then Return
        ' The handlers keep a reference to the button until it is disposed, and each further Keep
        ' call adds another pair.
        AddHandler Button.EnabledChanged, Sub() Lit(Button)
        ' Let the disabled glyph read as the normal control and paint it in the normal disabled
        ' text colour over the button's own background.
        AddHandler Button.Paint, AddressOf Grayed
        ' EnabledChanged fires only on a change, so the current state is styled once here.
        Lit(Button)
    End Sub

    Public Shared Sub Keep(ByVal Button As System.Windows.Forms.ToolStripButton)
        If Button Is Nothing Then Return
        AddHandler Button.EnabledChanged, Sub() Lit(Button)
        Lit(Button)
    End Sub

    'Restyle a button by its Enabled state.
    Private Shared Sub Lit(ByVal Button As System.Windows.Forms.Button)
        Try
            Button.Font = Weighted(Button.Font, Button.Enabled)
            Button.ForeColor = If(Button.Enabled, System.Drawing.SystemColors.ControlText, System.Drawing.SystemColors.GrayText)
            ' Repaint so Grayed sees the new state.
            Button.Invalidate()
        Catch ' best effort -- cosmetic only, never let a styling hiccup throw
        End Try
    End Sub

    Private Shared Sub Lit(ByVal Button As System.Windows.Forms.ToolStripButton)
        Try
            Button.Font = Weighted(Button.Font, Button.Enabled)
            Button.ForeColor = If(Button.Enabled, System.Drawing.SystemColors.ControlText, System.Drawing.SystemColors.GrayText)
        Catch
        End Try
    End Sub

    'Same face and size, but bold when enabled and regular when disabled.
    'Returns Now_ when the weight already matches, else a fresh font.
    Private Shared Function Weighted(ByVal Now_ As System.Drawing.Font, ByVal Enabled As Boolean) As System.Drawing.Font
        Dim style As System.Drawing.FontStyle = If(Enabled, System.Drawing.FontStyle.Bold, System.Drawing.FontStyle.Regular)
        ' The whole Style is compared, so a Bold Italic font comes back as plain Bold or Regular.
        If Now_.Style = style Then Return Now_
        Return New System.Drawing.Font(Now_.FontFamily, Now_.Size, style, System.Drawing.GraphicsUnit.Point)
    End Function

    ' Replace the disabled drawing (a thin, faint glyph) with a clearly-grey one.
    Private Shared Sub Grayed(ByVal Sender As Object, ByVal E As System.Windows.Forms.PaintEventArgs)
        Try
            Dim b As System.Windows.Forms.Button = CType(Sender, System.Windows.Forms.Button)
            If b.Enabled Then Return
            Using fill As New System.Drawing.SolidBrush(b.BackColor)
                ' Fill with BackColor first to erase what was already drawn. The text is then
                ' centred on one line, ignoring TextAlign.
                E.Graphics.FillRectangle(fill, b.ClientRectangle)
            End Using
            System.Windows.Forms.TextRenderer.DrawText(E.Graphics, b.Text, b.Font, b.ClientRectangle, System.Drawing.SystemColors.GrayText, System.Windows.Forms.TextFormatFlags.HorizontalCenter Or System.Windows.Forms.TextFormatFlags.VerticalCenter Or System.Windows.Forms.TextFormatFlags.SingleLine Or System.Windows.Forms.TextFormatFlags.NoPadding)
        Catch ' best effort -- cosmetic only, never let a paint hiccup throw
        End Try
    End Sub

End Class
