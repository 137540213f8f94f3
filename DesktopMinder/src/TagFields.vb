Option Strict On
Option Explicit On

Imports TagLib
Imports FenreVel

''' <summary>The named fields of a file's tag, and the writing of them. TagLib reaches a
''' standard field on every kind of file through one interface; this turns it into the
''' names a person reads, and places a value where each format actually keeps it. Several
''' values in one field are held apart by semicolons. Matroska files are read and written
''' through the Matroska helpers. The picture of an album is read apart, since none of the
''' names fit it.</summary>
Public NotInheritable Class TagFields

    ''' <summary>A cell's text for a field whose values differ and are left as they are;
    ''' Blank for a field to be emptied.</summary>
    Public Const Keep As String = "< keep >"
    Public Const Blank As String = "< blank >"

    ''' <summary>The field lyrics are read from and written to. A Xiph comment's plain
    ''' LYRICS field is read as this one. ALBUM ARTIST is the spaced spelling some files
    ''' hold beside ALBUMARTIST. RELEASE_YEAR is a film's release year, kept only where
    ''' the file is Matroska.</summary>
    Public Const Lyrics As String = "LYRICS-ENG"
    Public Const GenericLyrics As String = "LYRICS"
    Public Const SpacedAlbumArtist As String = "ALBUM ARTIST"
    Private Const AlbumArtist As String = "ALBUMARTIST"
    Public Const ReleaseYear As String = "RELEASE_YEAR"

    ''' <summary>The three AI fields; each allows only a limited set of answers.</summary>
    Public Const AiAudio As String = "AI_AUDIO"
    Public Const AiLyrics As String = "AI_LYRICS"
    Public Const AiMusic As String = "AI_MUSIC"

    ''' <summary>The standard fields, in the order each is shown.</summary>
    Public Shared ReadOnly Standard As String() =
        {"TITLE", "ARTIST", "ALBUM", "ALBUMARTIST", "TRACK", "TOTALTRACKS",
         "DISCNUMBER", "TOTALDISCS", "YEAR", "GENRE", "COMPOSER", "CONDUCTOR",
         "COMMENT", "COPYRIGHT", "GROUPING", "PUBLISHER", "SUBTITLE", "DESCRIPTION",
         "LYRICS-ENG", "BPM"}

    ''' <summary>The standard fields plus the three AI fields, shown for music.</summary>
    Public Shared ReadOnly ForMusic As String() =
        Standard.Concat({AiAudio, AiLyrics, AiMusic}).ToArray()

    ''' <summary>The fields a film keeps beside the standard ones.</summary>
    Private Shared ReadOnly FilmFields As String() =
        {"DIRECTOR", "LASTWATCHED", "RESUMEPOINT"}

    Private Sub New()
    End Sub

    ''' <summary>True if this field is an AI flag answered Y or N.</summary>
    Public Shared Function IsFlag(Name As String) As Boolean
        ' AI_AUDIO is not a flag; it takes three answers, not Y or N.
        Return String.Equals(Name, AiLyrics, StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(Name, AiMusic, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The answers an AI field allows; AI_AUDIO allows ALL, SOME or NONE,
    ''' AI_LYRICS and AI_MUSIC Y or N.</summary>
    Public Shared Function Allowed(Name As String) As String()
        If String.Equals(Name, AiAudio, StringComparison.OrdinalIgnoreCase) Then Return {"ALL", "SOME", "NONE"}
        If String.Equals(Name, AiLyrics, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(Name, AiMusic, StringComparison.OrdinalIgnoreCase) Then Return {"Y", "N"}
        Return Array.Empty(Of String)()
    End Function

    ''' <summary>True for a field kept from a person's reach, such as the replay gain
    ''' fields.</summary>
    Public Shared Function Hidden(Name As String) As Boolean
        Return TagClipboard.IsGain(Name)
    End Function

    ''' <summary>The Xiph comment field a standard name stands on.</summary>
    Private Shared Function XiphKey(Name As String) As String
        Select Case Name
            Case "TRACK" : Return "TRACKNUMBER"
            Case "TOTALTRACKS" : Return "TRACKTOTAL"
            Case "TOTALDISCS" : Return "DISCTOTAL"
            Case "YEAR" : Return "DATE"
            Case Else : Return Name
        End Select
    End Function

    ''' <summary>The standard name of a Xiph comment field; other names pass through
    ''' in upper case.</summary>
    Private Shared Function Named(XiphField As String) As String
        Select Case XiphField.ToUpperInvariant()
            Case "TRACKNUMBER" : Return "TRACK"
            Case "TRACKTOTAL", "TOTALTRACKS" : Return "TOTALTRACKS"
            Case "DISCTOTAL" : Return "TOTALDISCS"
            Case "DATE" : Return "YEAR"
            Case Else : Return XiphField.ToUpperInvariant()
        End Select
    End Function

    ''' <summary>The fields TagLib reads from a file, a standard name for each.</summary>
    Public Shared Function Read(FullPath As String) As Dictionary(Of String, String)
        Dim All As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            Using T As TagLib.File = TagLib.File.Create(FullPath)
                Dim Xiph As TagLib.Ogg.XiphComment = TryCast(T.GetTag(TagLib.TagTypes.Xiph, False), TagLib.Ogg.XiphComment)
                ' Matroska is tested before the Xiph comment, so a Matroska file is read only
                ' through the flattened tags.
                If TypeOf T Is TagLib.Matroska.File Then
                    ' A field may be present in more than one target; the
                    ' flattened tags give one value for each.
                    For Each Field As KeyValuePair(Of String, String) In MatroskaTags.Flat(T)
                        All(Field.Key) = Field.Value
                    Next
                ElseIf Not Xiph Is Nothing Then
                    For Each Field As String In Xiph
                        ' Picture fields are skipped; the picture is read by CoverOf, not
                        ' shown as text.
                        If Field.Equals("METADATA_BLOCK_PICTURE", StringComparison.OrdinalIgnoreCase) _
                           OrElse Field.Equals("COVERART", StringComparison.OrdinalIgnoreCase) Then
                            Continue For
                        End If
                        ' Several values of one field are joined with "; ", the separator
                        ' Split_ breaks on when writing.
                        Dim Value As String = String.Join("; ", Xiph.GetField(Field))
                        If Not Value = "" Then All(Named(Field)) = Value
                    Next
                    ' Plain LYRICS is shown as LYRICS-ENG only where LYRICS-ENG is absent;
                    ' where both exist, both are listed.
                    If All.ContainsKey(GenericLyrics) AndAlso Not All.ContainsKey(Lyrics) Then
                        All(Lyrics) = All(GenericLyrics)
                        All.Remove(GenericLyrics)
                    End If
                Else
                    Dim Std As Tag = T.Tag
                    Put(All, "TITLE", Std.Title)
                    Put(All, "ARTIST", String.Join("; ", If(Std.Performers, Array.Empty(Of String)())))
                    Put(All, "ALBUM", Std.Album)
                    Put(All, AlbumArtist, String.Join("; ", If(Std.AlbumArtists, Array.Empty(Of String)())))
                    If Std.Track > 0 Then Put(All, "TRACK", Std.Track.ToString())
                    If Std.TrackCount > 0 Then Put(All, "TOTALTRACKS", Std.TrackCount.ToString())
                    If Std.Disc > 0 Then Put(All, "DISCNUMBER", Std.Disc.ToString())
                    If Std.DiscCount > 0 Then Put(All, "TOTALDISCS", Std.DiscCount.ToString())
                    ' The number and the total as the TRCK and TPOS frames write them,
                    ' each half read apart.
                    Dim Id3Num As TagLib.Id3v2.Tag = TryCast(T.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
                    If Not Id3Num Is Nothing Then
                        ' These overwrite the numbers from the standard properties wherever
                        ' the frame has text, so the number shows as written: TRCK "03/12"
                        ' gives TRACK "03" and TOTALTRACKS "12".
                        Put(All, "TRACK", Half(Id3Num.GetTextAsString(CType("TRCK", TagLib.ByteVector)), 0))
                        Put(All, "TOTALTRACKS", Half(Id3Num.GetTextAsString(CType("TRCK", TagLib.ByteVector)), 1))
                        Put(All, "DISCNUMBER", Half(Id3Num.GetTextAsString(CType("TPOS", TagLib.ByteVector)), 0))
                        Put(All, "TOTALDISCS", Half(Id3Num.GetTextAsString(CType("TPOS", TagLib.ByteVector)), 1))
                    End If
                    If Std.Year > 0 Then Put(All, "YEAR", Std.Year.ToString())
                    Put(All, "GENRE", String.Join("; ", If(Std.Genres, Array.Empty(Of String)())))
                    Put(All, "COMPOSER", String.Join("; ", If(Std.Composers, Array.Empty(Of String)())))
                    Put(All, "CONDUCTOR", Std.Conductor)
                    Put(All, "COMMENT", Std.Comment)
                    Put(All, "COPYRIGHT", Std.Copyright)
                    Put(All, "GROUPING", Std.Grouping)
                    Put(All, "PUBLISHER", Std.Publisher)
                    Put(All, "SUBTITLE", Std.Subtitle)
                    Put(All, "DESCRIPTION", Std.Description)
                    Put(All, Lyrics, Std.Lyrics)
                    If Std.BeatsPerMinute > 0 Then Put(All, "BPM", Std.BeatsPerMinute.ToString())
                    ' User text frames, each under its description.
                    Dim Id3 As TagLib.Id3v2.Tag = TryCast(T.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
                    If Not Id3 Is Nothing Then
                        For Each Frame As TagLib.Id3v2.UserTextInformationFrame In Id3.GetFrames(Of TagLib.Id3v2.UserTextInformationFrame)()
                            Dim Val As String = String.Join("; ", If(Frame.Text, Array.Empty(Of String)()))
                            If Not String.IsNullOrWhiteSpace(Frame.Description) AndAlso Not Val = "" Then
                                ' Descriptions are trimmed and upper-cased to match the
                                ' standard names. Coming after the standard fields, a frame
                                ' overwrites them, so the TOTALTRACKS frame NumberedFrame
                                ' writes wins over the pair's total, and a LYRICS-ENG frame
                                ' over Tag.Lyrics.
                                All(Frame.Description.Trim().ToUpperInvariant()) = Val
                            End If
                        Next
                    End If
                    ' The film fields, where an Apple or a Matroska tag holds them; an Apple
                    ' tag's dash boxes also hold the AI fields and the lyrics.
                    Dim Apple As TagLib.Mpeg4.AppleTag = TryCast(T.GetTag(TagLib.TagTypes.Apple, False), TagLib.Mpeg4.AppleTag)
                    If Not Apple Is Nothing Then
                        For Each Field As String In FilmFields.Concat({AiAudio, AiLyrics, AiMusic, Lyrics})
                            Put(All, Field, Apple.GetDashBox("com.apple.iTunes", Field))
                        Next
                    End If
                    Dim Mka As TagLib.Matroska.Tag = TryCast(T.GetTag(TagLib.TagTypes.Matroska, False), TagLib.Matroska.Tag)
                    If Not Mka Is Nothing Then
                        For Each Field As String In FilmFields
                            Put(All, Field, String.Join("; ", If(Mka.Get(Field, Nothing, False), Array.Empty(Of String)())))
                        Next
                    End If
                End If
            End Using
        Catch
            ' Unreadable file, no fields
        End Try
        ' A file bearing both spellings of Album Artist: the spaced one takes the
        ' unspaced one's place where that is empty, and goes where both agree; where
        ' they differ, both are shown.
        Dim Spaced As String = Nothing
        ' The comparison is case-sensitive: "X" under one spelling and "x" under the other
        ' both stay.
        If All.TryGetValue(SpacedAlbumArtist, Spaced) Then
            Dim Unspaced As String = Nothing
            If Not All.TryGetValue(AlbumArtist, Unspaced) OrElse Unspaced = "" Then
                All(AlbumArtist) = Spaced
                All.Remove(SpacedAlbumArtist)
            ElseIf String.Equals(Unspaced, Spaced, StringComparison.Ordinal) Then
                All.Remove(SpacedAlbumArtist)
            End If
        End If
        Return All
    End Function

    ''' <summary>The Work tried again while the file is held by another program.</summary>
    Private Shared Function Attempted(FullPath As String, Work As Action) As Boolean
        Dim Failure As Exception = Nothing
        Return Attempted(FullPath, Work, Failure)
    End Function

    ''' <summary>The Work tried again on an I/O failure, for ten seconds on a pool
    ''' thread and 300 ms otherwise. Failure names the failure after the tries run
    ''' out.</summary>
    Friend Shared Function Attempted(FullPath As String, Work As Action,
                                     ByRef Failure As Exception) As Boolean
        ' A pool thread may wait up to ten seconds for the file to come free; any other thread
        ' gives up after 300 ms.
        Dim Patience As Long = If(Threading.Thread.CurrentThread.IsThreadPoolThread,
                                  10000L, 300L)
        Dim Started As Long = FenreVel.Net48.TickCount64
        Dim Pause As Integer = 100
        Dim InWindow As Boolean = False
        Try
            Do
                ' The catch below retries an I/O failure only while time remains. Once
                ' Patience has passed, the same exception falls to the general catch and
                ' becomes Failure.
                Try
                    Work()
                    Return True
                Catch Ex As IO.IOException When FenreVel.Net48.TickCount64 - Started < Patience
                    ' Only the first sharing or lock violation calls LettingGoAndWait. Every
                    ' later failure sleeps instead, so that call is made at most once for each
                    ' Attempted.
                    If Not InWindow AndAlso IsSharing(Ex) Then
                        InWindow = True
                        FileChanges.LettingGoAndWait(FullPath, 3000)
                    Else
                        Threading.Thread.Sleep(Pause)
                        ' The pause doubles and stops at 800 ms: 100, 200, 400, 800, 800 and
                        ' so on.
                        Pause = Math.Min(Pause * 2, 800)
                    End If
                Catch Ex As Exception
                    Failure = Ex
                    Return False
                End Try
            Loop
        Finally
            ' Kept is called exactly when LettingGoAndWait was, however the loop ends.
            If InWindow Then FileChanges.Kept(FullPath)
        End Try
    End Function

    ''' <summary>True for a sharing or a lock violation.</summary>
    Private Shared Function IsSharing(Ex As IO.IOException) As Boolean
        ' The Win32 error code sits in the low 16 bits of the HRESULT. 0x20 is a sharing
        ' violation and 0x21 a lock violation.
        Dim Code As Integer = Ex.HResult And &HFFFF
        Return Code = &H20 OrElse Code = &H21
    End Function

    ''' <summary>One side of a number/total pair, trimmed; empty where that side
    ''' is missing.</summary>
    Private Shared Function Half(Text As String, Side As Integer) As String
        ' "3/12" gives "3" and "12"; "3" gives "3" and ""; Nothing gives "" for both sides.
        Dim Parts As String() = If(Text, "").Split("/"c)
        If Side >= Parts.Length Then Return ""
        Return Parts(Side).Trim()
    End Function

    ''' <summary>The track number as set in the tag, without a total after a slash,
    ''' read fresh from the file each time.</summary>
    Public Shared Function TrackAsWritten(FullPath As String) As String
        Dim Track As String = ""
        Read(FullPath).TryGetValue("TRACK", Track)
        ' TryGetValue leaves Track as Nothing on a miss. A Xiph or Matroska tag may hold
        ' "3/12" whole; this gives "3".
        Return If(Track, "").Split("/"c)(0).Trim()
    End Function

    ''' <summary>
    ''' A blank value leaves any earlier value for the name in place; a non-blank one overwrites
    ''' it, trimmed.
    ''' </summary>
    Private Shared Sub Put(Into As Dictionary(Of String, String), Name As String, Value As String)
        If Not String.IsNullOrWhiteSpace(Value) Then Into(Name) = Value.Trim()
    End Sub

    Public NotInheritable Class Field
        Public Name As String = ""

        ''' <summary>The distinct values this field bears across the files.</summary>
        Public ReadOnly Values As New List(Of String)

        Public ReadOnly Property Common As Boolean
            Get
                Return Values.Count = 1
            End Get
        End Property

        ''' <summary>The one value every file gives the field, empty where they differ.</summary>
        Public ReadOnly Property Value As String
            Get
                If Not Common Then Return ""
                Return Values(0)
            End Get
        End Property
    End Class

    ''' <summary>The named fields read across these files, each with its distinct
    ''' values: the standard ones first, then any other field a file holds.</summary>
    Public Shared Function Merged(Paths As IEnumerable(Of String)) As List(Of Field)
        ' Paths is enumerated more than once, so it must yield the same files each time.
        Dim [Each] As List(Of Dictionary(Of String, String)) =
            Paths.Select(Function(P) Read(P)).ToList()

        ' Music takes the AI fields as well; Matroska films the release year.
        Dim Musical As Boolean = Paths.Any(Function(P) FileKinds.KindOf(P, False) = FileKind.Music)
        ' One music file among them makes the AI fields shown for all.
        Dim Names As New List(Of String)(If(Musical, ForMusic, Standard))

        If Not Musical AndAlso Paths.Any(Function(P) MatroskaTags.IsMatroska(P)) AndAlso
           Not Names.Contains(ReleaseYear) Then
            ' RELEASE_YEAR goes right after YEAR: YEAR at index 8 puts it at 9. It is never
            ' added when any file is music, even a Matroska one.
            Names.Insert(Math.Max(0, Names.IndexOf("YEAR")) + 1, ReleaseYear)
        End If

        For Each Tags As Dictionary(Of String, String) In [Each]
            For Each Key As String In Tags.Keys
                ' Other fields follow in the order the files first hold them. The
                ' case-insensitive check keeps a name from being listed twice, and hidden
                ' fields are never listed.
                If Not Hidden(Key) AndAlso Not Names.Contains(Key, StringComparer.OrdinalIgnoreCase) Then Names.Add(Key)
            Next
        Next

        Dim Merge As New List(Of Field)
        For Each Name As String In Names
            Dim F As New Field With {.Name = Name}
            For Each Tags As Dictionary(Of String, String) In [Each]
                Dim Beat As String = ""
                ' TryGetValue sets Beat to Nothing on a miss. A field set on only some files
                ' therefore has two values and is not Common; one absent from every file is
                ' Common with Nothing as its value.
                Tags.TryGetValue(Name, Beat)
                ' Values compare ordinally, so "Rock" and "rock" are different values.
                If Not F.Values.Contains(Beat) Then F.Values.Add(Beat)
            Next
            ' Values is empty only when Paths is empty.
            If F.Values.Count = 0 Then F.Values.Add("")
            Merge.Add(F)
        Next
        Return Merge
    End Function

    ''' <summary>One named field written.</summary>
    Public Shared Function Write(FullPath As String, Name As String, Value As String) As Boolean
        Return Write(FullPath, {New KeyValuePair(Of String, String)(Name, Value)})
    End Function

    ''' <summary>Several fields written at once. A field without a name is passed by,
    ''' as is a Release Year on a kind of file with no place for it. False where
    ''' nothing was written.</summary>
    Public Shared Function Write(FullPath As String,
                                 Fields As IEnumerable(Of KeyValuePair(Of String, String))) As Boolean
        Dim Failure As Exception = Nothing
        Return Write(FullPath, Fields, Failure)
    End Function

    ''' <summary>Several fields written at once, the file tried again while it is held.
    ''' Failure names the failure.</summary>
    Public Shared Function Write(FullPath As String,
                                 Fields As IEnumerable(Of KeyValuePair(Of String, String)),
                                 ByRef Failure As Exception) As Boolean
        Dim Wanted As New List(Of KeyValuePair(Of String, String))
        For Each Field As KeyValuePair(Of String, String) In If(Fields,
                Array.Empty(Of KeyValuePair(Of String, String))())
            ' Names are trimmed and upper-cased, so lower-case keys match the standard names
            ' and the comparisons below. Values are trimmed, and an empty one removes the
            ' field.
            Dim Name As String = If(Field.Key, "").Trim().ToUpperInvariant()
            If Name = "" Then Continue For
            Wanted.Add(New KeyValuePair(Of String, String)(Name, If(Field.Value, "").Trim()))
        Next
        ' Nothing to write gives False with Failure left as it was.
        If Wanted.Count = 0 Then Return False

        If WritesAsMatroska(FullPath) Then
            Dim Result As Boolean = MatroskaWriter.Write(FullPath, Wanted, Failure)
            ' Forget is called whether or not the Matroska write succeeded.
            AudioFacts.Forget(FullPath)
            Return Result
        End If

        ' Other kinds have no place for a Release Year; it is passed by.
        If Wanted.Any(Function(P) P.Key = ReleaseYear) Then
            ' Dropped silently when other fields come with it; a Failure is set only where it
            ' was the only field.
            Wanted.RemoveAll(Function(P) P.Key = ReleaseYear)
            If Wanted.Count = 0 Then
                Failure = New NotSupportedException("This kind of file has no place to keep a Release Year.")
                Return False
            End If
        End If

        Return WriteWithTagLib(FullPath, Wanted, Failure)
    End Function

    ''' <summary>True for a Matroska file, or an unfinished torrent file whose finished
    ''' name is Matroska.</summary>
    Friend Shared Function WritesAsMatroska(FullPath As String) As Boolean
        ' A partial torrent name is judged by its finished name, so a download still in
        ' progress is written as Matroska.
        Return MatroskaTags.IsMatroska(FullPath) OrElse
               (TorrentFolder.IsPartialName(FullPath) AndAlso
                MatroskaTags.IsMatroska(TorrentFolder.FinishedName(FullPath)))
    End Function

    ''' <summary>The fields written through TagLib, the two Album Artist spellings
    ''' brought together afterwards.</summary>
    Friend Shared Function WriteWithTagLib(FullPath As String,
                                           Wanted As List(Of KeyValuePair(Of String, String)),
                                           ByRef Failure As Exception) As Boolean
        ' Opening, placing, merging and saving all run inside one attempt, so a retry reopens
        ' the file from scratch. An exception from any field, such as a FormatException from
        ' Counted or a NotSupportedException from Placed, ends the attempt before Save, and no
        ' field of the batch reaches the file.
        If Not Attempted(FullPath,
                Sub()
                    Using T As TagLib.File = TagLib.File.Create(FullPath)
                        For Each Field As KeyValuePair(Of String, String) In Wanted
                            Placed(T, Field.Key, Field.Value)
                        Next
                        ' Said is True only where ALBUMARTIST was among the fields written.
                        ' The comparison holds because Write upper-cases every name.
                        Merged(T, Wanted.Any(Function(P) P.Key = AlbumArtist))
                        T.Save()
                    End Using
                End Sub, Failure) Then Return False
        ' AudioFacts forgets the file only after a save that succeeded.
        AudioFacts.Forget(FullPath)
        Return True
    End Function

    ''' <summary>A value into a Matroska tag, its stand-ins removed first; the Title
    ''' set on the file's own tag as well.</summary>
    Private Shared Sub PlacedInMatroska(Tagged As TagLib.File, Field_ As String, Wanted As String)
        ' Asked with create set; Nothing means the file cannot hold a Matroska tag.
        Dim M As TagLib.Matroska.Tag = TryCast(Tagged.GetTag(TagLib.TagTypes.Matroska, True), TagLib.Matroska.Tag)
        If M Is Nothing Then Throw New NotSupportedException("This file has no room for a tag.")
        If Not Wanted = "" AndAlso NeedsNumber(Field_) Then Counted(Wanted)
        For Each Stand As String In MatroskaTags.StandIns(Field_)
            Dim N As Integer = Stand.IndexOf("/"c)
            If N < 0 Then
                M.Remove(Stand, Nothing)
            Else
                Dim At As TagLib.Matroska.Tag = M.Parent
                While Not At Is Nothing
                    If At.TargetTypeValue = 70 Then At.Remove(Stand.Substring(N + 1), Nothing)
                    At = At.Parent
                End While
            End If
        Next
        For Each Spelling As String In MatroskaTags.WrittenAs(Field_)
            ' Every spelling takes the same value, or all are removed for an empty one.
            If Wanted = "" Then M.Remove(Spelling, Nothing) Else M.Set(Spelling, Nothing, Wanted)
        Next
        ' The Title is what players show as the file's name.
        If Field_ = "TITLE" Then
            Tagged.Tag.Title = If(Wanted = "", Nothing, Wanted)
        End If
    End Sub

    ''' <summary>True for the fields whose value must be a number.</summary>
    Friend Shared Function NeedsNumber(Field_ As String) As Boolean
        Select Case Field_
            Case "TRACK", "TOTALTRACKS", "DISCNUMBER", "TOTALDISCS", "YEAR",
                 ReleaseYear, "BPM" : Return True
            Case Else : Return False
        End Select
    End Function

    ''' <summary>One value into the place the file's format keeps that field.</summary>
    Private Shared Sub Placed(Tagged As TagLib.File, Field_ As String, Wanted As String)
        If MatroskaTags.IsMatroska(Tagged.Name) Then
            PlacedInMatroska(Tagged, Field_, Wanted)
            Return
        End If
        ' A Xiph comment takes every field by its own key; other files take the
        ' numbered frames, then the standard fields, then a user text frame, a
        ' Matroska field or an Apple dash box.
        Dim Xiph As TagLib.Ogg.XiphComment = TryCast(Tagged.GetTag(TagLib.TagTypes.Xiph, True), TagLib.Ogg.XiphComment)
        If Not Xiph Is Nothing Then
            Dim Key As String = XiphKey(Field_)
            If Wanted = "" Then
                Xiph.RemoveField(Key)
            Else
                Xiph.SetField(Key, {Wanted})
            End If
        ElseIf Not NumberedFrame(Tagged, Field_, Wanted) AndAlso
               Not StandardWritten(Tagged.Tag, Field_, Wanted) Then
            ' Reached only when neither NumberedFrame nor StandardWritten took the field.
            ' NumberedFrame is asked first because StandardWritten would set the track and
            ' disc fields through the tag's Track and Disc properties, while an Id3v2 number
            ' and its total are kept apart.
            Dim Id3 As TagLib.Id3v2.Tag = TryCast(Tagged.GetTag(TagLib.TagTypes.Id3v2, True), TagLib.Id3v2.Tag)
            If Not Id3 Is Nothing Then
                ' Asked with create set, so there is always a frame to fill or to remove.
                Dim Frame As TagLib.Id3v2.UserTextInformationFrame = TagLib.Id3v2.UserTextInformationFrame.Get(Id3, Field_, True)
                If Wanted = "" Then
                    Id3.RemoveFrame(Frame)
                Else
                    Frame.Text = {Wanted}
                End If
            Else
                Dim Matroska As TagLib.Matroska.Tag = TryCast(Tagged.GetTag(TagLib.TagTypes.Matroska, True), TagLib.Matroska.Tag)
                Dim Apple As TagLib.Mpeg4.AppleTag = TryCast(Tagged.GetTag(TagLib.TagTypes.Apple, True), TagLib.Mpeg4.AppleTag)
                If Not Matroska Is Nothing Then
                    If Wanted = "" Then Matroska.Remove(Field_, Nothing) Else Matroska.Set(Field_, Nothing, Wanted)
                ElseIf Not Apple Is Nothing Then
                    Apple.SetDashBox("com.apple.iTunes", Field_, If(Wanted = "", Nothing, Wanted))
                Else
                    Throw New NotSupportedException("This file has no room for an extended field.")
                End If
            End If
        End If
        ' The lyrics are kept in one place only: the plain lyrics field goes.
        If Field_ = Lyrics Then
            ' StandardWritten maps only the plain LYRICS name to Tag.Lyrics, so LYRICS-ENG
            ' goes to an extended field. Without this clearing, writing an empty LYRICS-ENG
            ' would remove that field and Read would show the old plain lyrics again.
            If Not Xiph Is Nothing Then
                Xiph.RemoveField(GenericLyrics)
            ElseIf Not String.IsNullOrEmpty(Tagged.Tag.Lyrics) Then
                Tagged.Tag.Lyrics = Nothing
            End If
        End If
    End Sub

    ''' <summary>The spaced ALBUM ARTIST brought into the unspaced one where that is
    ''' empty, and removed where both agree or where Said, the Album Artist having
    ''' been written.</summary>
    Private Shared Sub Merged(Tagged As TagLib.File, Said As Boolean)
        Dim Xiph As TagLib.Ogg.XiphComment = TryCast(Tagged.GetTag(TagLib.TagTypes.Xiph, False), TagLib.Ogg.XiphComment)
        Dim Id3 As TagLib.Id3v2.Tag = TryCast(Tagged.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
        Dim Left As String
        Dim Right As String
        Dim Stale As TagLib.Id3v2.UserTextInformationFrame = Nothing
        If Not Xiph Is Nothing Then
            Left = String.Join("; ", If(Xiph.GetField(SpacedAlbumArtist), Array.Empty(Of String)()))
            Right = String.Join("; ", If(Xiph.GetField(AlbumArtist), Array.Empty(Of String)()))
        ElseIf Not Id3 Is Nothing Then
            Stale = Id3.GetFrames(Of TagLib.Id3v2.UserTextInformationFrame)().FirstOrDefault(Function(F) String.Equals(If(F.Description, "").Trim(), SpacedAlbumArtist, StringComparison.OrdinalIgnoreCase))
            If Stale Is Nothing Then Return
            Left = String.Join("; ", If(Stale.Text, Array.Empty(Of String)()))
            Right = String.Join("; ", If(Id3.AlbumArtists, Array.Empty(Of String)()))
        Else
            Return
        End If
        ' Only a Xiph comment gets here with no stale frame; with no spaced value there is
        ' nothing to move or remove.
        If Left = "" AndAlso Stale Is Nothing Then Return
        ' Spaced "A" with unspaced empty, not Said, copies "A" into ALBUMARTIST and drops the
        ' spaced field. Spaced "A" with unspaced "B", not Said, keeps both. When Said, the
        ' spaced field always goes, so a written or blanked Album Artist is the only one left.
        If Right = "" AndAlso Not Said Then
            ' Id3v2 takes the spaced value split on semicolons, as any written Album Artist
            ' is.
            If Not Xiph Is Nothing Then Xiph.SetField(AlbumArtist, {Left}) Else Id3.AlbumArtists = Split_(Left)
        ElseIf Not Said AndAlso Not String.Equals(Right, Left, StringComparison.Ordinal) Then
            Return
        End If
        If Not Xiph Is Nothing Then Xiph.RemoveField(SpacedAlbumArtist) Else Id3.RemoveFrame(Stale)
    End Sub

    ''' <summary>A track or disc number kept in the number/total pair of a TRCK or TPOS
    ''' frame. A total is kept in a user text frame, the number alone in the pair.
    ''' True when the field was written there.</summary>
    Private Shared Function NumberedFrame(Tagged As TagLib.File, Field_ As String, Wanted As String) As Boolean
        Dim Back As String = ""
        Dim Halfway As String = ""
        Dim Replaced As Boolean = False
        ' Back is the frame holding the number/total pair, and Halfway the user text frame the
        ' total is kept in. Replaced marks a total being written.
        Select Case Field_
            Case "TRACK" : Back = "TRCK" : Halfway = "TOTALTRACKS"
            Case "TOTALTRACKS" : Back = "TRCK" : Halfway = "TOTALTRACKS" : Replaced = True
            Case "DISCNUMBER" : Back = "TPOS" : Halfway = "TOTALDISCS"
            Case "TOTALDISCS" : Back = "TPOS" : Halfway = "TOTALDISCS" : Replaced = True
            Case Else : Return False
        End Select
        Dim Id3 As TagLib.Id3v2.Tag = TryCast(Tagged.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
        If Id3 Is Nothing Then
            ' MPEG audio, AIFF and RIFF files get an Id3v2 tag made for them.
            If TypeOf Tagged Is TagLib.Mpeg.AudioFile OrElse
               TypeOf Tagged Is TagLib.Aiff.File OrElse
               TypeOf Tagged Is TagLib.Riff.File Then
                ' Only these file types gain a new Id3v2 tag. Others without one fall through
                ' to StandardWritten.
                Id3 = TryCast(Tagged.GetTag(TagLib.TagTypes.Id3v2, True), TagLib.Id3v2.Tag)
            End If
            If Id3 Is Nothing Then Return False
        End If
        ' Counted only checks the value. The text goes into the frame as given, so "03" is
        ' accepted and kept as "03".
        If Not Wanted = "" Then Counted(Wanted)
        Dim Number As String = Half(Id3.GetTextAsString(CType(Back, TagLib.ByteVector)), 0)
        Dim Total As String = Half(Id3.GetTextAsString(CType(Back, TagLib.ByteVector)), 1)
        ' TRCK "3/12" with TOTALTRACKS written as 14 leaves the user text frame at "14" and
        ' TRCK at "3". With no total in the pair, the pair is not touched.
        If Replaced Then
            ' The total goes into its own frame.
            Dim Frame As TagLib.Id3v2.UserTextInformationFrame = TagLib.Id3v2.UserTextInformationFrame.Get(Id3, Halfway, True)
            If Wanted = "" Then Id3.RemoveFrame(Frame) Else Frame.Text = {Wanted}
            ' The pair keeps the number alone.
            If Not Total = "" Then
                Numbered(Id3, Back, Number)
            End If
            Return True
        End If
        ' A total in the pair moves to its own frame, unless that frame already
        ' holds one, before the number is written alone.
        If Not Total = "" Then
            ' TRCK "3/12" with TRACK written as 4, and no total in its own frame, gives
            ' TOTALTRACKS "12" and TRCK "4". A total already in the user text frame wins over
            ' the pair's.
            Dim Fields As TagLib.Id3v2.UserTextInformationFrame = TagLib.Id3v2.UserTextInformationFrame.Get(Id3, Halfway, True)
            If Fields.Text Is Nothing OrElse Fields.Text.Length = 0 OrElse
               String.Join("", Fields.Text).Trim() = "" Then Fields.Text = {Total}
        End If
        ' An empty number removes the TRCK or TPOS frame, but a total already moved out stays.
        Numbered(Id3, Back, Wanted)
        ' Only the track number has an Id3v1 copy.
        If Field_ = "TRACK" Then MirroredToV1(Tagged, Wanted)
        Return True
    End Function

    ''' <summary>The track number copied into an Id3v1 tag, for programs that read
    ''' nothing else.</summary>
    Private Shared Sub MirroredToV1(Tagged As TagLib.File, Wanted As String)
        Dim V1 As TagLib.Tag = Tagged.GetTag(TagLib.TagTypes.Id3v1, False)
        ' An Id3v1 tag is never created here, only updated.
        If V1 Is Nothing Then Return
        Dim Number As UInteger = Counted(Wanted)
        ' The Id3v1 track is one byte. A number above 255 is written as 0, and an empty value
        ' also gives 0.
        V1.Track = If(Number > 255, 0UI, Number)
    End Sub

    ''' <summary>A number set alone in the frame; an empty number removes the frame.</summary>
    Private Shared Sub Numbered(Id3 As TagLib.Id3v2.Tag, Frame As String, Number As String)
        ' Nothing or whitespace removes every frame with that ID.
        If If(Number, "").Trim() = "" Then
            Id3.RemoveFrames(CType(Frame, TagLib.ByteVector))
            Return
        End If
        Id3.SetTextFrame(CType(Frame, TagLib.ByteVector), {Number.Trim()})
    End Sub

    ''' <summary>The text of a named Id3v2 frame, empty where none is held.</summary>
    Public Shared Function FrameText(FullPath As String, Frame As String) As String
        ' Any failure to open or read gives "", the same as a missing frame.
        Try
            Using T As TagLib.File = TagLib.File.Create(FullPath)
                Dim Id3 As TagLib.Id3v2.Tag = TryCast(T.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
                If Id3 Is Nothing Then Return ""
                Return If(Id3.GetTextAsString(CType(Frame, TagLib.ByteVector)), "")
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>True for a standard field, set; False for any other name.</summary>
    Private Shared Function StandardWritten(T As TagLib.Tag, Field_ As String, Wanted As String) As Boolean
        ' An empty value clears the field: Nothing for text, no entries for lists, 0 for
        ' numbers.
        Select Case Field_
            Case "TITLE" : T.Title = If(Wanted = "", Nothing, Wanted)
            Case "ARTIST" : T.Performers = Split_(Wanted)
            Case "ALBUM" : T.Album = If(Wanted = "", Nothing, Wanted)
            Case AlbumArtist : T.AlbumArtists = Split_(Wanted)
            Case "TRACK" : T.Track = Counted(Wanted)
            Case "TOTALTRACKS" : T.TrackCount = Counted(Wanted)
            Case "DISCNUMBER" : T.Disc = Counted(Wanted)
            Case "TOTALDISCS" : T.DiscCount = Counted(Wanted)
            Case "YEAR" : T.Year = Counted(Wanted)
            Case "GENRE" : T.Genres = Split_(Wanted)
            Case "COMPOSER" : T.Composers = Split_(Wanted)
            Case "CONDUCTOR" : T.Conductor = If(Wanted = "", Nothing, Wanted)
            Case "COMMENT" : T.Comment = If(Wanted = "", Nothing, Wanted)
            Case "COPYRIGHT" : T.Copyright = If(Wanted = "", Nothing, Wanted)
            Case "GROUPING" : T.Grouping = If(Wanted = "", Nothing, Wanted)
            Case "PUBLISHER" : T.Publisher = If(Wanted = "", Nothing, Wanted)
            Case "SUBTITLE" : T.Subtitle = If(Wanted = "", Nothing, Wanted)
            Case "DESCRIPTION" : T.Description = If(Wanted = "", Nothing, Wanted)
            Case GenericLyrics : T.Lyrics = If(Wanted = "", Nothing, Wanted)
            Case "BPM" : T.BeatsPerMinute = Counted(Wanted)
            Case Else : Return False
        End Select
        Return True
    End Function

    ''' <summary>A semicolon-separated list into its values, empty ones left out.</summary>
    Private Shared Function Split_(Wanted As String) As String()
        If Wanted = "" Then Return Array.Empty(Of String)()
        ' "Rock; ; Pop " gives {"Rock", "Pop"}. An empty value gives no entries.
        Return Wanted.Split(";"c).Select(Function(S) S.Trim()).Where(Function(S) Not S = "").ToArray()
    End Function

    ''' <summary>A count as a number: zero for nothing; anything that is not a number
    ''' throws.</summary>
    Private Shared Function Counted(Wanted As String) As UInteger
        If Wanted = "" Then Return 0UI
        Dim Number As UInteger
        ' Nothing counts as empty, since VB string equality treats it as "". Whole numbers
        ' from 0 to 4294967295 pass. "12.0", "-1" or "4294967296" throw, and the exception
        ' ends the whole write.
        If Not UInteger.TryParse(Wanted, Number) Then Throw New FormatException(Wanted & " is not a number.")
        Return Number
    End Function

    ''' <summary>The recipe a film holds, in an Apple dash box or a Matroska field;
    ''' "" where none.</summary>
    Public Shared Function Recipe(FullPath As String) As String
        Try
            Using T As TagLib.File = TagLib.File.Create(FullPath)
                Dim Apple As TagLib.Mpeg4.AppleTag = TryCast(T.GetTag(TagLib.TagTypes.Apple, False), TagLib.Mpeg4.AppleTag)
                If Not Apple Is Nothing Then
                    ' An Apple tag with an empty recipe falls through to the Matroska field.
                    Dim Text As String = Apple.GetDashBox(RecipeMeaning, RecipeName)
                    If Not String.IsNullOrEmpty(Text) Then Return Text
                End If
                Dim Mka As TagLib.Matroska.Tag = TryCast(T.GetTag(TagLib.TagTypes.Matroska, False), TagLib.Matroska.Tag)
                ' Several values are joined with nothing between them.
                If Not Mka Is Nothing Then Return String.Join("", If(Mka.Get(RecipeTag, Nothing, False), Array.Empty(Of String)()))
            End Using
        Catch
            ' Unreadable file, no recipe
        End Try
        Return ""
    End Function

    Private Const RecipeMeaning As String = "com.desktopminder"
    Private Const RecipeName As String = "Recipe"

    ''' <summary>The Matroska field the recipe is kept in.</summary>
    Private Const RecipeTag As String = "DESKTOPMINDER_RECIPE"

    ''' <summary>The recipe written into a film, in a Matroska field or an Apple dash
    ''' box.</summary>
    Public Shared Function WriteRecipe(FullPath As String, Value As String) As Boolean
        If MatroskaTags.IsMatroska(FullPath) Then
            ' Goes through Write, so it takes the Matroska writer and its retries; Nothing is
            ' written as an empty value.
            Return Write(FullPath, {New KeyValuePair(Of String, String)(RecipeTag, If(Value, ""))})
        End If
        Return Attempted(FullPath,
            Sub()
                Using T As TagLib.File = TagLib.File.Create(FullPath)
                    Dim Apple As TagLib.Mpeg4.AppleTag = TryCast(T.GetTag(TagLib.TagTypes.Apple, True), TagLib.Mpeg4.AppleTag)
                    ' Matroska is asked for only where no Apple tag can be had, so at most one
                    ' kind of tag is created.
                    Dim Matroska As TagLib.Matroska.Tag = If(Apple Is Nothing,
                        TryCast(T.GetTag(TagLib.TagTypes.Matroska, True), TagLib.Matroska.Tag), Nothing)
                    If Not Apple Is Nothing Then
                        Apple.SetDashBox(RecipeMeaning, RecipeName, Value)
                    ElseIf Not Matroska Is Nothing Then
                        Matroska.Set(RecipeTag, Nothing, Value)
                    Else
                        Throw New NotSupportedException("This film has no room for the recipe.")
                    End If
                    T.Save()
                End Using
            End Sub)
    End Function

    ''' <summary>A picture a tag holds: its data, its MIME type and its description.</summary>
    Public NotInheritable Class Cover
        Public Data As Byte() = Array.Empty(Of Byte)()
        Public Mime As String = ""
        Public Description As String = ""
    End Class

    ''' <summary>The first picture a file's tag holds, Nothing where none is read.</summary>
    Public Shared Function CoverOf(FullPath As String) As Cover
        Try
            Using T As TagLib.File = TagLib.File.Create(FullPath)
                ' Only the first picture is returned, whatever its type.
                Dim Pictures As TagLib.IPicture() = T.Tag.Pictures
                If Pictures Is Nothing OrElse Pictures.Length = 0 OrElse
                   Pictures(0).Data Is Nothing Then Return Nothing
                Return New Cover With {.Data = Pictures(0).Data.Data,
                                       .Mime = If(Pictures(0).MimeType, ""),
                                       .Description = If(Pictures(0).Description, "")}
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>One front cover set for the file, replacing any pictures it held.
    ''' Empty data removes the pictures.</summary>
    Public Shared Function SetCover(FullPath As String, Data As Byte(), Mime As String) As Boolean
        If Data Is Nothing OrElse Data.Length = 0 Then Return RemoveCover(FullPath)
        If Not Attempted(FullPath,
                Sub()
                    Using T As TagLib.File = TagLib.File.Create(FullPath)
                        ' VB string equality treats Nothing as "", so a missing MIME type also
                        ' gives image/jpeg.
                        Dim Picture As New TagLib.Picture(New TagLib.ByteVector(Data)) With {
                            .MimeType = If(Mime = "", "image/jpeg", Mime),
                            .Type = TagLib.PictureType.FrontCover,
                            .Description = "Front Cover"}
                        ' Replaces every picture, of any type, with this one.
                        T.Tag.Pictures = {Picture}
                        T.Save()
                    End Using
                End Sub) Then Return False
        AudioFacts.Forget(FullPath)
        Return True
    End Function

    ''' <summary>All pictures removed from the file's tag.</summary>
    Public Shared Function RemoveCover(FullPath As String) As Boolean
        If Not Attempted(FullPath,
                Sub()
                    Using T As TagLib.File = TagLib.File.Create(FullPath)
                        T.Tag.Pictures = Array.Empty(Of TagLib.IPicture)()
                        T.Save()
                    End Using
                End Sub) Then Return False
        AudioFacts.Forget(FullPath)
        Return True
    End Function

    ''' <summary>The MIME type of a picture file, from its extension.</summary>
    Public Shared Function MimeOf(PicturePath As String) As String
        Select Case IO.Path.GetExtension(If(PicturePath, "")).ToLowerInvariant()
            Case ".png" : Return "image/png"
            Case ".gif" : Return "image/gif"
            Case ".bmp" : Return "image/bmp"
            Case ".webp" : Return "image/webp"
            ' An unknown or missing extension is taken as JPEG. The extension is compared in
            ' lower case.
            Case Else : Return "image/jpeg"
        End Select
    End Function

End Class
