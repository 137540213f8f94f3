Imports FenreVel
Imports FenreVel.SuperAudio
Imports System.IO
Imports TagLib

''' <summary>
''' Everything known about the audio file on disk right now: its tags and its audio properties. The player, the browser and
''' every tile read this one object, so they all show the same text. One load per file version; after that it is a cache lookup.
''' </summary>
Public NotInheritable Class AudioFacts

    ''' <summary>The empty facts, handed back for MIDI files and for files that cannot be read.</summary>
    Public Shared ReadOnly Nothing_ As New AudioFacts

    ''' <summary>The tag fields <see cref="Write"/> can set. Changes are written into the file itself.</summary>
    Public Shared ReadOnly Writable As String() = {"Title", "Artist", "Album", "AlbumArtist", "Track", "Composer"}

    ''' <summary>
    ''' Used only for Nothing_, so every field keeps its default.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Reads the tags and the audio properties of an open file, then grades its quality when a bitrate or a
    ''' sample rate is known.</summary>
    Private Sub New(Tagged As TagLib.File, FullPath As String)
        Try
            Title = Tagged.Tag.Title & ""
            ' With no performer, Artist falls back to the album artist.
            Artist = If(Tagged.Tag.FirstPerformer, If(Tagged.Tag.FirstAlbumArtist, ""))
            Album = Tagged.Tag.Album & ""
            AlbumArtist = Tagged.Tag.FirstAlbumArtist & ""
            Track = Tagged.Tag.Track
            TrackWritten = Written(Tagged)
            Genre = Tagged.Tag.FirstGenre & ""
            Year = Tagged.Tag.Year
        Catch ex As Exception
        End Try
        ' Separate Try blocks keep the first group of fields when a later tag read throws.
        ' Fields set before a throw inside a block keep their values.
        Try
            Composer = Tagged.Tag.FirstComposer & ""
            Conductor = Tagged.Tag.Conductor & ""
            Disc = Tagged.Tag.Disc
            DiscCount = Tagged.Tag.DiscCount
            BeatsPerMinute = Tagged.Tag.BeatsPerMinute
            Comment = OneLine(Tagged.Tag.Comment)
            Copyright = Tagged.Tag.Copyright & ""
        Catch ex As Exception
        End Try
        '  Matroska files keep their tags as flat name/value pairs
        If TypeOf Tagged Is TagLib.Matroska.File Then
            ' These values replace the ones read above; a name missing from the map becomes
            ' "".
            Try
                Dim Flat = MatroskaTags.Flat(Tagged)
                Title = Said(Flat, "TITLE")
                Album = Said(Flat, "ALBUM")
                AlbumArtist = Said(Flat, "ALBUMARTIST")
                Artist = If(Said(Flat, "ARTIST") = "", AlbumArtist, Said(Flat, "ARTIST"))
                Genre = Said(Flat, "GENRE")
                Composer = Said(Flat, "COMPOSER")
                Conductor = Said(Flat, "CONDUCTOR")
                Comment = OneLine(Said(Flat, "COMMENT"))
                Copyright = Said(Flat, "COPYRIGHT")
                ' "3/12" becomes "3".
                TrackWritten = Said(Flat, "TRACK").Split("/"c)(0).Trim
                Dim n As UInteger
                ' Text that is not a whole number leaves Track at 0.
                Track = If(UInteger.TryParse(TrackWritten, n), CInt(n), 0)
                Year = If(UInteger.TryParse(Said(Flat, "YEAR"), n), CInt(n), 0)
            Catch ex As Exception
            End Try
        End If
        Try
            If Tagged.Properties IsNot Nothing Then
                Seconds = Tagged.Properties.Duration.TotalSeconds
                Bitrate = Tagged.Properties.AudioBitrate
                SampleRate = Tagged.Properties.AudioSampleRate
                Channels = Tagged.Properties.AudioChannels
                BitsPerSample = Tagged.Properties.BitsPerSample
                Lossless = SuperAudio.Extensions.LosslessKind(New FileInfo(FullPath), Tagged.Properties)
            End If
        Catch ex As Exception
        End Try
        '  No bitrate, or one too large to believe: measure it from the file size and the length
        If Bitrate <= 0 OrElse Bitrate > 20000 Then
            Try
                ' Without a known length there is nothing to divide by, so the bitrate stays
                ' as it was.
                If Seconds > 0 Then Bitrate = CInt(New FileInfo(FullPath).Length * 8 / Seconds / 1000)
            Catch ex As Exception
                Bitrate = 0
            End Try
        End If
        ' Without a bitrate or a sample rate, Quality stays Unknown and QualityText stays
        ' empty.
        If Bitrate > 0 OrElse SampleRate > 0 Then
            Quality = SuperAudio.Extensions.QualityOf(Bitrate, Lossless, SampleRate, BitsPerSample)
            Graded = True
        End If
    End Sub

    Private Shared Function Said(Flat As Dictionary(Of String, String), Name As String) As String
        Dim Said_ As String = Nothing
        ' A name stored with a null value also gives "".
        Return If(Flat.TryGetValue(Name, Said_), If(Said_ & "", ""), "")
    End Function

    ''' <summary>The track as the tag wrote it, before any "/" - <see cref="TrackText"/>.</summary>
    Public ReadOnly TrackWritten As String = ""

    ''' <summary>The quality grade; meaningful only when <see cref="Graded"/> is set.</summary>
    Public ReadOnly Quality As SuperAudio.AudioQuality = SuperAudio.AudioQuality.Unknown
    Public ReadOnly Property QualityText As String
        Get
            Return If(Graded, Quality.ToString, "")
        End Get
    End Property

    ''' <summary>True only when a bitrate or a sample rate was known to grade by.</summary>
    Public ReadOnly Graded As Boolean

    ''' <summary>Writes one of the <see cref="Writable"/> fields into the file. Tag fields only, never the audio bytes;
    ''' MIDI files take no tags and are left alone. Returns False when nothing was written.</summary>
    Public Shared Function CanWrite(FullPath As String) As Boolean
        If String.IsNullOrEmpty(FullPath) Then Return False
        ' MIDI files take no tags.
        Return Not MidiRender.IsMidi(FullPath)
    End Function

    Public Shared Function Write(FullPath As String, Field As String, Value As String) As Boolean
        If Not CanWrite(FullPath) Then Return False
        ' Nothing becomes "", then surrounding spaces are removed.
        Value = (Value & "").Trim
        If Not Writable.Contains(Field) Then Return False
        Dim Track_ As UInteger = 0
        ' An empty value is allowed and leaves Track_ at 0. Any other text must parse as a
        ' whole number or nothing is written.
        If Field = "Track" AndAlso Value <> "" AndAlso Not UInteger.TryParse(Value, Track_) Then Return False
        If TagFields.WritesAsMatroska(FullPath) Then
            '  Matroska tags are written by name
            Return TagFields.Write(FullPath, If(Field = "Title", "TITLE", If(Field = "Artist", "ARTIST", If(Field = "Album", "ALBUM", If(Field = "AlbumArtist", "ALBUMARTIST", If(Field = "Composer", "COMPOSER", "TRACK"))))), Value)
        End If
        Dim Problem As Exception = Nothing
        If Not TagFields.Attempted(FullPath, Sub()
                                                 Using Tagged = TagLib.File.Create(FullPath)
                                                     Select Case Field
                                                         ' An empty value clears the field instead of storing
                                                         ' "".
                                                         Case "Title" : Tagged.Tag.Title = If(Value = "", Nothing, Value)
                                                         Case "Artist" : Tagged.Tag.Performers = If(Value = "", Array.Empty(Of String), {Value})
                                                         Case "Album" : Tagged.Tag.Album = If(Value = "", Nothing, Value)
                                                         Case "AlbumArtist" : Tagged.Tag.AlbumArtists = If(Value = "", Array.Empty(Of String), {Value})
                                                         Case "Composer" : Tagged.Tag.Composers = If(Value = "", Array.Empty(Of String), {Value})
                                                         Case "Track" : Tagged.Tag.Track = Track_
                                                     End Select
                                                     Tagged.Save()
                                                 End Using
                                             End Sub, Problem) Then Return False
        ' The cached facts for this path no longer match the file, so they are dropped.
        Forget(FullPath) ' let go of the old truth
        Return True
    End Function


    ''' <summary>The tag's track as written, the part before any "/".</summary>
    Private Shared Function Written(Tagged As TagLib.File) As String
        Try
            Dim Xiph = TryCast(Tagged.GetTag(TagTypes.Xiph, False), TagLib.Ogg.XiphComment)
            If Xiph IsNot Nothing Then
                Dim Fields = Xiph.GetField("TRACKNUMBER")
                ' Only the first TRACKNUMBER value is used, cut at "/".
                Return If(Fields IsNot Nothing AndAlso Fields.Length > 0, Fields(0), "").Split("/"c)(0).Trim
            End If
            Dim Id3 = TryCast(Tagged.GetTag(TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
            ' The ID3v2 TRCK frame as text, cut at "/".
            If Id3 IsNot Nothing Then Return If(Id3.GetTextAsString(CType("TRCK", ByteVector)), "").Split("/"c)(0).Trim
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>Joins the lines of a tag into one line, each line trimmed.</summary>
    Private Shared Function OneLine(Said As String) As String
        If String.IsNullOrEmpty(Said) Then Return ""
        ' "a\r\n  b " becomes "a b"; empty lines are dropped.
        Return String.Join(" ", Said.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(Part) Part.Trim)).Trim
    End Function

    Public ReadOnly Title As String = ""
    Public ReadOnly Artist As String = ""
    Public ReadOnly Album As String = ""
    ''' <summary>The album artist tag; <see cref="Artist"/> falls back to it when the file names no performer.</summary>
    Public ReadOnly AlbumArtist As String = ""
    Public ReadOnly Track As UInteger = 0
    Public ReadOnly Property TrackText As String
        Get
            ' The written text is preferred, so "03" shows as "03" and not "3".
            If TrackWritten <> "" Then Return TrackWritten
            Return If(Track > 0, Track.ToString & "", "")
        End Get
    End Property
    Public ReadOnly Genre As String = ""
    Public ReadOnly Year As UInteger = 0
    Public ReadOnly Property YearText As String
        Get
            ' Years outside 1 to 9999 show as empty.
            Return If(Year > 0 AndAlso Year <= 9999, Year.ToString & "", "")
        End Get
    End Property
    Public ReadOnly Composer As String = ""
    Public ReadOnly Conductor As String = ""
    Public ReadOnly Disc As UInteger = 0
    Public ReadOnly DiscCount As UInteger = 0
    ''' <summary>'3/12' or just '3'.</summary>
    Public ReadOnly Property DiscText As String
        Get
            If Disc <= 0 Then Return ""
            Return If(DiscCount > 0, Disc & "/" & DiscCount & "", Disc.ToString & "")
        End Get
    End Property
    Public ReadOnly BeatsPerMinute As UInteger = 0
    Public ReadOnly Property BeatsText As String
        Get
            Return If(BeatsPerMinute > 0, BeatsPerMinute.ToString & "", "")
        End Get
    End Property
    ''' <summary>One line no matter how many lines the file holds.</summary>
    Public ReadOnly Comment As String = ""
    Public ReadOnly Copyright As String = ""

    Public ReadOnly Seconds As Double, Bitrate As Integer, SampleRate As Integer, Channels As Integer, BitsPerSample As Integer, Lossless As Boolean
    Public ReadOnly Property LengthText As String
        Get
            ' Rounded to whole seconds: 185.6 shows as "00:03:06".
            Return If(Seconds > 0, TimeSpan.FromSeconds(Math.Round(Seconds)).ToString("hh\:mm\:ss"), "")
        End Get
    End Property
    Public ReadOnly Property BitrateText As String
        Get
            Return If(Bitrate > 0, Bitrate & " kbps", "")
        End Get
    End Property
    Public ReadOnly Property FrequencyText As String
        Get
            ' 44100 shows as "44.1 kHz"; 48000 shows as "48 kHz".
            Return If(SampleRate > 0, (SampleRate / 1000).ToString("0.#") & " kHz", "")
        End Get
    End Property
    Public ReadOnly Property ChannelsText As String
        Get
            Select Case Channels
                Case 0 : Return ""
                Case 1 : Return "Mono"
                Case 2 : Return "Stereo"
                Case 4 : Return "Quad"
                Case 6 : Return "5.1"
                Case 8 : Return "7.1"
                Case Else : Return Channels & " channels"
            End Select
        End Get
    End Property
    ''' <summary>Like '24-bit'.</summary>
    Public ReadOnly Property BitDepthText As String
        Get
            Return If(BitsPerSample > 0, BitsPerSample & "-bit", "")
        End Get
    End Property

#Region "Getting Facts For Files"

    Private Const Room = 5000
    ''' <summary>The latest facts per path and write time. Cleared (not LRU-paged) at the cap - knowledge is rebuilt on demand.</summary>
    Private Shared ReadOnly Known As New Dictionary(Of String, AudioFacts)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Every use of Known holds this lock.
    ''' </summary>
    Private Shared ReadOnly Gate As New Object

    ''' <summary>
    ''' The facts of a file, from the cache when the file has not changed since it was read.
    ''' </summary>
    ''' <param name="FullPath"></param>
    ''' <returns></returns>
    Public Shared Function Of_(FullPath As String) As AudioFacts
        ' An empty path is not cached.
        If String.IsNullOrEmpty(FullPath) Then Return Nothing_
        If Not MidiRender.IsMidi(FullPath) Then
            Dim Key = FullPath
            Try
                ' The write time goes into the key, so a file changed on disk misses the cache
                ' and is read again. The entry for the old time stays until Forget or the cap
                ' clears it.
                Key &= "|" & IO.File.GetLastWriteTimeUtc(FullPath).Ticks
            Catch ex As Exception
            End Try
            SyncLock Gate
                Dim Prior As AudioFacts = Nothing
                If Known.TryGetValue(Key, Prior) Then Return Prior
            End SyncLock
            Dim Facts As AudioFacts = Nothing_
            ' The file is read outside the lock so a slow read does not hold up other callers.
            ' Two callers may read the same file at once; the later store simply replaces the
            ' earlier one.
            Try
                Using Tagged = TagLib.File.Create(FullPath, ReadStyle.Average)
                    Facts = New AudioFacts(Tagged, FullPath)
                End Using
            Catch ex As Exception
            End Try
            SyncLock Gate
                ' At the cap the whole cache is emptied rather than trimmed.
                If Known.Count >= Room Then Known.Clear()
                ' A file that could not be read is stored as Nothing_ too, so it is not
                ' retried until its write time changes.
                Known(Key) = Facts
            End SyncLock
            Return Facts
        End If
        Return Nothing_
    End Function

    ''' <summary>Drops every cached version of a file, as <see cref="AudioFacts.Write"/> does after writing.</summary>
    Public Shared Sub Forget(FullPath As String)
        SyncLock Gate
            ' The keys are copied with ToList first, because removing from a Dictionary while
            ' walking its keys throws. Matching on the path plus "|" keeps "a.mp3" from also
            ' dropping "a.mp3.bak".
            For Each Stale As String In Known.Keys.Where(Function(K As String) K.StartsWith(FullPath & "|", StringComparison.OrdinalIgnoreCase)).ToList : Known.Remove(Stale) : Next
        End SyncLock
    End Sub
#End Region

End Class
