''' <summary>
''' Numbers, then writes, a folder of files as tracks.
''' 
''' The numbering policy is one small structure, and the maths behind it is a single pure Plan,
''' one file's place at a time, so it can be checked without anything touching a disk. The
''' writing is a thin skin over TagFields.
''' </summary>
Public NotInheritable Class TrackNumbering
    ''' <summary>One file's number, with the disc it rides on.</summary>
    Public Structure Number
        Public FullPath As String
        ''' <summary>The track-within-this-disc, counted upwards.</summary>
        Public Track As Integer
        ''' <summary>How many tracks ride this disc.</summary>
        Public TrackTotal As Integer
        ''' <summary>Numbered from the one dialed.</summary>
        Public Disc As Integer
        ''' <summary>How many discs this fold of files rides.</summary>
        Public DiscTotal As Integer
    End Structure

    ''' <summary>Whether the track is to ride a tag at all.</summary>
    Public Numbering As Boolean = True
    ''' <summary>Numbered from the one dialed.</summary>
    Public Begin As Integer = 1
    ''' <summary>Written with or without its total, track/total.</summary>
    Public SaveTotal As Boolean = False
    ''' <summary>Whether the track's number is padded with zeros to Digits.</summary>
    Public LeadingZeros As Boolean = True
    ''' <summary>How many digits the track's number is padded out to.</summary>
    Public Digits As Integer = 2
    ''' <summary>Whether the disc's own number is written at all.</summary>
    Public Discs As Boolean = False
    ''' <summary>Numbered from the one dialed.</summary>
    Public DiscBegin As Integer = 1
    ''' <summary>Written with or without its total, disc/total.</summary>
    Public DiscSaveTotal As Boolean = False
    ''' <summary>Whether the disc's number is padded with zeros to DiscDigits.</summary>
    Public DiscLeadingZeros As Boolean = False
    ''' <summary>How many digits the disc's number is padded out to.</summary>
    Public DiscDigits As Integer = 2
    ''' <summary>Whether each change of folder starts a new disc.</summary>
    Public NextDiscOnFolder As Boolean = False
    ''' <summary>Whether the new disc begins the track numbers again at the one dialed.</summary>
    Public ResetTrackOnDisc As Boolean = True

    ''' <summary>
    ''' The plan for a list of files - the place each is to take, counted from the head of its
    ''' disc, one file at a time.
    ''' </summary>
    Public Function Plan(Paths As IEnumerable(Of String)) As List(Of Number)
        Dim Plans As New List(Of Number)
        ' A null list counts as empty, and null or empty paths are dropped first, so each index
        ' here matches the same index in Turns.
        Dim Papers As List(Of String) = If(Paths, Array.Empty(Of String)()).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList
        If Papers.Count = 0 Then Return Plans

        ' --- the disc may change between papers - a new folder following the last - and
        '     the disc's own number follows the folders in order.
        Dim Turns As New List(Of Integer)
        Dim Disced As Integer = 0
        Dim Last As String = Nothing
        For Each P As String In Papers
            Dim Folder As String = ""
            ' If the folder lookup throws, the folder stays "", and that file is compared against
            ' its neighbours as if it sat in a folder named "".
            Try : Folder = IO.Path.GetDirectoryName(P) : Catch ex As Exception : End Try
            ' --- a change of folder is a new disc only when NextDiscOnFolder is set.
            If NextDiscOnFolder AndAlso Last IsNot Nothing AndAlso
               Not String.Equals(Folder, Last, StringComparison.OrdinalIgnoreCase) Then
                ' This counts changes of folder, not distinct folders, so going back to an earlier
                ' folder opens yet another disc. For example, folders A, B, A give discs 0, 1, 2.
                Disced += 1
            End If
            Last = Folder
            Turns.Add(Disced)
        Next
        ' The disc count is the number of changes plus one, so it is always 1 when
        ' NextDiscOnFolder is off.
        Dim Fold As Integer = Disced + 1

        ' --- How many tracks ride each disc
        Dim Totals As New Dictionary(Of Integer, Integer)
        For Each Turn As Integer In Turns
            ' This keys on the disc index from zero; DiscBegin is added only when the number is
            ' built.
            Totals(Turn) = If(Totals.ContainsKey(Turn), Totals(Turn), 0) + 1
        Next

        Dim Track As Integer = Begin
        Dim Lying As Integer = -1
        For Paper As Integer = 0 To Papers.Count - 1
            Dim Disc As Integer = Turns(Paper)
            ' Lying starts at -1 so the first file never triggers a reset. After that, the track
            ' restarts only when the disc index changes.
            If Disc <> Lying AndAlso Lying >= 0 AndAlso ResetTrackOnDisc Then Track = Begin
            Lying = Disc
            ' TrackTotal is a count of files, not the last number dealt. With Begin 5 and three
            ' files, the tracks are 5, 6, 7 and the total is 3. Without a reset, it is the whole
            ' list's count.
            Plans.Add(New Number With {.FullPath = Papers(Paper), .Track = Track,
                                       .TrackTotal = If(ResetTrackOnDisc, Totals(Disc), Papers.Count),
                                       .Disc = DiscBegin + Disc, .DiscTotal = Fold})
            Track += 1
        Next
        Return Plans
    End Function

    ''' <summary>
    ''' The places for a list of paths - music files and files without a twin are numbered
    ''' in order; every other file takes the place of its twin track.
    ''' </summary>
    Public Function Seats(Paths As IEnumerable(Of String)) As List(Of Number)
        Dim Rider As List(Of String) = If(Paths, Array.Empty(Of String)()).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList
        ' --- the tracks are numbered first, the files without a twin after them; the rest
        '     wait for their twin's place.
        Dim Tracks As New List(Of String)
        Dim Rested As New List(Of String)
        Dim Album As New List(Of KeyValuePair(Of String, String))

        For Each P As String In Rider
            ' Music files are all numbered before the files without a twin, whatever order the
            ' paths came in.
            If FenreVel.AlbumArt.IsMusic(P) Then
                Tracks.Add(P)
            Else
                Dim A As String = TrackNames.Twin(P)
                If A = "" Then Rested.Add(P) Else Album.Add(New KeyValuePair(Of String, String)(P, A))
            End If
        Next

        ' --- Every other file rides the disc and track place its twin stands on, so a
        '     picture carries the same number its track carries.
        Dim Places As List(Of Number) = Plan(Tracks.Concat(Rested))
        ' This is a copy, so twinned files are added after every planned file and never shift the
        ' planned places.
        Dim Given As New List(Of Number)(Places)
        For Each Rest In Album
            Dim Kept As String = Rest.Key
            Dim Twin As String = Rest.Value
            ' When nothing matches, the default Number has a null FullPath, which the next line
            ' tests for. If the same path appears twice, the first plan wins.
            Dim Home As Number = Places.FirstOrDefault(Function(N) String.Equals(N.FullPath, Twin, StringComparison.OrdinalIgnoreCase))
            If Not String.IsNullOrEmpty(Home.FullPath) Then
                Given.Add(New Number With {.FullPath = Kept, .Track = Home.Track, .TrackTotal = Home.TrackTotal,
                                           .Disc = Home.Disc, .DiscTotal = Home.DiscTotal})
            Else
                ' --- the twin is not among the paths - the numbers come from its tag.
                Dim Mark As Dictionary(Of String, String) = TrackNames.Twinned(Kept)
                ' Any field missing from the twin's tag reads as 0, and Apply never writes a zero.
                Given.Add(New Number With {.FullPath = Kept, .Track = Counted(Mark, "TRACK"), .TrackTotal = Counted(Mark, "TOTALTRACKS"),
                                           .Disc = Counted(Mark, "DISCNUMBER"), .DiscTotal = Counted(Mark, "TOTALDISCS")})
            End If
        Next
        Return Given
    End Function

    ''' <summary>The number a "3/17" reads as - the part before the slash.</summary>
    Private Shared Function Counted(Fields As Dictionary(Of String, String), Name As String) As Integer
        Dim Value As String = ""
        Fields.TryGetValue(Name, Value)
        Dim Read As Integer = 0
        ' "3/17" reads as 3. A missing, empty or non-numeric value reads as 0.
        Integer.TryParse((If(Value, "")).Split("/"c)(0).Trim, Read)
        Return Read
    End Function

    ''' <summary>
    ''' The track numbering of the files given, be it one or a swarm of them. It deals the track
    ''' and the disc to each file and sets that number on the tag - so the file keeps its name.
    ''' It hands back the number of tag fields that could not be written.
    ''' </summary>
    Public Function Apply(Paths As IEnumerable(Of String)) As Integer
        Dim Said As Integer = 0
        For Each Dealt As Number In Seats(Paths)
            Dim Turns As New List(Of KeyValuePair(Of String, String))
            ' A track of zero or below, whether dealt or read from a twin, writes no track fields
            ' at all.
            If Numbering AndAlso Dealt.Track > 0 Then
                Turns.Add(New KeyValuePair(Of String, String)("TRACK", Formatted(Dealt.Track, If(LeadingZeros, Digits, 0))))
                If SaveTotal AndAlso Dealt.TrackTotal > 0 Then Turns.Add(New KeyValuePair(Of String, String)("TOTALTRACKS", Dealt.TrackTotal.ToString))
            End If
            If Discs AndAlso Dealt.Disc > 0 Then
                Turns.Add(New KeyValuePair(Of String, String)("DISCNUMBER", Formatted(Dealt.Disc, If(DiscLeadingZeros, DiscDigits, 0))))
                If DiscSaveTotal AndAlso Dealt.DiscTotal > 0 Then Turns.Add(New KeyValuePair(Of String, String)("TOTALDISCS", Dealt.DiscTotal.ToString))
            End If
            ' --- nothing is written when there is no field; a refused write counts all its fields.
            If Turns.Count > 0 AndAlso Not TagFields.Write(Dealt.FullPath, Turns) Then Said += Turns.Count
        Next
        Return Said
    End Function

    ''' <summary>
    ''' A track's number, plain or padded with zeros to the width of the total, at least two digits.
    ''' </summary>
    Public Shared Function Formatted(Value As Integer, Zeros As Boolean, Total As Integer) As String
        If Not Zeros Then Return Value.ToString
        ' The width is the longer of Total and Value, with at least two digits. Value 7 with Total
        ' 120 gives "007".
        Dim Width As Integer = Math.Max(2, Math.Max(Total, Value).ToString.Length)
        Return Value.ToString.PadLeft(Width, "0"c)
    End Function

    ''' <summary>Writes a number out N digits, zeros leading where need be, taking no zeros if unstated.</summary>
    Public Shared Function Formatted(Value As Integer, Digits As Integer) As String
        If Digits <= 0 Then Return Value.ToString
        ' PadLeft never cuts, so 123 with Digits 2 stays "123".
        Return Value.ToString.PadLeft(Digits, "0"c)
    End Function
End Class
