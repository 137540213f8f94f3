Imports FenreVel

Public NotInheritable Class TrackNames

    Private Sub New()
    End Sub

    ''' <summary>What a file's name guesses at a track's number, title, and artists.
    '''          The number comes only from a leading numeral; artists come only where the
    '''          rest of the name is split by a spaced dash.</summary>
    Public Structure Guess
        Public Track As Integer
        Public Title As String
        Public Artists As List(Of String)
    End Structure

    ''' <summary>The filename's leading number (if any) and the rest.</summary>
    Public Shared Function Parsed(FullPath As String) As Guess
        Dim Parts As New Guess With {.Track = 0, .Title = "",
                                          .Artists = New List(Of String)}

        Dim Base As String = ""
        Try : Base = IO.Path.GetFileNameWithoutExtension(FullPath) : Catch : End Try
        Base = If(Base, "").Trim
        If Base = "" Then Return Parts

        'A leading number, "09 Title" or "9 - Title"; usually the track. Some libraries
        'name the file by the album-wide disc and track, "401 Title" for disc 4 track 1;
        'we take it as written, not unpacking it. A leading bracketed number, "[09] Title"
        'or "(9) Title", is read the same way; the brackets are dropped because the
        'numbering below writes the bracket itself.
        Dim Lead As System.Text.RegularExpressions.Match =
            System.Text.RegularExpressions.Regex.Match(Base, "^\s*[\[\(]?(\d{1,3})[\]\)]?\s*(?:[-._]\s*|\s+)")
        Dim Rest As String = Base
        If Lead.Success Then
            ' The match needs a separator after the number, so a bare "1999 Song" stays whole;
            ' \d{1,3} caps the track at 999.
            Integer.TryParse(Lead.Groups(1).Value, Parts.Track)
            ' The pattern is anchored at the start, so cutting Lead.Length drops only the prefix:
            ' "9 - Song" gives track 9 and "Song".
            Rest = Base.Substring(Lead.Length).Trim
        End If

        'After the number, the file may separate its parts with a hyphen, an en dash, or an
        'em dash ("a - b", "a – b", "a — b"), written with spaces either side;
        'a lone hyphen inside a word, as in a track called "probability-driven", is left
        'alone because it runs with no space on either side.
        Dim Sections As List(Of String) = System.Text.RegularExpressions.Regex.
            Split(Rest, "\s+[-–—]\s+").Select(Function(P) P.Trim).Where(Function(P) P <> "").ToList
        ' "A & B - Song - Live" gives artists A and B and the title "Song - Live", the later
        ' sections joined again with " - ".
        If Sections.Count >= 2 Then
            'First section is the artists (which may itself carry collaborators, joined
            'with the usual separators or with "feat"), the rest is the title.
            Parts.Artists = Artists(Sections(0))
            Parts.Title = String.Join(" - ", Sections.Skip(1))
        Else
            'No separator: the whole rest is the title; artists are unknown.
            Parts.Title = Rest
        End If

        ' A name that is only a number, "07-", gives track 7 and keeps the whole base as its
        ' title.
        If Parts.Title = "" Then Parts.Title = Base
        Return Parts
    End Function

    ''' <summary>Splits one section (the part before a separator) into its artists, on the
    '''          usual separators (ampersand, comma, semicolon, "feat"/"ft"/"featuring").</summary>
    Private Shared Function Artists(Said As String) As List(Of String)
        ' "A feat. B, C" gives A, B and C; the match ignores case.
        Dim Names As String() = System.Text.RegularExpressions.Regex.
            Split(Said, "\s*(?:&|,|;|\bfeat(?:\.|\b)|\bft(?:\.|\b)|\bfeaturing\b)\s*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return Names.Select(Function(A) A.Trim).Where(Function(A) A <> "").ToList
    End Function

    ''' <summary>Fills a file's tags in place: first from its twin (the tags it lacks, its
    '''          numbering wherever it differs, and the cover), then its title, artist, and
    '''          number from its name, the number from the album's free places if nothing
    '''          names one. True if anything was written.</summary>
    Public Shared Function Completed(FullPath As String) As Boolean
        Dim Moved As Boolean = False

        'Take from the twin every tag this file lacks, and its numbering tags wherever
        'they differ from this file's own.
        Dim Tags As Dictionary(Of String, String) = TagFields.Read(FullPath)
        Dim Have As Dictionary(Of String, String) = Twinned(FullPath)

        Dim InHand As New List(Of KeyValuePair(Of String, String))
        For Each Rewritten In Have
            If Numbered.Contains(Rewritten.Key, StringComparer.OrdinalIgnoreCase) OrElse
               Said(Tags, Rewritten.Key) = "" Then
                ' A value equal to what the file already holds is skipped, so it is neither
                ' rewritten nor counted as a change.
                If Said(Tags, Rewritten.Key) <> Rewritten.Value Then InHand.Add(Rewritten)
            End If
        Next

        'Write whatever the twin adds.
        If InHand.Count > 0 Then Moved = TagFields.Write(FullPath, InHand) Or Moved
        ' Have is empty when there is no twin, so the cover is only sought where a twin exists.
        If Have.Count > 0 Then
            Try
                'An album's artwork belongs together; so give any art missing on this file
                'from a twin that has it
                Dim TwinPath As String = Twin(FullPath)
                If TwinPath <> "" AndAlso TagFields.CoverOf(FullPath) Is Nothing Then
                    Dim Cover As TagFields.Cover = TagFields.CoverOf(TwinPath)
                    If Cover IsNot Nothing AndAlso Cover.Data IsNot Nothing AndAlso Cover.Data.Length > 0 Then Moved = TagFields.SetCover(FullPath, Cover.Data, Cover.Mime) Or Moved
                End If
            Catch : End Try
            'The tags have changed; read them again.
            If Moved Then Tags = TagFields.Read(FullPath)
        End If

        'Check again in case the job's already done. If it is, move along.
        Dim HasTitle As Boolean = Said(Tags, "TITLE") <> ""
        Dim HasTrack As Boolean = TrackOf(Tags) > 0
        Dim HasArtist As Boolean = Said(Tags, "ARTIST") <> ""
        ' Nothing is guessed from the name when all three are already present.
        If HasTitle AndAlso HasTrack AndAlso HasArtist Then Return Moved

        'Plan how the file's empty tags can be filled from its name
        Dim Guess As Guess = Parsed(FullPath)

        'And check that they can be filled from available information
        Dim NowFilled As New List(Of KeyValuePair(Of String, String))
        If Not HasTitle AndAlso Guess.Title <> "" Then NowFilled.Add(New KeyValuePair(Of String, String)("TITLE", Guess.Title))
        If Not HasArtist AndAlso Guess.Artists.Count > 0 Then NowFilled.Add(New KeyValuePair(Of String, String)("ARTIST", String.Join("; ", Guess.Artists)))
        If Not HasTrack Then
            Dim Track As Integer = Guess.Track
            ' The album's free places are used only when the name holds no number.
            If Track <= 0 Then Track = Seated(FullPath)
            If Track > 0 Then NowFilled.Add(New KeyValuePair(Of String, String)("TRACK", Track.ToString))
        End If

        'Now write them into the file's tags
        If NowFilled.Count > 0 Then Moved = TagFields.Write(FullPath, NowFilled) Or Moved

        Return Moved
    End Function

    ''' <summary>True for a container's tags (the encoder, the major brand, and the like),
    '''          so a twin's are not written over a file's own.</summary>
    Private Shared Function IsContainer(Name As String) As Boolean
        ' A null name is treated as empty and the match ignores case.
        Select Case (If(Name, "")).Trim.ToUpperInvariant
            Case "ENCODER", "ENCODED_BY", "ENCODEDBY", "ENCODER_OPTIONS", "MAJOR_BRAND", "MINOR_VERSION", "COMPATIBLE_BRANDS"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>A recording in the same directory with the same title, an album's
    '''          counterpart, or "" if there is none.</summary>
    Public Shared Function Twin(FullPath As String) As String
        Try
            If String.IsNullOrEmpty(FullPath) OrElse AlbumArt.IsMusic(FullPath) Then Return ""
            ' Titles are compared through Comparable, so case and characters a filename cannot
            ' carry do not stop a match.
            Dim Title As String = Comparable(TitleOf(FullPath))
            If Title = "" Then Return ""
            ' The first matching recording in enumeration order wins.
            For Each OtherPath In Albums.RecordingsBeside(FullPath)
                If AlbumArt.IsMusic(OtherPath) AndAlso Not String.Equals(OtherPath, FullPath, System.StringComparison.OrdinalIgnoreCase) AndAlso
                   Comparable(TitleOf(OtherPath)) = Title Then Return OtherPath
            Next
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>A twin's recording tags that apply to this one (everything in its tags
    '''          that is neither a container tag, a gain, nor empty), empty when there is no
    '''          twin. Where the twin has no track tag, the number in its name stands in.</summary>
    Public Shared Function Twinned(FullPath As String) As Dictionary(Of String, String)
        Dim Have As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim TwinPath As String = Twin(FullPath)
            If TwinPath = "" Then Return Have
            For Each Field In TagFields.Read(TwinPath)
                If Not TagClipboard.IsGain(Field.Key) AndAlso Not IsContainer(Field.Key) AndAlso Not String.IsNullOrWhiteSpace(Field.Value) Then
                    ' Keys are matched case-blind and values stored trimmed.
                    Have(Field.Key) = Field.Value.Trim
                End If
            Next
            'And inherit the track number from the twin's name, since this is a part of the album
            If Said(Have, "TRACK") = "" Then
                Dim [Shared] As Integer = Parsed(TwinPath).Track
                If [Shared] > 0 Then Have("TRACK") = TrackNumbering.Formatted([Shared], True, 0)
            End If
        Catch
        End Try
        Return Have
    End Function

    ''' <summary>The best title available, the tag else the name.</summary>
    Private Shared Function TitleOf(FullPath As String) As String
        Dim Title As String = Said(TagFields.Read(FullPath), "TITLE")
        If Title = "" Then Title = Parsed(FullPath).Title
        Return Title
    End Function

    ''' <summary>For comparing, sorting, and twin matching only, never written; matching
    '''          case-blind.</summary>
    Private Shared Function Comparable(Title As String) As String
        Return Filed(Title).ToUpperInvariant
    End Function

    ''' <summary>The lowest number no other track in the folder holds: gaps are filled
    '''          from the start.</summary>
    Public Shared Function FirstFree(FullPath As String) As Integer
        Dim Begrudged As HashSet(Of Integer) = Taken(FullPath)
        Dim Candidate As Integer = 1
        ' With 1, 2 and 4 taken this returns 3; LastFree would return 5.
        While Begrudged.Contains(Candidate)
            Candidate += 1
        End While
        Return Candidate
    End Function

    ''' <summary>The number after the highest one the other tracks hold, or 1 if they
    '''          hold none.</summary>
    Public Shared Function LastFree(FullPath As String) As Integer
        Dim Begrudged As HashSet(Of Integer) = Taken(FullPath)
        Return If(Begrudged.Count = 0, 1, Begrudged.Max + 1)
    End Function

    ''' <summary>Where to seat this item in the album's order: music takes the lowest free
    '''          number, anything else the number after the last.</summary>
    Private Shared Function Seated(FullPath As String) As Integer
        Return If(AlbumArt.IsMusic(FullPath), FirstFree(FullPath), LastFree(FullPath))
    End Function

    ''' <summary>The numbers held by the music files beside this one, named in their tags
    '''          or else in their names; empty if the folder cannot be read.</summary>
    Private Shared Function Taken(FullPath As String) As HashSet(Of Integer)
        Dim Begrudged As New HashSet(Of Integer)
        Try
            Dim Album As String = IO.Path.GetDirectoryName(FullPath)
            If Album <> "" AndAlso IO.Directory.Exists(Album) Then
                For Each Item In IO.Directory.EnumerateFiles(Album)
                    ' The file itself is left out so its own number does not count as taken.
                    If Not String.Equals(Item, FullPath, System.StringComparison.OrdinalIgnoreCase) AndAlso AlbumArt.IsMusic(Item) Then
                        Dim OtherTrack As Integer = 0
                        Try : OtherTrack = TrackOf(TagFields.Read(Item)) : Catch : End Try
                        ' An unreadable tag or a zero track falls back to the number in the item's
                        ' name.
                        If OtherTrack <= 0 Then OtherTrack = Parsed(Item).Track
                        If OtherTrack > 0 Then Begrudged.Add(OtherTrack)
                    End If
                Next
            End If
        Catch : End Try
        Return Begrudged
    End Function

    ''' <summary>The name the file should carry, "[number] Title.ext", the title from its
    '''          TITLE tag else its name; the current name if there is no title.</summary>
    Public Shared Function Normal(FullPath As String) As String
        Dim Name As String = IO.Path.GetFileName(FullPath)
        Dim Extension As String = IO.Path.GetExtension(FullPath)
        Dim Tags As Dictionary(Of String, String) = TagFields.Read(FullPath)
        Dim Guess As Guess = Parsed(FullPath)
        Dim Title As String = Said(Tags, "TITLE")
        If Title = "" Then Title = Guess.Title
        Title = Filed(Title)

        'No title at all: the name is left as it is.
        If Title = "" Then Return Name

        'The number from the tags, else the twin, else the name, else the album's free
        'places; [02] Free Bird.flac, say.
        Dim Track As Integer = TrackOf(Tags)
        If Track <= 0 Then Track = TrackOf(Twinned(FullPath))
        If Track <= 0 Then Track = Guess.Track
        ' This is reached only when tags, twin and name all give nothing.
        If Track <= 0 Then Track = Seated(FullPath)
        Dim Total As Integer = 0
        ' TOTALTRACKS stays 0 when absent or not a number.
        Integer.TryParse(Said(Tags, "TOTALTRACKS"), Total)
        ' Math.Max keeps a negative track from reaching the formatter.
        Return "[" & TrackNumbering.Formatted(Math.Max(0, Track), True, Total) & "] " & Title & Extension
    End Function

    ''' <summary>The number a file's tags name, the part before the slash
    '''          ("02/12" as 2).</summary>
    Private Shared Function TrackOf(Tags As Dictionary(Of String, String)) As Integer
        Dim Track As Integer = 0
        ' "02/12" gives 2; an empty or non-numeric tag gives 0. Split always yields at least one
        ' piece.
        Integer.TryParse(Said(Tags, "TRACK").Split("/"c)(0).Trim, Track)
        Return Track
    End Function

    ''' <summary>Fills the file's tags, then moves the file to the name Normal finds;
    '''          the new full path if it was moved, the old path if the name was already right,
    '''          and "" if the name is taken or the move fails.</summary>
    Public Shared Function Normalize(FullPath As String) As String
        Try
            'Fill in what the tags lack first, so the name is built from them.
            Completed(FullPath)
            Dim Name As String = Normal(FullPath)
            Dim Full As String = IO.Path.Combine(IO.Path.GetDirectoryName(FullPath), Name)
            ' Exact ordinal equality means the name is already right and nothing is moved.
            If String.Equals(Full, FullPath, System.StringComparison.Ordinal) Then Return FullPath
            ' A target that differs only in case is still moved, since on a case-blind file system
            ' it is this same file and would otherwise look taken.
            If Not String.Equals(Full, FullPath, System.StringComparison.OrdinalIgnoreCase) AndAlso (IO.File.Exists(Full) OrElse IO.Directory.Exists(Full)) Then Return ""
            ' LettingGo is always followed by Kept when the move fails or by Relocated once it
            ' succeeds.
            FileChanges.LettingGo(FullPath)
            Try
                IO.File.Move(FullPath, Full)
            Catch
                FileChanges.Kept(FullPath)
                ' The rethrow reaches the outer Catch, so a failed move returns "".
                Throw
            End Try
            'What was known about the old path no longer applies.
            AudioFacts.Forget(FullPath)
            FileChanges.Relocated(FullPath, Full)
            Return Full
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>The given title with what a filename cannot carry written differently, as
    '''          with a colon; extra spaces go; trailing dots and spaces go.</summary>
    Public Shared Function Filed(Title As String) As String
        Dim Result As String = (If(Title, "")).Trim
        If Result = "" Then Return ""

        ' ": " is replaced before ":" so "Act 1: Intro" becomes "Act 1 - Intro" and "1:2" becomes
        ' "1 -2".
        Result = Result.Replace(": ", " - ").Replace(":", " -")
        Result = Result.Replace("/", "-").Replace("\", "-")
        Result = Result.Replace("""", "'")

        'Everything else a filename cannot carry is simply dropped, with no replacement.
        'The lists of illegal characters differ from platform to platform, so the
        'system's own list is used, and the characters Windows forbids are dropped too.
        For Each BadCharacter As Char In System.IO.Path.GetInvalidFileNameChars
            Result = Result.Replace(BadCharacter.ToString, "")
        Next
        ' These are dropped by name because the system's list may lack them off Windows.
        Result = Result.Replace("*", "").Replace("?", "").Replace("<", "").Replace(">", "").Replace("|", "")

        'Collapse runs of spaces; a Windows filename does not end in a dot or a space.
        Result = System.Text.RegularExpressions.Regex.Replace(Result, "\s+", " ").Trim.TrimEnd("."c, " "c)

        Return Result
    End Function

    ''' <summary>
    ''' Tags named here are written from a twin even when this file already has a value.
    ''' </summary>
    Private Shared ReadOnly Numbered As String() = {"TRACK", "TOTALTRACKS", "DISCNUMBER", "TOTALDISCS"}

    Private Shared Function Said(Sheet As Dictionary(Of String, String), Name As String) As String
        Dim Field As String = ""
        ' A missing key and a null value both give ""; case sensitivity follows the dictionary's
        ' comparer.
        Sheet.TryGetValue(Name, Field)
        Return If(Field, "").Trim
    End Function

End Class 'TrackNames
