' Finds which picture a page's header or body rule sets, and where that picture lies on disk.
' Named reads one folder's Customize.css. Inherited and Source walk Chain from the page folder up
' to the site folder and stop at the first sheet that names a picture, and Inherited falls back to
' the site's linked stylesheets through SiteDefault. Each public method here returns an empty
' string rather than throwing.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class CustomizeCss

    Private Shared Function SelectorOf(Which As Look) As String
        Return If(Which = Look.Banner, "header", "body")
    End Function

    Private Shared Function WordFor(Which As Look) As String
        Return If(Which = Look.Banner, "banner", "background")
    End Function

    ''' <summary>
    ''' Returns the picture name as written inside url(), turned back by Plain from the file's byte
    ''' form. It is empty when there is no sheet, no background-image, no url() in the value, or an
    ''' error.
    ''' </summary>
    Public Shared Function Named(Folder As String, Which As Look) As String
        Try
            Dim Sheet = Read(Folder)
            If Not Sheet.Exists Then Return ""

            ' The later rule wins when two name the same picture, so take the last.
            Dim Wanted = Images(Scan(Sheet.Text), Which).LastOrDefault
            If Wanted Is Nothing Then Return ""

            Return Plain(UrlIn(Sheet.Text.Substring(Wanted.ValueStart,
                                                    Wanted.ValueEnd - Wanted.ValueStart)))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function Inherited(Site As String, PageFolder As String,
                                     Which As Look) As String
        Try
            ' The nearest folder's sheet wins, and its relative name is resolved against that same
            ' folder.
            For Each Folder As String In Chain(Site, PageFolder)
                Dim Address = Named(Folder, Which)
                If Address <> "" Then Return Resolved(Site, Folder, Address)
            Next
            Return SiteDefault(Site, Which)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function Source(Site As String, PageFolder As String, Which As Look) As String
        Try
            For Each Folder As String In Chain(Site, PageFolder)
                If Named(Folder, Which) <> "" Then Return Path.Combine(Folder, SheetName)
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Lists the page folder and each parent, nearest first, up to and including the site folder;
    ''' the site match ignores case and trailing separators. It stops once a path is shorter than
    ''' the site path, and returns an empty list for an empty page folder.
    ''' </summary>
    Private Shared Function Chain(Site As String, PageFolder As String) As List(Of String)
        Dim Found As New List(Of String)
        If String.IsNullOrEmpty(PageFolder) Then Return Found

        Dim Root = If(String.IsNullOrEmpty(Site), "", Path.GetFullPath(Site).TrimEnd(Path.DirectorySeparatorChar))
        Dim Reach As DirectoryInfo = New DirectoryInfo(PageFolder)
        While Reach IsNot Nothing
            Dim Here = Reach.FullName.TrimEnd(Path.DirectorySeparatorChar)
            If Here.Length < Root.Length Then Exit While
            Found.Add(Reach.FullName)

            If String.Equals(Here, Root, StringComparison.OrdinalIgnoreCase) Then Exit While
            Reach = Reach.Parent
        End While
        Return Found
    End Function

    Private Shared Function UrlIn(Value As String) As String
        Dim Token = UrlToken.Match(Value)
        If Not Token.Success Then Return ""
        ' Only one of the three groups can match, so joining them gives the token's contents
        ' without quotes.
        Return (Token.Groups("d").Value & Token.Groups("s").Value & Token.Groups("u").Value).Trim()
    End Function

    Private Shared Function Resolved(Site As String, Folder As String, Address As String) As String
        If Address = "" Then Return ""
        ' Another site or the network has no path under this one to follow.
        If Address.StartsWith("//") OrElse HasScheme.IsMatch(Address) Then Return ""

        Dim At = Address
        ' Query and fragment are cut off before resolving: ../img/a%20b.png?v=2 from C:\site\p
        ' becomes C:\site\img\a b.png after unescaping and normalising.
        Dim Wall As Integer = At.IndexOfAny({"?"c, "#"c})
        If Wall >= 0 Then At = At.Substring(0, Wall)
        If At = "" Then Return ""

        Dim Unescaped = Uri.UnescapeDataString(At).Replace("/"c, Path.DirectorySeparatorChar)
        If At.StartsWith("/") Then
            ' A leading slash opens from the site folder rather than from this one.
            Return Path.GetFullPath(Path.Combine(Site, Unescaped.TrimStart(Path.DirectorySeparatorChar)))
        End If
        Return Path.GetFullPath(Path.Combine(Folder, Unescaped))
    End Function

    Private Shared Function SiteDefault(Site As String, Which As Look) As String
        ' Looks for the custom property, such as --img_Header_Banner: url(...), in each stylesheet
        ' the site links, resolving each match against that stylesheet's folder. The last match
        ' over all files is returned, or an empty string when there is none.
        Dim Word = If(Which = Look.Banner, _
            "--img_Header_Banner", "--img_Body_Background")
        Dim AsUrl As New Regex(Regex.Escape(Word) &
            "\s*:\s*url\(\s*(?:""(?<d>[^""]*)""|'(?<s>[^']*)'|(?<u>[^)\s'""]+))\s*\)",
            RegexOptions.IgnoreCase)

        Dim Address As String = ""
        For Each Styles As String In SiteStyles.Linked(Site)
            For Each Match As Match In AsUrl.Matches(File.ReadAllText(Styles))
                Address = Resolved(Site, Path.GetDirectoryName(Styles),
                    (Match.Groups("d").Value & Match.Groups("s").Value & Match.Groups("u").Value).Trim())
            Next
        Next
        Return Address
    End Function

End Class
