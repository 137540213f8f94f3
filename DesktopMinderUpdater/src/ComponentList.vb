Option Explicit On
Option Strict On
Option Infer Off

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' The list of everything one build of the program consists of: which files
''' belong to which component, the size, SHA-256 and time of each, the zip
''' that holds each component, and the Updater's own components.
'''
''' The list is the whole of what the Updater believes about every file it
''' will touch, so it is read with a strict eye. A list that does not
''' identify itself exactly, that names a zip by anything but a plain file
''' name, or a file by a path that may leave the folder the pieces go in, is
''' one the Updater refuses entirely and carries on with the copy it has.
''' </summary>
Public NotInheritable Class ComponentList

    '''<summary>The folder the Updater keeps for itself.</summary>
    Public Const WorkFolder As String = "Update"

    '''<summary>A file that is no more than a plain name is the only kind of file one may name a zip by.</summary>
    Private Shared ReadOnly SafeZip As New Regex("^[A-Za-z0-9][A-Za-z0-9._-]{0,120}\.zip$", RegexOptions.CultureInvariant)

    '''<summary>A SHA-256, in hex.</summary>
    Private Shared ReadOnly HashShape As New Regex("^[0-9a-f]{64}$", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' A list nested deeper than 16 levels, like one with bad syntax, throws while parsing and
    ''' ends in the catch below as a list that could not be read.
    ''' </summary>
    Private Shared ReadOnly Allowed As New JsonDocumentOptions With {
        .AllowTrailingCommas = True,
        .CommentHandling = JsonCommentHandling.Skip,
        .MaxDepth = 16}


    ''' <summary>Why a path named in the list may not be trusted, or "" if it may.
    ''' A file's place is checked here, once, so that nothing downstream is made
    ''' with one that darts in from somewhere else.</summary>
    Public Shared Function Unsafe(EntryPath As String) As String
        ' The checks shared with zip entry names come first. Only a path they pass is held to
        ' the two rules that apply to the list alone.
        Dim Why As String = ZipEntryNames.Unsafe(EntryPath)
        If Why <> "" Then Return Why
        ' Only the first segment before "/" is compared, and case is ignored, so "update/x" is
        ' refused as well as "Update/x".
        If String.Equals(EntryPath.Split("/"c)(0), ComponentList.WorkFolder, StringComparison.OrdinalIgnoreCase) Then
            Return "a place the Updater keeps for itself, " & EntryPath
        End If
        If EntryPath.EndsWith(Applying.AsideEnding, StringComparison.OrdinalIgnoreCase) Then
            Return "a name used for files set aside, " & EntryPath
        End If
        Return ""
    End Function


    ''' <summary>Reads a list of pieces. Nothing is read if the list is not of kind 1,
    ''' if its Version is not dotted numbers, if a name is repeated, if a zip is
    ''' named by anything but a plain name, or if a file is named by a path one
    ''' ought not to trust; the Updater carries on with the copy it has in all
    ''' such cases.</summary>
    Public Shared Function Parse(Json As String, Source As Uri, ByRef Why As String) As ComponentList
        ' Cleared first, so a list that is returned always comes with an empty reason.
        Why = ""
        Try
            ' Nothing is read as an empty text, which fails to parse and lands in the catch.
            Using Document As JsonDocument = JsonDocument.Parse(If(Json, ""), Allowed)
                Dim Root As JsonElement = Document.RootElement
                If Root.ValueKind <> JsonValueKind.Object Then
                    Why = "the list is not a JSON object"
                    Return Nothing
                End If
                ' Whole gives -1 when the field is absent, is a string or is a fraction, so
                ' any of those refuses the list.
                If Whole(Root, "ListVersion") <> 1 Then
                    Why = "the list is of a kind this Updater does not know"
                    Return Nothing
                End If
                Dim Version As String = Said(Root, "Version")
                If Not UpdateManifest.IsVersion(Version) Then
                    Why = "Version is not dotted numbers"
                    Return Nothing
                End If
                Dim Pieces As New List(Of ListedComponent)()
                Dim Taken As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' Seen spans every component, so one path cannot belong to two components, and
                ' "a.dll" and "A.DLL" count as the same path.
                Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' Every component must hold at least one file, so a list that is returned
                ' always has Built set to the latest file time and never to MinValue.
                Dim Built As DateTime = DateTime.MinValue

                Dim Components As JsonElement
                If Not Root.TryGetProperty("Components", Components) OrElse Components.ValueKind <> JsonValueKind.Array OrElse Components.GetArrayLength() = 0 Then
                    Why = "the list names no components"
                    Return Nothing
                End If
                For Each Entry As JsonElement In Components.EnumerateArray()
                    Dim Component As String = Said(Entry, "Name")
                    Dim Zip As String = Said(Entry, "Zip")
                    ' Lowered before the shape check, so a server that writes hex in capitals
                    ' still passes.
                    Dim ZipHash As String = Said(Entry, "ZipSha256").ToLowerInvariant()
                    If Component = "" OrElse Not Taken.Add(Component) Then
                        Why = "a component has no name, or two have the same"
                        Return Nothing
                    End If
                    ' The name must start with a letter or digit and hold no separator, so it
                    ' cannot climb out of a folder. It is at most 125 characters long.
                    If Not SafeZip.IsMatch(Zip) Then
                        Why = "the zip named for " & Component & " is not a plain file name"
                        Return Nothing
                    End If
                    If Not HashShape.IsMatch(ZipHash) Then
                        Why = "the zip for " & Component & " has no SHA-256"
                        Return Nothing
                    End If
                    Dim Files As New List(Of ListedFile)()
                    Dim FileArray As JsonElement
                    If Not Entry.TryGetProperty("Files", FileArray) OrElse FileArray.ValueKind <> JsonValueKind.Array OrElse FileArray.GetArrayLength() = 0 Then
                        Why = Component & " holds no files"
                        Return Nothing
                    End If
                    For Each File As JsonElement In FileArray.EnumerateArray()
                        Dim Path As String = Said(File, "Path")
                        Dim Refused As String = ComponentList.Unsafe(Path)
                        If Refused <> "" Then
                            Why = "UNSAFE: " & Component & " names " & Refused
                            Return Nothing
                        End If
                        Dim Hash As String = Said(File, "Sha256").ToLowerInvariant()
                        ' A missing or non-integer size becomes -1 and is refused below. A
                        ' size of 0 is allowed.
                        Dim Size As Long = Whole(File, "Size")
                        Dim Written As DateTime = DateTime.MinValue
                        ' A time with no offset is taken as UTC, and one with an offset is
                        ' turned into UTC, so 12:00+02:00 is kept as 10:00.
                        If Not HashShape.IsMatch(Hash) OrElse Size < 0 OrElse Not DateTime.TryParse(Said(File, "Written"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, Written) Then
                            Why = Path & " has no usable size, SHA-256 or time"
                            Return Nothing
                        End If
                        ' The repeat check comes after the safety check, so an unsafe path is
                        ' reported as unsafe even when it is also repeated.
                        If Not Seen.Add(Path) Then
                            Why = Path & " is in the list twice"
                            Return Nothing
                        End If
                        Files.Add(New ListedFile(Path, Size, Hash, Written))
                        If Written > Built Then Built = Written
                    Next
                    ' ZipSize is not among the checked fields. It is -1 when it is missing.
                    Pieces.Add(New ListedComponent(Component, Zip, Whole(Entry, "ZipSize"), ZipHash, Files))
                Next
                Dim Made As DateTime = DateTime.MinValue
                ' Made is optional. It stays MinValue when it is absent or unreadable, and
                ' that does not refuse the list.
                DateTime.TryParse(Said(Root, "Made"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, Made)

                Dim Updater As New List(Of String)()
                Dim UpdaterArray As JsonElement
                If Root.TryGetProperty("Updater", UpdaterArray) AndAlso UpdaterArray.ValueKind = JsonValueKind.Array Then
                    For Each Name As JsonElement In UpdaterArray.EnumerateArray()
                        ' Entries that are not strings are skipped rather than refusing the
                        ' list.
                        If Name.ValueKind = JsonValueKind.String Then Updater.Add(Name.GetString())
                    Next
                End If
                Return New ComponentList(Version, Built, Made, Said(Root, "FullSetupRequired"), Updater, Pieces, Source)
            End Using
        Catch
            Why = "the list could not be read as JSON"
            Return Nothing
        End Try
    End Function


    ''' <summary>The address of a piece, which must be on the same server that
    ''' the list came from.</summary>
    Public Function ZipAddress(Component As ListedComponent) As Uri
        Dim Where As Uri = Nothing
        ' The plain zip name is resolved against the list's own address. A list in some folder
        ' names zips in that same folder, and anything that resolves to another server gives
        ' Nothing.
        If Uri.TryCreate(Source, Component.Zip, Where) AndAlso SameSite(Where, Source) Then Return Where
        Return Nothing
    End Function


    ''' <summary>Whether two addresses are on the same web server, with no one's
    ''' name mixed into the address: the same way of reading it, the same
    ''' server, the same port.</summary>
    Public Shared Function SameSite(A As Uri, B As Uri) As Boolean
        ' The default port is filled in by Uri, so an https address with and without ":443"
        ' counts as the same. User info is looked for only in A, the address being judged.
        Return A.Scheme = B.Scheme AndAlso A.Port = B.Port AndAlso String.Equals(A.Host, B.Host, StringComparison.OrdinalIgnoreCase) AndAlso A.UserInfo = ""
    End Function

    ''' <summary>
    ''' Strings are trimmed, numbers come back as their raw text (so a Version written as 1.2
    ''' reads "1.2"), and any other kind gives "".
    ''' </summary>
    Private Shared Function Said(Root As JsonElement, Name As String) As String
        Dim Value As JsonElement
        If Root.ValueKind = JsonValueKind.Object AndAlso Root.TryGetProperty(Name, Value) Then
            If Value.ValueKind = JsonValueKind.String Then Return If(Value.GetString(), "").Trim()
            If Value.ValueKind = JsonValueKind.Number Then Return Value.GetRawText()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Gives -1 for a missing field, a string, a fraction or a number beyond Int64.
    ''' </summary>
    Private Shared Function Whole(Root As JsonElement, Name As String) As Long
        Dim Value As JsonElement
        Dim Number As Long = -1
        If Root.ValueKind = JsonValueKind.Object AndAlso Root.TryGetProperty(Name, Value) Then
            If Value.ValueKind = JsonValueKind.Number AndAlso Not Value.TryGetInt64(Number) Then Number = -1
        End If
        Return Number
    End Function

    ''' <summary>
    ''' The constructor is private, so Parse is the only way to get a list, and every list has
    ''' passed its checks.
    ''' </summary>
    Private Sub New(NewVersion As String, NewBuilt As DateTime, NewMade As DateTime, NewFull As String, NewUpdater As List(Of String), NewComponents As List(Of ListedComponent), NewSource As Uri)
        Version = NewVersion : Built = NewBuilt : Made = NewMade : FullSetupRequired = NewFull
        UpdaterNames = NewUpdater : Components = NewComponents : Source = NewSource
    End Sub

    Public ReadOnly Property Version As String
    Public ReadOnly Property Built As DateTime
    Public ReadOnly Property Made As DateTime
    Public ReadOnly Property FullSetupRequired As String
    Public ReadOnly Property UpdaterNames As IReadOnlyList(Of String)
    Public ReadOnly Property Components As IReadOnlyList(Of ListedComponent)
    Public ReadOnly Property Source As Uri

End Class
