Imports System.Globalization
Imports System.Text.Json
Imports System.Text.RegularExpressions

' Reads update.json, the one small file that tells us a newer copy is
' out. It names which version is up, where the setup file for that
' version can be fetched, the hash and size of that file, and it checks
' each of those things before it hands them out. Needs no Windows and
' writes no files, so it can be tested anywhere
Public NotInheritable Class UpdateManifest

    ' Trailing commas and comments are let through, deep nesting is not
    Private Shared ReadOnly Allowed As New JsonDocumentOptions With {
        .AllowTrailingCommas = True,
        .CommentHandling = JsonCommentHandling.Skip,
        .MaxDepth = 8
    }

    ' A setup we accept has a plain .exe name. Anything else could not
    ' mean our setup file
    Private Shared ReadOnly SafeName As New Regex(
        "^[A-Za-z0-9][A-Za-z0-9._ ()\-]{0,100}\.exe$",
        RegexOptions.CultureInvariant)

    ' A SHA-256 is 64 lowercase hex digits, nothing more
    Private Shared ReadOnly HashShape As New Regex(
        "^[0-9a-f]{64}$", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Builds of the same version within a minute count as one. Ours built at 12:00:00, offered
    ''' at 12:00:30 is not newer, 12:01:30 is.
    ''' </summary>
    Private Shared ReadOnly Slack As TimeSpan = TimeSpan.FromMinutes(1)

    Public ReadOnly Property Version As String
    Public ReadOnly Property SetupAddress As Uri
    Public ReadOnly Property SetupName As String
    Public ReadOnly Property Sha256 As String
    Public ReadOnly Property Size As Long
    Public ReadOnly Property Built As Date
    Public ReadOnly Property ReleaseNotes As String
    Public ReadOnly Property ComponentsAddress As Uri
    Public ReadOnly Property Source As Uri

    Private Sub New(ByVal NewVersion As String, ByVal NewAddress As Uri,
        ByVal NewName As String, ByVal NewHash As String, ByVal NewSize As Long,
        ByVal NewBuilt As Date, ByVal NewNotes As String, ByVal NewSource As Uri,
        ByVal NewComponents As Uri)
        _Version = NewVersion
        _SetupAddress = NewAddress
        _SetupName = NewName
        _Sha256 = NewHash
        _Size = NewSize
        _Built = NewBuilt
        _ReleaseNotes = NewNotes
        _Source = NewSource
        _ComponentsAddress = NewComponents
    End Sub

    Public Shared Function Parse(ByVal Json As String, ByVal Source As Uri,
        ByRef Why As String) As UpdateManifest
        ' On success the manifest. On failure, why, and Nothing. Never
        ' throws. Source is whence the file came, and every address the
        ' file names must be on that same site
        Why = ""
        Try
            ' Without a source there is no site to hold the addresses to
            If Source Is Nothing Then
                Why = "no address to judge the file by"
                Return Nothing
            End If
            ' A Nothing text becomes "", which fails to parse and lands in the Catch, giving a
            ' reason, not a null error.
            Using Doc As JsonDocument = JsonDocument.Parse(If(Json, ""), Allowed)
                Dim Root As JsonElement = Doc.RootElement
                If Root.ValueKind <> JsonValueKind.Object Then
                    Why = "the file is not a JSON object"
                    Return Nothing
                End If
                ' Said gives "" for a missing name, so Trim is always safe, and "" then fails
                ' Numbers.
                Dim Ver As String = Said(Root, "Version").Trim()
                If Numbers(Ver) Is Nothing Then
                    Why = "Version is missing or is not dotted numbers"
                    Return Nothing
                End If
                Dim Address As Uri = Nothing
                If Not Uri.TryCreate(Said(Root, "SetupUrl").Trim(),
                    UriKind.Absolute, Address) Then
                    Why = "SetupUrl is missing or is not an address"
                    Return Nothing
                End If
                ' The same site. The file cannot send us to some other
                ' server on claim alone
                If Address.Scheme <> Source.Scheme OrElse
                    Address.Port <> Source.Port OrElse
                    Not String.Equals(Address.Host, Source.Host,
                    StringComparison.OrdinalIgnoreCase) OrElse
                    Address.UserInfo <> "" Then
                    Why = "SetupUrl is not on the same site as the file that named it"
                    Return Nothing
                End If
                ' The name comes from the unescaped path, so %20 reads as a space and any
                ' query string is ignored.
                Dim FileName As String = IO.Path.GetFileName(
                    Uri.UnescapeDataString(Address.AbsolutePath))
                If Not SafeName.IsMatch(FileName) Then
                    Why = "SetupUrl does not name an .exe file"
                    Return Nothing
                End If
                Dim Hash As String = Said(Root, "Sha256").Trim().ToLowerInvariant()
                ' An empty hash is let through and handed on as "".
                If Hash <> "" AndAlso Not HashShape.IsMatch(Hash) Then
                    Why = "Sha256 is not 64 hex digits"
                    Return Nothing
                End If
                Dim Amount As Long = 0
                ' NumberStyles.None takes no sign, space, fraction or exponent; any such Size,
                ' or none, becomes 0.
                If Not Long.TryParse(Said(Root, "Size").Trim(), NumberStyles.None,
                    CultureInfo.InvariantCulture, Amount) Then
                    Amount = 0
                End If
                Dim Made As Date = Nothing
                ' A time without an offset is read as UTC, one with an offset is shifted to
                ' UTC. An unreadable one stays Nothing, which IsNewerThan treats as unknown.
                If Not Date.TryParse(Said(Root, "Built").Trim(),
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal,
                    Made) Then
                    Made = Nothing
                End If
                ' Where the file list hangs alongside the setup, on the
                ' same site as the setup, never pulled from elsewhere
                Dim Components As Uri = Nothing
                Dim LooksAt As String = Said(Root, "ComponentsUrl").Trim()
                If LooksAt <> "" Then
                    ' OrElse stops at a failed TryCreate, so Components is never read while
                    ' still Nothing. With no ComponentsUrl it stays Nothing.
                    If Not Uri.TryCreate(LooksAt, UriKind.Absolute, Components) OrElse
                        Components.Scheme <> Source.Scheme OrElse
                        Components.Port <> Source.Port OrElse
                        Not String.Equals(Components.Host, Source.Host,
                        StringComparison.OrdinalIgnoreCase) OrElse
                        Components.UserInfo <> "" OrElse
                        Not Components.AbsolutePath.EndsWith(".json",
                        StringComparison.OrdinalIgnoreCase) Then
                        Why = "ComponentsUrl is not a .json file on the same site as the file that named it"
                        Return Nothing
                    End If
                End If
                Return New UpdateManifest(Ver, Address, FileName, Hash, Amount, Made,
                    Said(Root, "ReleaseNotes"), Source, Components)
            End Using
        Catch Ex As Exception
            ' Every thrown failure, bad JSON or nesting past 8 levels included, gets this one
            ' reason.
            Why = "the file could not be read as JSON"
            Return Nothing
        End Try
    End Function

    Private Shared Function Said(ByVal Root As JsonElement,
        ByVal Name As String) As String
        ' One thing from the file as words, anything that is not words
        ' or a number comes back as ""
        For Each Item In Root.EnumerateObject()
            ' Names match without regard to case. With duplicates, the first that is a string
            ' or number wins; earlier matches of other kinds are passed over.
            If String.Equals(Item.Name, Name, StringComparison.OrdinalIgnoreCase) Then
                Select Case Item.Value.ValueKind
                    Case JsonValueKind.String
                        Return Item.Value.GetString() & ""
                    Case JsonValueKind.Number
                        ' Numbers come back as written, so a bare 1.5 reads as "1.5" and still
                        ' makes a version.
                        Return Item.Value.GetRawText()
                End Select
            End If
        Next
        Return ""
    End Function

    Private Shared Function Numbers(ByVal Text As String) As Integer()
        ' A version broken into its numbers, Nothing when it does not
        ' read as dotted numbers. A leading v does not count
        If Text Is Nothing Then Return Nothing
        Dim Rest As String = Text.Trim()
        ' Only one leading v is dropped; "vv1" fails.
        If Rest.StartsWith("v", StringComparison.OrdinalIgnoreCase) Then
            Rest = Rest.Substring(1)
        End If
        If Rest = "" Then Return Nothing
        ' An empty part, as in "1..2" or "1.", or a part too big for Integer, fails TryParse
        ' and the whole version is refused.
        Dim Bits() As String = Rest.Split("."c)
        ' Eight parts at most, anything longer is nothing anyone wrote
        If Bits.Length > 8 Then Return Nothing
        Dim Out(Bits.Length - 1) As Integer
        For I As Integer = 0 To Bits.Length - 1
            If Not Integer.TryParse(Bits(I), NumberStyles.None,
                CultureInfo.InvariantCulture, Out(I)) Then
                Return Nothing
            End If
        Next
        Return Out
    End Function

    Public Shared Function IsVersion(ByVal Text As String) As Boolean
        ' Text is dotted numbers
        Return Numbers(Text) IsNot Nothing
    End Function

    Public Shared Function Compare(ByVal A As String, ByVal B As String) As Integer
        ' Which of two numbered versions is newer. A missing part counts
        ' as zero
        Dim Left As Integer() = If(Numbers(A), New Integer(0) {})
        Dim Right As Integer() = If(Numbers(B), New Integer(0) {})
        ' Parts compare as numbers: 1.10 is newer than 1.9, and 1.2 equals 1.2.0.
        For I As Integer = 0 To Math.Max(Left.Length, Right.Length) - 1
            Dim X As Integer = If(I < Left.Length, Left(I), 0)
            Dim Y As Integer = If(I < Right.Length, Right(I), 0)
            If X <> Y Then Return X.CompareTo(Y)
        Next
        Return 0
    End Function

    Public Function IsNewerThan(ByVal HaveVersion As String,
        ByVal HaveBuiltUtc As Date) As Boolean
        ' True when the file names a higher version, or the same version
        ' built more than a minute after the one we hold
        Dim Order As Integer = Compare(Version, HaveVersion)
        ' A different version settles it alone; a lower version is never newer, however late
        ' it was built.
        If Order <> 0 Then Return Order > 0
        ' An unknown build time on either side never makes the offer newer.
        Return Built <> Nothing AndAlso
            HaveBuiltUtc <> Nothing AndAlso
            Built > HaveBuiltUtc.Add(Slack)
    End Function

End Class

Public NotInheritable Class UpdateAnswer

    Public ReadOnly Property State As UpdateState
    Public ReadOnly Property Offered As UpdateManifest
    Public ReadOnly Property Detail As String

    Friend Sub New(ByVal NewState As UpdateState, ByVal NewOffered As UpdateManifest,
        ByVal NewDetail As String)
        _State = NewState
        _Offered = NewOffered
        _Detail = NewDetail
    End Sub

End Class

Public NotInheritable Class SetupDownload
    ' The setup file fetched, whether it was checked, and the problem
    ' when there was one

    Public ReadOnly Property SetupFile As String
    Public ReadOnly Property Checked As Boolean
    Public ReadOnly Property Problem As String
    Public ReadOnly Property Manifest As UpdateManifest
    Public ReadOnly Property Ok As Boolean
        Get
            ' Ok rests on SetupFile alone; Checked and Problem do not change it. In VB Nothing
            ' equals "", so a Nothing file is not Ok.
            Return SetupFile <> ""
        End Get
    End Property

    Friend Sub New(ByVal NewManifest As UpdateManifest,
        ByVal NewFile As String, ByVal NewChecked As Boolean,
        ByVal NewProblem As String)
        _Manifest = NewManifest
        _SetupFile = NewFile
        _Checked = NewChecked
        _Problem = NewProblem
    End Sub

End Class
