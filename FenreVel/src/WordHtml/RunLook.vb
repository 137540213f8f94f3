' Holds one run's character formatting as plain public fields, with a copy method and a
' field-by-field test of whether two runs look the same.
Namespace WordHtml

    Friend NotInheritable Class RunLook
        Public Bold, Italic As Integer
        Public Strike, DStrike As Integer
        Public Caps, SmallCaps, Vanish As Integer
        Public Underline As String = ""
        Public VertAlign As String = ""
        Public Color As String = ""
        Public Size As Integer
        Public Font As String = ""
        Public Highlight As String = ""
        Public Shade As String = ""
        Public CharStyle As String = ""
        Public Key As String = ""

        Public Function Clone() As RunLook
            ' MemberwiseClone makes a shallow copy, but every field is an Integer or a String, so
            ' the copy shares nothing mutable with the source and can be changed freely.
            Return CType(MemberwiseClone(), RunLook)
        End Function

        Public Function SameAs(o As RunLook) As Boolean
            ' Every field must match. Only Font ignores case, so "Arial" and "ARIAL" count as the
            ' same, while the other strings use the plain = operator. Passing Nothing raises a
            ' NullReferenceException.
            Return Bold = o.Bold AndAlso Italic = o.Italic AndAlso Strike = o.Strike AndAlso DStrike = o.DStrike AndAlso
                       Caps = o.Caps AndAlso SmallCaps = o.SmallCaps AndAlso Vanish = o.Vanish AndAlso
                       Underline = o.Underline AndAlso VertAlign = o.VertAlign AndAlso Color = o.Color AndAlso
                       Size = o.Size AndAlso String.Equals(Font, o.Font, StringComparison.OrdinalIgnoreCase) AndAlso
                       Highlight = o.Highlight AndAlso Shade = o.Shade AndAlso
                       CharStyle = o.CharStyle AndAlso Key = o.Key
        End Function
    End Class

End Namespace
