Imports FenreVel

''' <summary>
''' The library as a tree for the chart dialog. Each root is one way of
''' arranging it: Genre, Album Artist, Album, Composer, All Artists and All
''' Tracks. Under a root the tracks are grouped level by level down to the
''' tracks themselves, and a level with too many groups is split by letters.
''' Album and album artist nodes get their covers read in on the thread pool.
''' </summary>
Public NotInheritable Class LibraryChart

   ''' <summary>
   ''' More groups at one level than this, and the level is split by the
   ''' beginnings of their names, one more letter at each depth.
   ''' </summary>
   Public Const MostInARow As Integer = 1500

   Public Enum Kind
      Genre
      AlbumArtist
      Album
      Composer
      Artist
      Track
   End Enum

   ''' <summary>
   ''' One node in the tree. For a kind above track, Items are the tracks under
   ''' it and Rest the kinds left to group by below it. For a track it carries
   ''' the track itself and Rest is Nothing.
   ''' </summary>
   Public NotInheritable Class Group

      Public Kind As Kind
      ''' <summary>
      ''' What the node reads as.
      ''' </summary>
      Public Caption As String = ""
      ''' <summary>
      ''' The string the node is sorted on. Usually Caption, but an album is
      ''' sorted as its title and year, and a track in an album by disc and
      ''' number.
      ''' </summary>
      Public SortKey As String = ""
      ''' <summary>
      ''' The bare name the node takes its letters from when a level is split.
      ''' </summary>
      Public Lettered As String = ""
      ''' <summary>
      ''' The tracks inside.
      ''' </summary>
      Public Items As List(Of LibraryTrack)
      ''' <summary>
      ''' The kinds left to group by; Nothing for a track.
      ''' </summary>
      Public Rest() As Kind
      ''' <summary>
      ''' The track itself for a track node, Nothing for every level above.
      ''' </summary>
      Public Track As LibraryTrack
      ''' <summary>
      ''' The tip shown for the node.
      ''' </summary>
      Public Tip As String = ""
   End Class

   ''' <summary>
   ''' The groups that share one beginning when a level is split by letters.
   ''' </summary>
   Public NotInheritable Class Letters

      Public Groups As List(Of Group)
      ''' <summary>
      ''' How many letters the groups here share.
      ''' </summary>
      Public Depth As Integer
   End Class

   ''' <summary>
   ''' Every track in the library.
   ''' </summary>
   Private ReadOnly Tracks As List(Of LibraryTrack)
   ''' <summary>
   ''' The albums, keyed by album id.
   ''' </summary>
   Private ReadOnly Albums As IDictionary(Of Long, LibraryAlbum)
   ''' <summary>
   ''' Where Pictured is raised, taken when the chart is made.
   ''' </summary>
   Private ReadOnly Context As Threading.SynchronizationContext = Threading.SynchronizationContext.Current

   ''' <summary>
   ''' Raised when covers have been put on nodes.
   ''' </summary>
   Public Event Pictured()

   Private Const IconSize As Integer = 32
   Private Shared ReadOnly Pretended As New Dictionary(Of Kind, Bitmap)
   ''' <summary>
   ''' Cover thumbnails by file path, cleared when more than 4000 are held.
   ''' </summary>
   Private Shared ReadOnly Thumbs As New Concurrent.ConcurrentDictionary(Of String, Bitmap)(StringComparer.OrdinalIgnoreCase)

   Public Sub New(All As List(Of LibraryTrack), Held As IDictionary(Of Long, LibraryAlbum))
      ' A Nothing list gives an empty chart. Albums may be Nothing, and every lookup checks for
      ' it.
      Tracks = If(All, New List(Of LibraryTrack))
      Albums = Held
   End Sub

   ''' <summary>
   ''' A colored lettered icon for a kind, made once and kept.
   ''' </summary>
   Private Shared Function Pretend(Of_ As Kind) As Bitmap
      ' The lock guards the shared dictionary, because icons are asked for by every chart. Each
      ' kind's bitmap is made once and handed to every node of that kind.
      SyncLock Pretended
         Dim it As Bitmap = Nothing
         If Pretended.TryGetValue(Of_, it) Then Return it

         Dim words As String = ""
         Dim color As Color
         Select Case Of_
            Case Kind.Genre
               words = "G" : color = Color.FromArgb(142, 68, 173)
            Case Kind.AlbumArtist
               words = "AA" : color = Color.FromArgb(41, 128, 185)
            Case Kind.Album
               words = "Al" : color = Color.FromArgb(39, 174, 96)
            Case Kind.Composer
               words = "C" : color = Color.FromArgb(211, 84, 0)
            Case Kind.Artist
               words = "A" : color = Color.FromArgb(192, 57, 43)
            Case Else
               words = "T" : color = Color.FromArgb(127, 140, 141)
         End Select

         Dim face As New Bitmap(IconSize, IconSize)
         Using g As Graphics = Graphics.FromImage(face)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            Using disc As New SolidBrush(color)
               g.FillEllipse(disc, 1, 1, IconSize - 2, IconSize - 2)
            End Using
            ' Two-letter labels take an 11-pixel font, against 14 for one letter.
            Using wording As New Font("Segoe UI", If(words.Length > 1, 11, 14), FontStyle.Bold, GraphicsUnit.Pixel), centering As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
               g.DrawString(words, wording, Brushes.White, New RectangleF(0, 0, IconSize, IconSize), centering)
            End Using
         End Using
         Pretended(Of_) = face
         Return face
      End SyncLock
   End Function

   ''' <summary>
   ''' The cover file for an album or album artist node, "" if there is none.
   ''' Runs on the thread pool.
   ''' </summary>
   Private Function CoverPathOf(One As Group) As String
      If One.Items Is Nothing OrElse One.Items.Count = 0 OrElse Albums Is Nothing Then Return ""
      Dim it As LibraryAlbum = Nothing
      ' Album and album artist covers both come from the album of the first track in the group.
      If Not Albums.TryGetValue(One.Items(0).AlbumId, it) OrElse String.IsNullOrEmpty(it.Folder) Then Return ""
      ' Any exception from the path calls leaves the node without a cover.
      Try
         Select Case One.Kind
            ' An album artist takes the art of the folder above its album's
            ' folder; an album takes its own cover.
            Case Kind.AlbumArtist
               ' The trailing separator is trimmed so that the parent is taken, not the folder
               ' itself. For example, "C:\Music\Artist\Album\" gives "C:\Music\Artist".
               Dim parent As String = IO.Path.GetDirectoryName(it.Folder.TrimEnd(IO.Path.DirectorySeparatorChar))
               Return If(String.IsNullOrEmpty(parent), "", If(AlbumArt.Named(parent), ""))
            Case Kind.Album
               Return If(it.Cover = "", "", IO.Path.Combine(it.Folder, it.Cover))
         End Select
      Catch ex As Exception
      End Try
      Return ""
   End Function

   Private Shared Function Thumb(FullPath As String) As Bitmap
      Dim it As Bitmap = Nothing
      If Thumbs.TryGetValue(FullPath, it) Then Return it

      Try
         ' ReadWrite sharing lets a cover be read while another process has it open for writing.
         Using stream As New IO.FileStream(FullPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Using source As Image = Image.FromStream(stream, False, False)
               ' The thumbnail is drawn into its own bitmap, so it does not depend on the stream
               ' or the source image disposed below.
               Dim face As New Bitmap(IconSize, IconSize)
               Using g As Graphics = Graphics.FromImage(face)
                  g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                  ' The largest square of the middle of the cover, for a
                  ' square thumbnail out of a cover of any shape.
                  Dim side As Integer = Math.Min(source.Width, source.Height)
                  ' For example, a 600x400 cover gives a 400-pixel square at (100, 0), which is
                  ' then scaled to the icon size.
                  Dim at As New Rectangle((source.Width - side) \ 2, (source.Height - side) \ 2, side, side)
                  g.DrawImage(source, New Rectangle(0, 0, IconSize, IconSize), at, GraphicsUnit.Pixel)
               End Using
               ' The whole cache is dropped at once rather than trimmed. Thumbnails already put on
               ' nodes stay in use there, because only the cache's references go.
               If Thumbs.Count > 4000 Then Thumbs.Clear()
               Thumbs(FullPath) = face
               Return face
            End Using
         End Using
      Catch ex As Exception
         ' A failed read is not cached, so the same file is tried again the next time it is asked
         ' for.
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Reads the covers for the given nodes on the thread pool, putting each
   ''' on its node as it is read and raising Pictured at most every 400 ms and
   ''' once at the end.
   ''' </summary>
   Private Sub FindCovers(Row As List(Of KeyValuePair(Of ChartNode, LibraryChart.Group)))
      ' With no nodes, nothing is queued.
      If Row.Count = 0 Then Exit Sub

      Call Threading.ThreadPool.QueueUserWorkItem(Sub(State As Object)
                                                     Dim toldAt As Integer = Environment.TickCount
                                                     Dim pending As Boolean = False
                                                     For Each cover As KeyValuePair(Of ChartNode, LibraryChart.Group) In Row
                                                        Try
                                                           Dim at As String = CoverPathOf(cover.Value)
                                                           If at = "" Then Continue For
                                                           Dim read As Bitmap = LibraryChart.Thumb(at)
                                                           If read Is Nothing Then Continue For
                                                           cover.Key.Picture = read
                                                           pending = True
                                                        Catch ex As Exception
                                                        End Try
                                                        ' Pictured is held back while covers keep arriving,
                                                        ' at most one event per 400 ms. The last batch is
                                                        ' announced once after the loop, so covers read in
                                                        ' the final interval are not left unannounced.
                                                        If pending AndAlso Environment.TickCount - toldAt > 400 Then
                                                           pending = False : toldAt = Environment.TickCount
                                                           Tell()
                                                        End If
                                                     Next
                                                     If pending Then Tell()
                                                  End Sub)
   End Sub

   Private Sub Tell()
      If Context IsNot Nothing Then
         ' Post is asynchronous, so handlers run later on the context captured when the chart was
         ' made. Without a context, Pictured is raised on the pool thread.
         Context.Post(Sub() RaiseEvent Pictured(), Nothing)
      Else
         RaiseEvent Pictured()
      End If
   End Sub

   ''' <summary>
   ''' The roots of the chart, one for each way of arranging the library.
   ''' </summary>
   Public Function Roots() As List(Of ChartNode)
      Dim nodes As New List(Of ChartNode)
      nodes.Add(Root("Genre", Kind.Genre, Kind.AlbumArtist, Kind.Album, Kind.Track))
      nodes.Add(Root("Album Artist", Kind.AlbumArtist, Kind.Album, Kind.Track))
      nodes.Add(Root("Album", Kind.Album, Kind.Track))
      nodes.Add(Root("Composer", Kind.Composer, Kind.Album, Kind.Track))
      nodes.Add(Root("All Artists", Kind.Artist, Kind.Album, Kind.Track))
      nodes.Add(Root("All Tracks", Kind.Track))
      Return nodes
   End Function

   ''' <summary>
   ''' A copy of a node with its caption, tag, tip and picture, marked as
   ''' having children.
   ''' </summary>
   Public Function Alone(Node As ChartNode) As ChartNode
      ' The copy shares the Tag, so ChildrenOf gives it the same children as the original.
      Return New ChartNode(Node.Caption) With {.Tag = Node.Tag, .Tip = Node.Tip, .Picture = Node.Picture, .HasChildren = True}
   End Function

   Private Function Root(Caption As String, ParamArray Below() As Kind) As ChartNode
      ' The root carries the kind of its first level, which picks its icon. Rest still starts with
      ' that kind, so the first level below the root is grouped by it. Items is the library list
      ' itself, not a copy.
      Dim body As New Group With {.Kind = Below(0), .Caption = Caption, .Items = Tracks, .Rest = Below, .Tip = $"{Tracks.Count :N0} tracks"}
      Return New ChartNode(Caption) With {.Tag = body, .HasChildren = True, .Tip = body.Tip, .Picture = Pretend(Below(0))}
   End Function

   ''' <summary>
   ''' The nodes under a node; Nothing for a track or a node with nothing below.
   ''' </summary>
   Public Function ChildrenOf(Node As ChartNode) As List(Of ChartNode)
      If Node Is Nothing Then Return Nothing

      Dim bin As Letters = TryCast(Node.Tag, Letters)
      If bin IsNot Nothing Then Return Boxes(bin.Groups, bin.Depth)

      Dim One As Group = TryCast(Node.Tag, Group)
      ' Track nodes and the last level have nothing below them.
      If One Is Nothing OrElse One.Track IsNot Nothing OrElse One.Rest Is Nothing OrElse One.Rest.Length = 0 Then Return Nothing
      ' Children are grouped anew on every call, and their covers are queued again.
      Return Boxes(Made(One.Items, One.Rest, One.Kind), 0)
   End Function

   ''' <summary>
   ''' The groups of the given tracks at the next level, Rest(0).
   ''' </summary>
   Private Function Made(Items As List(Of LibraryTrack), Rest() As Kind, Above As Kind) As List(Of Group)
      ' Rest must not be empty, which ChildrenOf checks before calling. For example, Rest {Album,
      ' Track} groups by album and leaves {Track} below.
      Dim Of_ As Kind = Rest(0), Then_ As Kind() = Rest.Skip(1).ToArray(), nodes As New List(Of Group)

      If Of_ = Kind.Track Then
         ' The tracks themselves, one node to a track.
         For Each One As LibraryTrack In Items
            ' A track with a blank title shows its file name without the extension.
            Dim name As String = If(String.IsNullOrWhiteSpace(One.Title), IO.Path.GetFileNameWithoutExtension(One.Path), One.Title)
            Dim number As String = If(One.Number > 0, $"{One.Number}. ", "")
            ' In an album by disc and number, elsewhere by name.
            Dim ordinal As String = If(Above = Kind.Album, $"{One.Disc :D3}{One.Number :D4}{name}", name)
            nodes.Add(New Group With {.Kind = Kind.Track, .Caption = $"{number}{name}", .SortKey = ordinal, .Lettered = name, .Items = New List(Of LibraryTrack) From {One}, .Rest = Nothing, .Track = One, .Tip = $"{name} -- {One.Artist}"})
         Next
         ' Under an album, tracks sort ordinally on that padded key. Everywhere else they sort by
         ' name, ignoring case.
         Return Ordered(nodes, Above <> Kind.Album)
      End If

      Dim bins As New Dictionary(Of String, Group)(StringComparer.OrdinalIgnoreCase)
      For Each One As LibraryTrack In Items
         Dim what As String = NameOf_(One, Of_)
         ' Albums are binned by id, so two albums with the same title stay apart. Every other
         ' level merges names ignoring case, and the first track met supplies the caption.
         Dim key As String = If(Of_ = Kind.Album, One.AlbumId.ToString(), what)
         Dim node As Group = Nothing
         If Not bins.TryGetValue(key, node) Then
            node = New Group With {.Kind = Of_, .Caption = what, .SortKey = what, .Lettered = what, .Items = New List(Of LibraryTrack), .Rest = Then_}
            ' An album reads as its title with the year if there is one,
            ' sorts as "Title YEAR" and tips its artist.
            If Of_ = Kind.Album Then
               Dim album As LibraryAlbum = Nothing
               If Albums IsNot Nothing AndAlso Albums.TryGetValue(One.AlbumId, album) Then
                  node.Caption = If(album.Year > 0, $"{album.Title} ({album.Year})", album.Title)
                  ' An album without a year sorts as "Title 0000".
                  node.SortKey = $"{album.Title} {album.Year :D4}"
                  node.Lettered = album.Title
                  node.Tip = album.Artist
               End If
            End If
            bins(key) = node
            nodes.Add(node)
         End If
         node.Items.Add(One)
      Next
      ' The count of tracks, after the album's artist if there is one.
      For Each node As Group In nodes
         ' This is built once all tracks are binned, giving for example "Artist -- 12 tracks", or
         ' "1 track" for a single one.
         node.Tip = $"{If(node.Tip = "", "", $"{node.Tip} -- ")}{node.Items.Count :N0}{If(node.Items.Count = 1, " track", " tracks")}"
      Next
      Return Ordered(nodes, True)
   End Function

   ''' <summary>
   ''' The groups with "(none)" last, then by SortKey, ignoring case when by
   ''' name, else ordinal.
   ''' </summary>
   Private Shared Function Ordered(Groups As List(Of Group), ByName As Boolean) As List(Of Group)
      ' Anything captioned "(none)" sorts after the rest, including a name that really is
      ' "(none)". The sort is stable within each part.
      Dim nodes As IOrderedEnumerable(Of Group) = Groups.OrderBy(Function(G As Group) If(G.Caption = "(none)", 1, 0))
      If ByName Then
         nodes = nodes.ThenBy(Function(G As Group) G.SortKey, StringComparer.CurrentCultureIgnoreCase)
      Else
         nodes = nodes.ThenBy(Function(G As Group) G.SortKey, StringComparer.Ordinal)
      End If
      Return nodes.ToList()
   End Function

   Private Function NameOf_(One As LibraryTrack, Level As Kind) As String
      Dim named As String = ""
      Select Case Level
         Case Kind.Genre
            named = One.Genre
         Case Kind.AlbumArtist
            Dim album As LibraryAlbum = Nothing
            If Albums IsNot Nothing AndAlso Albums.TryGetValue(One.AlbumId, album) Then named = album.Artist
            If String.IsNullOrWhiteSpace(named) Then named = One.Artist
         Case Kind.Album
            Dim album As LibraryAlbum = Nothing
            If Albums IsNot Nothing AndAlso Albums.TryGetValue(One.AlbumId, album) Then named = album.Title
            If String.IsNullOrWhiteSpace(named) Then named = One.Album
         Case Kind.Composer
            named = One.Composer
         Case Kind.Artist
            named = If(String.IsNullOrWhiteSpace(One.Performer), One.Artist, One.Performer)
      End Select
      ' Blank and whitespace names all meet in one "(none)" group. Other names are trimmed, so
      ' "Rock " and "Rock" share a group.
      Return If(String.IsNullOrWhiteSpace(named), "(none)", named.Trim())
   End Function

   ''' <summary>
   ''' The nodes for some groups. Up to MostInARow groups (or at depth 3) are
   ''' shown as they are; more are split by the first Depth + 1 letters of
   ''' their names. If they all share those letters, the next depth is tried.
   ''' </summary>
   Private Function Boxes(Groups As List(Of Group), Depth As Integer) As List(Of ChartNode)
      Dim nodes As New List(Of ChartNode)
      ' Depth 3 always shows the groups flat, which ends the splitting and the recursion however
      ' many groups there are.
      If Groups.Count <= MostInARow OrElse Depth >= 3 Then
         ' Albums and album artists get their covers read in afterwards.
         Dim covers As New List(Of KeyValuePair(Of ChartNode, LibraryChart.Group))
         For Each One As LibraryChart.Group In Groups
            Dim node As New ChartNode(One.Caption) With {.Tag = One, .Tip = One.Tip, .Picture = Pretend(One.Kind), .HasChildren = (One.Track Is Nothing AndAlso One.Rest IsNot Nothing AndAlso One.Rest.Length > 0)}
            nodes.Add(node)
            If One.Kind = Kind.Album OrElse One.Kind = Kind.AlbumArtist Then covers.Add(New KeyValuePair(Of ChartNode, LibraryChart.Group)(node, One))
         Next
         FindCovers(covers)
      Else
         Dim order As New List(Of KeyValuePair(Of String, List(Of Group)))
         Dim bins As New Dictionary(Of String, List(Of Group))(StringComparer.OrdinalIgnoreCase)
         For Each One As Group In Groups
            ' Groups arrive sorted, so the letter nodes come out in the order of their first
            ' members.
            Dim prefix As String = Beginning(One.Lettered, Depth + 1)
            Dim node As List(Of Group) = Nothing
            If Not bins.TryGetValue(prefix, node) Then
               node = New List(Of Group) : bins(prefix) = node : order.Add(New KeyValuePair(Of String, List(Of Group))(prefix, node))
            End If
            node.Add(One)
         Next

         ' Every group fell into one bin, so splitting here would add a level holding a single
         ' node.
         If order.Count <= 1 Then
            ' All share the same beginning, so try one letter more.
            Return If(Depth >= 3, Boxes(Groups, 3), Boxes(Groups, Depth + 1))
         End If

         For Each bin As KeyValuePair(Of String, List(Of Group)) In order
            ' The children of a letter node are split at one letter more if there are still too
            ' many of them. The tip reads like "12 of them, 340 tracks".
            nodes.Add(New ChartNode(bin.Key) With {.Tag = New Letters With {.Groups = bin.Value, .Depth = Depth + 1}, .HasChildren = True,
                                                   .Tip = $"{bin.Value.Count :N0} of them, {bin.Value.Sum(Function(G As LibraryChart.Group) G.Items.Count) :N0} tracks"})
         Next
      End If
      Return nodes
   End Function

   ''' <summary>
   ''' The first letters of a name, the first upper case and the rest lower;
   ''' "#" for a name that does not begin with a letter or digit, and "0-9" at
   ''' one letter for a name that begins with a digit.
   ''' </summary>
   Private Shared Function Beginning(Name As String, Letters_ As Integer) As String
      ' Leading brackets, quotes and dots are skipped, so "'Round Midnight" files under "R".
      Dim Trimmed As String = If(Name, "").Trim.TrimStart("("c, "["c, """"c, "'"c, "."c)
      If Trimmed = "" Then Return "#"
      If Not Char.IsLetterOrDigit(Trimmed(0)) Then Return "#"

      ' At one letter, every name that begins with a digit shares "0-9". Deeper, the digits are
      ' kept, so "2Pac" at two letters gives "2p".
      If Char.IsDigit(Trimmed(0)) AndAlso Letters_ = 1 Then Return "0-9"

      Dim Front As String = Trimmed.Substring(0, Math.Min(Letters_, Trimmed.Length))
      ' For example, "beatles" at two letters gives "Be".
      Return Char.ToUpperInvariant(Front(0)) & Front.Substring(1).ToLowerInvariant()
   End Function

   ''' <summary>
   ''' The track a node stands for, Nothing unless it is a track node.
   ''' </summary>
   Public Shared Function TrackOf(Node As ChartNode) As LibraryTrack
      Dim One As Group = TryCast(Node?.Tag, Group)
      ' Letter nodes and grouping nodes give Nothing.
      Return If(One Is Nothing, Nothing, One.Track)
   End Function

End Class
