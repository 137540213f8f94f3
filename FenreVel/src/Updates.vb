' Reads an update description from JSON text fetched from a known address, checks each field, and
' wraps the result in a read-only UpdateManifest. Parse reports a refusal by returning Nothing and
' setting its ByRef Why text. Numbers turns version text into integer arrays, which Compare and
' IsNewerThan use to decide whether an offered setup is newer than the running one, falling back
' on build times when the versions tie. UpdateAnswer and SetupDownload are read-only carriers that
' pair a manifest with an outcome.
Imports System
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' The constructor is private, so instances come only from Parse and every field has passed its
''' checks; Size is 0 and Built is Nothing when absent or unreadable, and Sha256 may be empty.
''' </summary>
Public NotInheritable Class UpdateManifest
    Public ReadOnly Property Version As String
    Public ReadOnly Property SetupAddress As Uri
    Public ReadOnly Property SetupName As String
    Public ReadOnly Property Sha256 As String
    Public ReadOnly Property Size As Long
    Public ReadOnly Property Built As Date
    Public ReadOnly Property ReleaseNotes As String
    Public ReadOnly Property ComponentsAddress As Uri
    Public ReadOnly Property Source As Uri

    Private Sub New(ByVal NewVersion As String, ByVal NewAddress As Uri, ByVal NewName As String, ByVal NewHash As String, ByVal NewSize As Long, ByVal NewBuilt As Date, ByVal NewNotes As String, ByVal NewSource As Uri, ByVal NewComponents As Uri)
        Version = NewVersion
        SetupAddress = NewAddress
        SetupName = NewName
        Sha256 = NewHash
        Size = NewSize
        Built = NewBuilt
        ReleaseNotes = NewNotes
        Source = NewSource
        ComponentsAddress = NewComponents
    End Sub

    ''' <summary>
    ''' Stops at the first failing check; any exception, such as malformed JSON or nesting deeper
    ''' than 8, is caught and reported as unreadable JSON. Source is the manifest's own address, and
    ''' both linked addresses are judged against it.
    ''' </summary>
    Public Shared Function Parse(ByVal Json As String, ByVal Source As Uri, ByRef Why As String) As UpdateManifest
        Why = ""
        Try
            If Source Is Nothing Then
                Why = "no address to judge the file by"
                Return Nothing
            End If

            ' A null Json is parsed as empty text, which throws and lands in the Catch.
            Using Parsed As JsonDocument = JsonDocument.Parse(If(Json, ""), Allowed)
                Dim Root As JsonElement = Parsed.RootElement
                If Root.ValueKind <> JsonValueKind.Object Then
                    Why = "the file is not a JSON object"
                    Return Nothing
                End If

                Dim NewVersion As String = Said(Root, "Version").Trim
                If Numbers(NewVersion) Is Nothing Then
                    Why = "Version is missing or is not dotted numbers"
                    Return Nothing
                End If

                Dim SetupUrl As Uri = Nothing
                If Not Uri.TryCreate(Said(Root, "SetupUrl").Trim, UriKind.Absolute, SetupUrl) Then
                    Why = "SetupUrl is missing or is not an address"
                    Return Nothing
                End If
                ' SetupUrl must match Source's scheme, port and host (host compared
                ' case-insensitively) and carry no user info, so a setup on the same host over
                ' http when the manifest came over https is refused.
                If SetupUrl.Scheme <> Source.Scheme OrElse SetupUrl.Port <> Source.Port _
                    OrElse Not String.Equals(SetupUrl.Host, Source.Host, StringComparison.OrdinalIgnoreCase) _
                    OrElse SetupUrl.UserInfo <> "" Then
                    Why = "SetupUrl is not on the same site as the file that named it"
                    Return Nothing
                End If

                ' The name is taken from the unescaped path, so %20 becomes a space before
                ' SafeName applies: a leading letter or digit, up to 100 more allowed characters,
                ' then .exe.
                Dim NewName As String = Path.GetFileName(Uri.UnescapeDataString(SetupUrl.AbsolutePath))
                If Not SafeName.IsMatch(NewName) Then
                    Why = "SetupUrl does not name an .exe file"
                    Return Nothing
                End If

                ' An empty hash is accepted and kept empty; otherwise it is lower-cased and must
                ' be exactly 64 hex digits.
                Dim NewHash As String = Said(Root, "Sha256").Trim.ToLowerInvariant
                If NewHash <> "" AndAlso Not HashShape.IsMatch(NewHash) Then
                    Why = "Sha256 is not 64 hex digits"
                    Return Nothing
                End If

                Dim NewSize As Long = 0
                ' NumberStyles.None rejects signs, spaces, separators and exponents, so "-5",
                ' "1,000" or a raw 1e3 from Said leave Size at 0.
                If Not Long.TryParse(Said(Root, "Size").Trim, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, NewSize) Then NewSize = 0

                Dim NewBuilt As Date = Nothing
                ' Text without a zone is assumed UTC and text with one is converted to UTC;
                ' unreadable text leaves Nothing, which IsNewerThan treats as unknown.
                If Not Date.TryParse(Said(Root, "Built").Trim, Globalization.CultureInfo.InvariantCulture,
                                     Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal, NewBuilt) Then NewBuilt = Nothing

                Dim ComponentsUrl As String = Said(Root, "ComponentsUrl").Trim
                Dim ComponentsAt As Uri = Nothing
                ' ComponentsUrl is optional, but when present it must pass the same site checks as
                ' SetupUrl and end in .json, or the whole manifest is refused.
                If ComponentsUrl <> "" Then
                    If Not Uri.TryCreate(ComponentsUrl, UriKind.Absolute, ComponentsAt) OrElse ComponentsAt.Scheme <> Source.Scheme _
                        OrElse ComponentsAt.Port <> Source.Port OrElse Not String.Equals(ComponentsAt.Host, Source.Host, StringComparison.OrdinalIgnoreCase) _
                        OrElse ComponentsAt.UserInfo <> "" OrElse Not ComponentsAt.AbsolutePath.EndsWith(".json", StringComparison.OrdinalIgnoreCase) Then
                        Why = "ComponentsUrl is not a .json file on the same site as the file that named it"
                        Return Nothing
                    End If
                End If

                Return New UpdateManifest(NewVersion, SetupUrl, NewName, NewHash, NewSize, NewBuilt, Said(Root, "ReleaseNotes"), Source, ComponentsAt)
            End Using
        Catch ex As Exception
            Why = "the file could not be read as JSON"
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches names case-insensitively and returns the first matching property whose value is a
    ''' string or number, numbers as their raw JSON text; other value kinds are skipped, and no
    ''' match gives an empty string.
    ''' </summary>
    Private Shared Function Said(ByVal Root As JsonElement, ByVal Name As String) As String
        For Each [Property] As JsonProperty In Root.EnumerateObject
            If String.Equals([Property].Name, Name, StringComparison.OrdinalIgnoreCase) Then
                Select Case [Property].Value.ValueKind
                    Case JsonValueKind.String
                        Return If([Property].Value.GetString, "")
                    Case JsonValueKind.Number
                        Return [Property].Value.GetRawText
                End Select
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Accepts an optional leading v and at most 8 dot-separated unsigned integers: "v1.2.10" gives
    ''' {1,2,10}, while "1..2", "1.2-beta" or nine parts give Nothing.
    ''' </summary>
    Private Shared Function Numbers(ByVal Text As String) As Integer()
        If Text Is Nothing Then Return Nothing
        Dim NewText As String = Text.Trim
        If NewText.StartsWith("v", StringComparison.OrdinalIgnoreCase) Then NewText = NewText.Substring(1)
        If NewText = "" Then Return Nothing
        Dim Parts As String() = NewText.Split("."c)
        If Parts.Length > 8 Then Return Nothing
        Dim Parsed(Parts.Length - 1) As Integer
        For I As Integer = 0 To Parts.Length - 1
            If Not Integer.TryParse(Parts(I), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, Parsed(I)) Then Return Nothing
        Next
        Return Parsed
    End Function

    Public Shared Function IsVersion(ByVal Text As String) As Boolean
        Return Numbers(Text) IsNot Nothing
    End Function

    ''' <summary>
    ''' The shorter array is padded with zeros, so "1.2" equals "1.2.0", and "1.10" beats "1.9"
    ''' because 10 &gt; 9. Text that does not parse counts as {0}, equal to "0".
    ''' </summary>
    Public Shared Function Compare(ByVal A As String, ByVal B As String) As Integer
        Dim One As Integer() = If(Numbers(A), New Integer() {0})
        Dim Two As Integer() = If(Numbers(B), New Integer() {0})
        For I As Integer = 0 To Math.Max(One.Length, Two.Length) - 1
            Dim First As Integer = If(I < One.Length, One(I), 0)
            Dim Second As Integer = If(I < Two.Length, Two(I), 0)
            If First <> Second Then Return First.CompareTo(Second)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' When versions tie, the offer is newer only if both build times are known and the offered one
    ''' is more than Slack later: with a current build of 12:00, an offer built at 12:02 is newer,
    ''' one built at 12:00:30 is not.
    ''' </summary>
    Public Function IsNewerThan(ByVal HaveVersion As String, ByVal HaveBuiltUtc As Date) As Boolean
        Dim By As Integer = Compare(Version, HaveVersion)
        If By <> 0 Then Return By > 0
        Return Built <> Nothing AndAlso HaveBuiltUtc <> Nothing AndAlso Built > HaveBuiltUtc.Add(Slack)
    End Function

    ''' <summary>
    ''' Tolerates trailing commas and skips comments; deeper nesting than 8 throws inside Parse.
    ''' </summary>
    Private Shared ReadOnly Allowed As JsonDocumentOptions = New JsonDocumentOptions With {.AllowTrailingCommas = True, .CommentHandling = JsonCommentHandling.Skip, .MaxDepth = 8}
    Private Shared ReadOnly SafeName As Regex = New Regex("^[A-Za-z0-9][A-Za-z0-9._ ()\-]{0,100}\.exe$", RegexOptions.CultureInvariant)
    Private Shared ReadOnly HashShape As Regex = New Regex("^[0-9a-f]{64}$", RegexOptions.CultureInvariant)
    Private Shared ReadOnly Slack As TimeSpan = TimeSpan.FromMinutes(1)
