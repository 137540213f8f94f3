' Reads a theme XML document once, keeping its colour-scheme entries as uppercase hex and its
' major and minor Latin typefaces, then answers lookups by theme colour or font name. A missing
' document or missing part leaves empty results.
Namespace WordHtml

    Friend NotInheritable Class Theme

        ''' <summary> Theme color name to hex, uppercase with no leading '#' (the CSS side of the bridge). </summary>
        Private ReadOnly Colors As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public MajorFont As String = ""
        Public MinorFont As String = ""

        Public Sub New(doc As XDocument)

            ' Given no document, Colors stays empty and both fonts stay "", so every later lookup
            ' returns "".
            If doc Is Nothing Then Return

            Dim scheme = doc.Descendants(Ox.A + "clrScheme").FirstOrDefault()

            If scheme IsNot Nothing Then

                For Each entry In scheme.Elements()

                    ' The colour sits in the first child of each scheme entry, such as dk1 or
                    ' accent1. An entry with no child is skipped.
                    Dim value = entry.Elements().FirstOrDefault()

                    If value Is Nothing Then Continue For

                    Dim v = CStr(value.Attribute("val"))

                    ' A system colour keeps its concrete hex in lastClr rather than val.
                    If value.Name.LocalName = "sysClr" Then v = CStr(value.Attribute("lastClr"))

                    ' An entry with neither attribute is left out. A repeated entry name
                    ' overwrites the earlier one.
                    If v IsNot Nothing Then Colors(entry.Name.LocalName) = v.ToUpperInvariant()

                Next

            End If

            Dim major = doc.Descendants(Ox.A + "majorFont").FirstOrDefault()

            Dim minor = doc.Descendants(Ox.A + "minorFont").FirstOrDefault()

            ' If the latin element has no typeface attribute, CStr yields Nothing, not "".
            If major IsNot Nothing AndAlso major.Element(Ox.A + "latin") IsNot Nothing Then MajorFont = CStr(major.Element(Ox.A + "latin").Attribute("typeface"))

            If minor IsNot Nothing AndAlso minor.Element(Ox.A + "latin") IsNot Nothing Then MinorFont = CStr(minor.Element(Ox.A + "latin").Attribute("typeface"))

        End Sub

        Public Function Color(themeName As String) As String

            Dim key = themeName

            ' The aliases map onto scheme keys, so "Text1" looks up dk1. Other names such as
            ' "accent2" are looked up as given, and the dictionary ignores case. A Nothing name
            ' throws.
            Select Case themeName.ToLowerInvariant()
                Case "text1" : key = "dk1"
                Case "background1" : key = "lt1"
                Case "text2" : key = "dk2"
                Case "background2" : key = "lt2"
                Case "dark1" : key = "dk1"
                Case "light1" : key = "lt1"
                Case "dark2" : key = "dk2"
                Case "light2" : key = "lt2"
            End Select

            Dim v As String = Nothing

            Return If(Colors.TryGetValue(key, v), v, "")

        End Function

        Public Function Font(themeName As String) As String
            ' Matching is by prefix, so any name starting with "major", such as "majorHAnsi",
            ' returns the major font.
            If themeName.StartsWith("major", StringComparison.OrdinalIgnoreCase) Then Return MajorFont
            If themeName.StartsWith("minor", StringComparison.OrdinalIgnoreCase) Then Return MinorFont
            Return ""
        End Function

    End Class

End Namespace