End Class

''' <summary>
''' Holds the outcome of an update check: a state, the manifest on offer, and detail text. Only code
''' in the same assembly can construct it.
''' </summary>
Public NotInheritable Class UpdateAnswer
    Public ReadOnly Property State As UpdateState
    Public ReadOnly Property Offered As UpdateManifest
    Public ReadOnly Property Detail As String

    Friend Sub New(ByVal NewState As UpdateState, ByVal NewOffered As UpdateManifest, ByVal NewDetail As String)
        State = NewState
        Offered = NewOffered
        Detail = NewDetail
    End Sub
End Class

''' <summary>
''' Ok looks only at SetupFile, and VB treats Nothing as equal to "", so Ok is False for Nothing or
''' empty. It does not consult Checked, so a caller that needs a hash-checked file must test Checked
''' as well.
''' </summary>
Public NotInheritable Class SetupDownload
    Public ReadOnly Property SetupFile As String
    Public ReadOnly Property Checked As Boolean
    Public ReadOnly Property Problem As String
    Public ReadOnly Property Manifest As UpdateManifest
    Public ReadOnly Property Ok As Boolean
        Get
            Return SetupFile <> ""
        End Get
    End Property

    Friend Sub New(ByVal NewManifest As UpdateManifest, ByVal NewFile As String, ByVal NewChecked As Boolean, ByVal NewProblem As String)
        Manifest = NewManifest
        SetupFile = NewFile
        Checked = NewChecked
        Problem = NewProblem
    End Sub
End Class
