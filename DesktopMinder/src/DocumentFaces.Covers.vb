' Works out the definitive picture of a file or folder and keeps it, as decoded bitmaps in memory
' and as image files indexed on disk, so later calls and later sessions need not read the object
' again. GetIcon sends files through FileFace and folders through FolderFace. These consult the
' faces taught per extension and per kind, fall back to shell icons, and leave pictures that only
' the object can give to RealFace or ResolveFolder, which store them through Keep and CoverPut
' under CoverGate. Silent and network places are served from what was kept and re-read on a worker
' by Recheck. Every load, save and recheck compares Generation, so work begun before a Reset
' stores nothing.
Partial Public NotInheritable Class DocumentFaces

#Region "Reading"

    ''' <summary>
    ''' The definitive face of an object: for files their own where they have
    ''' one, else the face of their type or extension, and for folders the
    ''' face they show on their own.
    ''' </summary>
    Public Shared Function GetIcon(Target As IO.FileSystemInfo, Side As Integer,
                                   Optional Qualifier As String = "") As System.Drawing.Image

        ' Builds the catalogue on the first call, so Resolve below never meets empty tables.
        EnsureStarted()

        ' Sizes are held between 16 and LargestCover, so a request for 8 is drawn at 16 and one
        ' for 512 at 256.
        Dim Want As Integer = Clamped(Side)
        ' A Nothing qualifier becomes "", so comparisons and cache keys further down never see
        ' Nothing.
        Dim QualifierOf As String = If(Qualifier, "")

        Try
            ' With no object at all, the shell's face for a file without extension answers.
            If Target Is Nothing Then Return Generic(Want)

            Dim Dir As IO.DirectoryInfo = TryCast(Target, IO.DirectoryInfo)
            ' Folders are tested first because a DirectoryInfo is also a FileSystemInfo and would
            ' otherwise be handled as a file.
            If Dir IsNot Nothing Then Return FolderFace(Dir, Want, QualifierOf)

            ' Everything else is answered as a file, including a path that no longer exists.
            Return FileFace(Target, Want, QualifierOf)
        Catch
            ' Keep faith with the outside world.
            Return Quick(Target, Want, QualifierOf)
        End Try

    End Function

    ' The definitive face of a file.
    Private Shared Function FileFace(Target As IO.FileSystemInfo,
                                     Side As Integer, Qualifier As String) As System.Drawing.Image

        Dim FullPath As String = Target.FullName
        ' Partial downloads, as TorrentFolder recognises them by name, are answered before
        ' anything else. They show the finished file's face with an overlay rather than the face
        ' of their own extension.
        If TorrentFolder.IsPartialName(FullPath) Then Return Unfinished(FullPath, Side, Qualifier)

        ' Lowercased, and "" when the path has no extension or cannot be parsed.
        Dim Ext As String = ExtensionOf(FullPath)
        Dim Kind As FenreVel.FileKind = FenreVel.FileKinds.KindOf(FullPath, False)

        ' A shortcut shows the face of its target, and an .exe, an .ico, a .cur
        ' their own.  Their faces can only be taken from the file itself.
        If Shortcuts.IsShortcut(FullPath) OrElse IsSelfIcon(Ext) Then Return RealFace(Target, Side, Qualifier)

        Dim LookupQualifier As String = Qualifier
        ' Mail asked for without a qualifier takes one from the basket the message sits in, so
        ' spam, newsletters and unknown mail show their own faces. Only the catalogue lookup uses
        ' this derived qualifier; RealFace still gets the caller's qualifier.
        If Kind = FenreVel.FileKind.Mail AndAlso LookupQualifier = "" _
                Then LookupQualifier = MailQualifier(FullPath)

        ' Resolve reports the first taught face that can draw, and whether any candidate up to it
        ' asked for per-file reading. For example, a ".vcf" file finds a face with a maker and
        ' PerFile True, and so goes to RealFace below.
        Dim Taught As Looked = Resolve(Ext, Kind, LookupQualifier)

        If Taught.PerFile Then Return RealFace(Target, Side, Qualifier)

        ' A taught face whose maker gives Nothing at this size falls through to the shell's icon.
        If Taught.Face IsNot Nothing Then
            Dim Figure As System.Drawing.Image = Taught.Face.Picture(Side)
            If Figure IsNot Nothing Then Return Figure
        End If

        ' Types the shell draws thumbnails for show them at larger sizes.
        Return If(Side > 32 AndAlso ShellThumbs(Ext),
                  RealFace(Target, Side, Qualifier),
                  ShellFace(Ext, Side))

    End Function

    ' The face of a partial torrent file: the finished file's face, overlaid.
    Private Shared Function Unfinished(Where As String,
                                       Side As Integer, Qualifier As String) As System.Drawing.Image

        ' The cache key leaves out the file's own path. Every partial file whose finished name
        ' ends in .mkv shares the key ".mkv|32|" at size 32 with no qualifier.
        Dim Finished As String = TorrentFolder.FinishedName(Where)
        Dim Group As String = ExtensionOf(Finished) & "|" &
                Side.ToString() & "|" & Qualifier

        SyncLock Unfinished_
            ' The cache is emptied whenever Version has moved on since it was filled, so a theme
            ' or catalogue change cannot leave stale overlays behind.
            If UnfinishedVersion <> Version() Then
                Unfinished_.Clear()
                UnfinishedVersion = Version()
            End If

            Dim Kept As System.Drawing.Image = Nothing
            If Unfinished_.TryGetValue(Group, Kept) Then Return Kept
        End SyncLock

        ' The overlay is built outside the lock because Quick may have to ask the shell. Quick
        ' gets the finished path as a FileInfo, which can be made for a file that is not there
        ' yet.
        Dim Won As System.Drawing.Image = TorrentFaces.Overlaid(
                Quick(New IO.FileInfo(Finished), Side, Qualifier))
        ' When no overlay can be made, the generic face is returned and nothing is cached, so the
        ' next call tries again.
        If Won Is Nothing Then Return Generic(Side)

        SyncLock Unfinished_
            Dim Already As System.Drawing.Image = Nothing
            ' Another thread may have stored the same key while this one was drawing. Its picture
            ' is returned and the fresh one disposed, so every caller shares one instance.
            If Unfinished_.TryGetValue(Group, Already) Then
                ' Two of them fell in here.
                Won.Dispose()
                Return Already
            End If

            ' The stored image is handed to every later caller of this key, so no caller may
            ' dispose it.
            Unfinished_(Group) = Won
            Return Won
        End SyncLock

    End Function

    ' The qualifier of a message, by the basket it sits in.
    Private Shared Function MailQualifier(FullPath As String) As String

        ' The basket name is the icon name Document_Email gives the message. "Slice" maps to the
        ' "Spam" qualifier, which BuildFaces teaches for mail with the "Slice" icon.
        Dim Bin As String = Document_Email.IconNameFor(FullPath)

        If Bin = "Slice" Then Return "Spam"
        If Bin = "Newsletter" Then Return "Newsletter"
        If Bin <> "" AndAlso Bin = FolderIcons.BasketIcon(FenreVel.MailBasket.Unknown) Then Return "Unknown"

        ' Any other basket gives no qualifier, and Resolve falls back to the plain mail face.
        Return ""

    End Function

    ' The face of a folder, without touching the folder.
    Private Shared Function QuickFolder(Side As Integer, Qualifier As String) As System.Drawing.Image

        If Qualifier <> "" Then
            ' An empty extension keeps the extension table out of it, so only faces taught for the
            ' Folder kind can answer, the qualified one before a plain one.
            Dim Joined As Looked = Resolve("", FenreVel.FileKind.Folder, Qualifier)
            If Joined.Face IsNot Nothing Then
                Dim Figure As System.Drawing.Image = Joined.Face.Picture(Side)
                If Figure IsNot Nothing Then Return Figure
            End If
        End If

        ' ":folder" is the shell table's key for any folder; no real path is asked about.
        Return ShellFace(":folder", Side)

    End Function

    ' The face of a folder: from what is kept where the folder is silent or
    ' on the network, otherwise from what it holds.
    Private Shared Function FolderFace(Dir As IO.DirectoryInfo, Side As Integer,
                                       Qualifier As String) As System.Drawing.Image

        Dim Where As String = Dir.FullName

        ' The quick face is worked out first because several branches below return it unchanged.
        Dim Backed As System.Drawing.Image = QuickFolder(Side, Qualifier)
        ' Keys are lowercased paths without trailing separators, so "C:\Music\" and "c:\music"
        ' share what was kept.
        Dim KeyName As String = TargetKey(Where)
        Dim Muted As Boolean = Reach.IsSilent(Where)
        Dim Reached As Boolean = IsNetwork.Invoke(Where)

        ' For a silent or network folder, a cover kept under this key is served without checking
        ' its stamp. Only network folders are then queued for a background recheck, which can
        ' correct the picture and raise FaceChanged.
        If Muted OrElse Reached Then
            Dim FromCover As System.Drawing.Image = CoverServed(KeyName, Side)
            If FromCover IsNot Nothing Then
                If Not Muted Then RecheckLater(Where, Side, True)
                Return FromCover
            End If

            ' A silent folder with nothing kept shows the quick face and is neither read nor
            ' rechecked.
            If Muted Then Return Backed
            ' A network folder already found to have no face of its own is not read again in the
            ' foreground. The recheck compares the blank's stamp and resolves only when the
            ' deciding files changed.
            If BlankKnown(KeyName) Then
                RecheckLater(Where, Side, True)
                Return Backed
            End If
        End If

        ' ReadRelevant gives Nothing when the folder cannot be listed, and the quick face answers
        ' then.
        Dim Rel As Relevant = ReadRelevant(Dir)
        If Rel Is Nothing Then Return Backed

        If Not Reached Then
            ' For a local folder, a kept cover counts only if it was made at the same stamp of the
            ' deciding files. Editing desktop.ini or replacing Folder.jpg changes the stamp and
            ' forces a new resolve.
            Dim Recorded As System.Drawing.Image = CoverServedIf(KeyName, Rel.Stamp, Side)
            If Recorded IsNot Nothing Then Return Recorded

            ' Faces that are only remembered in memory (website faces, self-drawn ones, a custom
            ' icon without desktop.ini) are found by a key that includes Version, stamp, size and
            ' qualifier.
            Dim Made As System.Drawing.Image = DecodedGet(MemoKey(KeyName, Rel.Stamp, Side, Qualifier))
            If Made IsNot Nothing Then Return Made
        End If

        ' Network folders skip both memory lookups and resolve with Across set. This stops
        ' Remember from memoising and lets a blank result be recorded.
        Return ResolveFolder(Dir, Rel, KeyName, Side, Qualifier, Reached)

    End Function

    ' Works out the face of a folder from what it holds, and keeps it.
    Private Shared Function ResolveFolder(Dir As IO.DirectoryInfo, Rel As Relevant, Key As String,
                                          Side As Integer, Qualifier As String,
                                          Across As Boolean) As System.Drawing.Image

        Dim Where As String = Dir.FullName
        ' TierSide rounds up to 16, 32, 48 or LargestCover. Icon files are drawn at the tier, so
        ' one stored rendition serves every size in it; for example, 40 and 48 both use slot 48.
        Dim Tier As Integer = TierSide(Side)

        ' The icon of a Desktop.dmini comes first.
        Dim DmIcon As System.IO.FileInfo = Rel.Find(".Icon.ico")
        ' The .Icon.ico only counts when Desktop.dmini is also there and the folder settings name
        ' an icon, so a leftover .Icon.ico alone is ignored.
        If DmIcon IsNot Nothing AndAlso Rel.Find("Desktop.dmini") IsNot Nothing _
                AndAlso DressedName(Where) <> "" Then

            ' Kept tiered under rule "dmini". The spec includes the icon file's path, write time
            ' and length, so changing that file yields a new entry.
            Dim FromDm As Drawing.Bitmap = Owned(FolderIcons.Pictured(DmIcon.FullName, Tier))
            If FromDm IsNot Nothing _
                Then Return Keep(Key, Rel.Stamp, "dmini", SpecOf("dmini", DmIcon), True, Tier, FromDm, Side)

        End If

        ' The face of a category.
        If Qualifier <> "" Then
            ' A category face is taught, not read from the folder. It is returned without being
            ' stored and wins over everything except the dmini icon.
            Dim Joined As Looked = Resolve("", FenreVel.FileKind.Folder, Qualifier)
            If Joined.Face IsNot Nothing Then
                Dim Figure As System.Drawing.Image = Joined.Face.Picture(Side)
                If Figure IsNot Nothing Then Return Figure
            End If
        End If

        ' The face of a website folder.
        Dim Websited As Drawing.Bitmap = Owned(Websites.SupportFace(Where, Side))
        ' Remember detaches any disk cover this folder wore and keeps the website face in memory
        ' only.
        If Websited IsNot Nothing _
            Then Return Remember(Key, Rel, Side, Qualifier, Websited, Across)

        ' The face a document type that claims the folder draws itself.
        Try
            ' Document_Type_Registry, reflection and the type's own drawing may all throw; any
            ' failure just moves on to the next source.
            Dim Handed As System.Type = Document_Type_Registry.ClaimedBy(Where)
            If Handed IsNot Nothing AndAlso DrawsItself(Handed) Then
                Dim Painted As Drawing.Bitmap = Owned(FileItem.RealIcon(Where, Side))
                If Painted IsNot Nothing Then Return Remember(Key, Rel, Side, Qualifier, Painted, Across)
            End If
        Catch
            ' Keep faith with the outside world.
        End Try

        ' Whether desktop.ini is present decides how the custom icon is kept. With it, the icon is
        ' drawn at the tier and stored on disk; without it, it is drawn at the requested size and
        ' remembered in memory only.
        Dim Dressed As Boolean = Rel.Find("desktop.ini") IsNot Nothing

        ' The folder's own icon, as Windows knows it.
        Dim OwnIcon As Drawing.Bitmap = Owned(FolderIcons.CustomFor(Where, If(Dressed, Tier, Side)))
        If OwnIcon IsNot Nothing Then
            If Dressed Then
                ' The "ini" spec carries the folder's whole stamp, so a change to any deciding
                ' file, not only desktop.ini, makes a fresh entry.
                Return Keep(Key, Rel.Stamp, "ini",
                            "ini|" & TargetKey(Rel.Find("desktop.ini").FullName) & "|" & Rel.Stamp, True, Tier, OwnIcon, Side)
            End If

            Return Remember(Key, Rel, Side, Qualifier, OwnIcon, Across)
        End If

        ' A Cover or Folder picture inside the folder.
        For Each Prefix As String In {"Cover", "Folder"}
            ' Cover is tried before Folder. Within a prefix, Rel.Picture takes the first extension
            ' in PictureTypes order, so a .jpg wins over a .png.
            Dim From As System.IO.FileInfo = Rel.Picture(Prefix)
            If From Is Nothing Then Continue For

            Dim Rule As String = Prefix.ToLowerInvariant()
            Dim [Spec] As String = SpecOf(Rule, From)

            If From.Extension.Equals(".ico", StringComparison.OrdinalIgnoreCase) Then
                Dim Pic As Drawing.Bitmap = Owned(FolderIcons.Pictured(From.FullName, Tier))
                ' An .ico that cannot be read falls through to the next prefix.
                If Pic Is Nothing Then Continue For

                Return Keep(Key, Rel.Stamp, Rule, [Spec], True, Tier, Pic, Side)
            End If

            ' Other pictures are stored once, non-tiered in slot 0, shrunk to at most LargestCover
            ' on the longer side; Composed then fits them into the requested square.
            Dim Sized As Drawing.Bitmap = Largest(From.FullName)
            If Sized IsNot Nothing Then _
                Return Keep(Key, Rel.Stamp, Rule, [Spec], False, 0, Sized, Side)

        Next

        ' Nothing of its own: the plain folder face.
        Dim Plain As Drawing.Image = PlainFolder(Dir, Side)
        ' Only network folders record a blank, which FolderFace uses to skip reading them.
        ' BlankPut also detaches any cover the key wore before.
        If Across Then BlankPut(Key, Rel.Stamp)
        Return Plain

    End Function

    ' The name of the icon the folder's settings give it, or "".
    Private Shared Function DressedName(Where As String) As String

        Try
            ' Any failure from Folder_Settings, such as an unreadable settings file, counts as no
            ' icon name.
            Return New Folder_Settings(Where).IconName()
        Catch
            Return ""
        End Try

    End Function

    ' True where a document type draws its own thumbnail.
    Private Shared ReadOnly Drawing_ As New Dictionary(Of Type, Boolean)

    ''' <summary>
    ''' Caches, per claiming type, whether a public instance Thumbnail method is declared somewhere
    ''' other than Document_Base. A Thumbnail inherited unchanged from Document_Base means the type
    ''' does not draw itself.
    ''' </summary>
    Private Shared Function DrawsItself(Claimer As Type) As Boolean

        SyncLock Drawing_
            Dim Drawn As Boolean = False
            If Drawing_.TryGetValue(Claimer, Drawn) Then Return Drawn

            Try
                Dim Own As Reflection.MethodInfo =
                        Claimer.GetMethod("Thumbnail", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                Drawn = Own IsNot Nothing AndAlso Own.DeclaringType IsNot GetType(Document_Base)
            Catch
                ' GetMethod throws AmbiguousMatchException when Thumbnail is overloaded; that case
                ' is cached as False, like a missing method.
                Drawn = False
            End Try

            Drawing_(Claimer) = Drawn
            Return Drawn
        End SyncLock

    End Function

    ' The shell's face of a folder: its own for drives and system folders,
    ' else the generic one.
    Private Shared Function PlainFolder(Dir As IO.DirectoryInfo, Side As Integer) As System.Drawing.Image

        Try
            ' Drive roots (no parent) and folders marked read-only or system are asked of the
            ' shell by their own path. Any other folder gets the shared ":folder" face without
            ' touching the disk.
            If Dir.Parent Is Nothing OrElse (Dir.Attributes And (IO.FileAttributes.ReadOnly Or IO.FileAttributes.System)) <> 0 Then
                Dim Own As Drawing.Bitmap = Owned(FileItem.ShellPicture(Dir.FullName, Side, True))
                If Own IsNot Nothing Then Return Own
            End If
        Catch
            ' Keep faith with the outside world.
        End Try

        Return ShellFace(":folder", Side)

    End Function

#End Region

#Region "Catalogue"

    ''' <summary>
    ''' DmGate guards both tables and the DmEntry objects in them; each DmFace has its own lock for
    ''' its pictures.
    ''' </summary>
    Private Shared ReadOnly DmGate As New Object
    ''' <summary>
    ''' Keys are dotted and lowercased by Dotted when taught, and matched case-insensitively.
    ''' </summary>
    Private Shared ReadOnly ByExtensions As New Dictionary(Of String, DmEntry)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly ByKinds As New Dictionary(Of FenreVel.FileKind, DmEntry)

    ' The first of our own faces that answers, by extension before kind and
    ' qualified before plain.
    Private Shared Function Resolve(Ext As String, Kind As FenreVel.FileKind, Qualifier As String) As Looked

        Dim Result As New Looked()
        ' At most four candidates: qualified extension face, plain extension face, qualified kind
        ' face, plain kind face, in that order.
        Dim Candidates As New List(Of DmFace)(4)

        ' Candidates are only collected under the lock; no maker runs while DmGate is held.
        SyncLock DmGate
            Dim ByExt As DmEntry = Nothing
            Dim ByKind As DmEntry = Nothing

            ' An empty extension skips the extension table, so files without one are decided by
            ' kind alone.
            If Ext <> "" Then ByExtensions.TryGetValue(Ext, ByExt)
            ByKinds.TryGetValue(Kind, ByKind)

            AddFaces(Candidates, ByExt, Qualifier)
            AddFaces(Candidates, ByKind, Qualifier)
        End SyncLock

        ' The walk stops at the first face with a maker, but any face met up to and including it
        ' can raise PerFile. A picture file meets the plain Picture kind face (no maker, PerFile)
        ' and comes back with PerFile True and no Face.
        For Each Face As DmFace In Candidates
            If Face.PerFile Then Result.PerFile = True
            If Face.HasMaker Then
                Result.Face = Face
                Exit For
            End If
        Next

        Return Result

    End Function

    Private Shared Sub AddFaces(Into As List(Of DmFace), Entry As DmEntry, Qualifier As String)

        If Entry Is Nothing Then Return

        Dim Face As DmFace = Nothing
        ' The qualifier lookup is case-insensitive. An unknown qualifier adds nothing, so the
        ' plain face still answers.
        If Qualifier <> "" AndAlso Entry.Qualified.TryGetValue(Qualifier, Face) Then Into.Add(Face)
        If Entry.Plain IsNot Nothing Then Into.Add(Entry.Plain)

    End Sub

    Private Shared Sub ClearFaces()

        SyncLock DmGate
            ByExtensions.Clear()
            ByKinds.Clear()
        End SyncLock

    End Sub

    Private Shared Sub Put(Entry As DmEntry, Qualifier As String, Face As DmFace)

        ' A blank qualifier replaces the plain face. Any other qualifier is trimmed, so " Spam "
        ' and "Spam" teach the same slot.
        If String.IsNullOrWhiteSpace(Qualifier) Then
            Entry.Plain = Face
            Return
        End If

        Entry.Qualified(Qualifier.Trim()) = Face

    End Sub

    Private Shared Sub LearnExtension(Ext As String, Qualifier As String, Face As DmFace)

        ' "mp3", ".MP3" and " .mp3 " all land under ".mp3".
        Dim Key As String = Dotted(Ext)

        SyncLock DmGate
            Dim Entry As DmEntry = Nothing
            If Not ByExtensions.TryGetValue(Key, Entry) Then
                Entry = New DmEntry()
                ByExtensions(Key) = Entry
            End If

            Put(Entry, Qualifier, Face)
        End SyncLock

    End Sub

    Private Shared Sub LearnKind(Kind As FenreVel.FileKind, Qualifier As String, Face As DmFace)

        SyncLock DmGate
            Dim Entry As DmEntry = Nothing
            ' The entry for a kind is made on first use; a later face for the same kind and
            ' qualifier replaces the earlier one.
            If Not ByKinds.TryGetValue(Kind, Entry) Then
                Entry = New DmEntry()
                ByKinds(Kind) = Entry
            End If

            Put(Entry, Qualifier, Face)
        End SyncLock

    End Sub

    ''' <summary>Teaches a face of our own for an extension.</summary>
    Public Shared Sub Teach(Extension As String, Maker As Func(Of Integer, System.Drawing.Image),
                            Optional Qualifier As String = "", Optional PerFile As Boolean = False)

        EnsureStarted()
        ' A later Teach for the same extension and qualifier replaces the earlier face.
        LearnExtension(Extension, Qualifier, New DmFace(Maker, PerFile))
        ' Invalidate bumps Version, which empties each DmFace's per-size cache on its next draw
        ' and tells watchers through Changed; it then warms the faces again.
        Invalidate()

    End Sub

    ''' <summary>Teaches a face of our own for a kind of file.</summary>
    Public Shared Sub Teach(Kind As FenreVel.FileKind, Maker As Func(Of Integer, System.Drawing.Image),
                            Optional Qualifier As String = "", Optional PerFile As Boolean = False)

        EnsureStarted()
        LearnKind(Kind, Qualifier, New DmFace(Maker, PerFile))
        Invalidate()

    End Sub

    Private Shared Sub BuildFaces()

        ' Starts from empty, so faces taught through Teach before the rebuild are gone.
        ClearFaces()

        LearnKind(FenreVel.FileKind.Mail, "", New DmFace(Named("Message"), False))
        LearnKind(FenreVel.FileKind.Mail, "Spam", New DmFace(Named("Slice"), False))
        LearnKind(FenreVel.FileKind.Mail, "Unknown", New DmFace(Named(FolderIcons.BasketIcon(FenreVel.MailBasket.Unknown)), False))
        ' Both spellings are taught, so "Newsletters" from a caller and "Newsletter" from
        ' MailQualifier find the same icon.
        LearnKind(FenreVel.FileKind.Mail, "Newsletters", New DmFace(Named("Newsletter"), False))
        LearnKind(FenreVel.FileKind.Mail, "Newsletter", New DmFace(Named("Newsletter"), False))

        ' Films have artwork to draw but are also PerFile. FileFace reads each film itself through
        ' RealFace, and the artwork serves Quick and placeholders.
        LearnKind(FenreVel.FileKind.Film, "", New DmFace(Carried(AddressOf Artwork.ForVideo), True))
        ' Pictures and music have no maker. They are read per file, while Quick falls through to
        ' the shell's icon for their extension.
        LearnKind(FenreVel.FileKind.Picture, "", New DmFace(Nothing, True))
        LearnKind(FenreVel.FileKind.Music, "", New DmFace(Nothing, True))

        For Each Ext As String In {".mid", ".midi", ".rmi"}
            ' Taught by extension, which Resolve checks before the Music kind.
            LearnExtension(Ext, "", New DmFace(Carried(AddressOf Artwork.ForMidi), True))
        Next

        For Each Ext As String In {".vcf", ".vcard"}
            ' vCards are read per file, while ".contact" below always shows the badge.
            LearnExtension(Ext, "", New DmFace(Function(Side As Integer) Document_Contacts.ContactBadge(Side), True))
        Next

        LearnExtension(".contact", "", New DmFace(Function(Side As Integer) Document_Contacts.ContactBadge(Side), False))
        LearnExtension(".torrent", "", New DmFace(Function(Side As Integer) TorrentFaces.TorrentFile(Side), False))
        LearnExtension(".table", "", New DmFace(Function(Side As Integer) TableFaces.TablePage(Side), False))
        ' Shortcut files of this extension are read per file and have no taught picture.
        LearnExtension(".url", "", New DmFace(Nothing, True))

        For Each Role As AppTheme.ThemeRole In AppTheme.Roles
            If Role.Kind = AppTheme.RoleKind.Folder Then
                ' Each folder role of the theme becomes a category face under the role's name, so
                ' a folder asked about with that qualifier shows the theme's icon.
                LearnKind(FenreVel.FileKind.Folder, Role.Name, New DmFace(Named(Role.Shipped), False))
            End If
        Next

        ' Taught after the roles, so "Video" and "Music" replace any role face of the same name.
        LearnKind(FenreVel.FileKind.Folder, "Video", New DmFace(Carried(AddressOf Artwork.ForVideo), False))
        LearnKind(FenreVel.FileKind.Folder, "Music", New DmFace(Carried(AddressOf Artwork.ForMusic), False))

    End Sub

    ' A face drawn from an icon of the library, themed where the theme has one.
    Private Shared Function Named(Called As String) As Func(Of Integer, System.Drawing.Image)

        ' The library and theme are consulted each time the face draws. DmFace keeps the result
        ' per size only until Version changes, so a changed library file shows after Invalidate.
        Return Function(Side As Integer) As System.Drawing.Image
                   Dim Found As String = IconLibrary.Named(Called)
                   Dim Themed As System.Drawing.Image = FolderIcons.ThemedPicture(Called, Found, Side)
                   If Themed IsNot Nothing Then Return Themed
                   If Found <> "" Then Return FolderIcons.Pictured(Found, Side)
                   ' Nothing here makes callers fall through to the shell's icon at that size.
                   Return Nothing
               End Function

    End Function

    ' A face drawn from a picture of the artwork, at the size asked for.
    Private Shared Function Carried(Source As Func(Of System.Drawing.Image)) As Func(Of Integer, System.Drawing.Image)

        ' The source picture is fetched on every draw and handed to Artwork.Sized with a new
        ' dictionary each time.
        Return Function(Side As Integer) Artwork.Sized(Source.Invoke(), Side, New Dictionary(Of Integer, System.Drawing.Image))

    End Function

    Private Shared Sub ForgetFaces()

        Dim Faces As New List(Of DmFace)

        ' Faces are copied out under DmGate and forgotten outside it, so DmGate is not held while
        ' each face's own lock is taken.
        SyncLock DmGate
            For Each Entry As DmEntry In ByExtensions.Values.Concat(ByKinds.Values)
                If Entry.Plain IsNot Nothing Then Faces.Add(Entry.Plain)
                Faces.AddRange(Entry.Qualified.Values)
            Next
        End SyncLock

        For Each Face As DmFace In Faces
            Face.Forget()
        Next

    End Sub

    ' Draws our own faces at the common sizes in the background.
    Private Shared Sub Warm()

        Try
            ' The work item takes its snapshot when it runs, not when it is queued, so faces
            ' taught in between are warmed too. Drawing at 16 and 32 fills each face's cache for
            ' the current Version.
            System.Threading.ThreadPool.QueueUserWorkItem(
                Sub(State As Object)
                    Dim Faces As New List(Of DmFace)

                    SyncLock DmGate
                        For Each Entry As DmEntry In ByExtensions.Values.Concat(ByKinds.Values)
                            If Entry.Plain IsNot Nothing Then Faces.Add(Entry.Plain)
                            Faces.AddRange(Entry.Qualified.Values)
                        Next
                    End SyncLock

                    For Each Face As DmFace In Faces
                        If Face.HasMaker Then
                            ' Picture already turns a failing maker into Nothing; this catch
                            ' covers anything else.
                            Try
                                Face.Picture(16)
                                Face.Picture(32)
                            Catch
                                ' Keep faith with the outside world.
                            End Try
                        End If
                    Next
                End Sub)
        Catch
            ' Keep faith with the outside world.
        End Try

    End Sub

#End Region

#Region "Library"

    ''' <summary>
    ''' Stays Nothing until the library folder exists and a watcher could be made, so WatchLibrary
    ''' tries again on the next chore.
    ''' </summary>
    Private Shared Watcher As IO.FileSystemWatcher = Nothing
    ''' <summary>
    ''' Created disarmed. Each library event re-arms it for 500 ms, so a burst of changes ends in
    ''' one Invalidate half a second after the last event.
    ''' </summary>
    Private Shared ReadOnly Settle As New System.Threading.Timer(Sub(State As Object) Invalidate(), Nothing, -1, -1)
    Private Shared ReadOnly WatchGate As New Object

    ' Watches the icon library, so that a changed icon shows everywhere.
    Private Shared Sub WatchLibrary()

        SyncLock WatchGate
            ' A second call while a watcher runs does nothing.
            If Watcher IsNot Nothing Then Return

            Try
                Dim Library As String = IconLibrary.Mine
                ' Without a library folder nothing is watched, and Watcher stays Nothing.
                If String.IsNullOrWhiteSpace(Library) OrElse Not IO.Directory.Exists(Library) Then Return

                ' Only top-level .ico files are watched, for changes of name, size or write time.
                Dim Watching As New IO.FileSystemWatcher(Library, "*.ico") With {
                        .NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.Size Or IO.NotifyFilters.LastWrite,
                        .IncludeSubdirectories = False}

                Dim Touched As IO.FileSystemEventHandler = Sub(Sender As Object, Args As IO.FileSystemEventArgs) Settle.Change(500, -1)
                AddHandler Watching.Created, Touched
                AddHandler Watching.Deleted, Touched
                AddHandler Watching.Changed, Touched
                AddHandler Watching.Renamed, Sub(Sender As Object, Args As IO.RenamedEventArgs) Settle.Change(500, -1)

                Watching.EnableRaisingEvents = True
                Watcher = Watching
            Catch
                ' Keep faith with the outside world.
            End Try
        End SyncLock

    End Sub

    Private Shared Sub StopWatching()

        SyncLock WatchGate
            Try
                ' The timer is disarmed first, so a pending settle cannot bump Version after
                ' watching stopped.
                Settle.Change(-1, -1)
                If Watcher IsNot Nothing Then
                    Watcher.EnableRaisingEvents = False
                    Watcher.Dispose()
                End If
            Catch
                ' Keep faith with the outside world.
            End Try

            ' Cleared even when disposing threw, so the next WatchLibrary makes a new watcher.
            Watcher = Nothing
        End SyncLock

    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Public and replaceable; Reset restores OnTheNetwork. Paths for which it answers True are
    ''' served from kept covers first and re-read in the background.
    ''' </summary>
    Public Shared IsNetwork As Func(Of String, Boolean) = AddressOf OnTheNetwork

    Private Shared Function Clamped(Side As Integer) As Integer

        Return Math.Max(16, Math.Min(LargestCover, Side))

    End Function

    Private Shared Function TierSide(Side As Integer) As Integer

        ' Examples: 24 gives 32, and 49 gives LargestCover; every size above 48 shares the largest
        ' slot.
        If Side <= 16 Then Return 16
        If Side <= 32 Then Return 32
        If Side <= 48 Then Return 48

        Return LargestCover

    End Function

    Private Shared Function Dotted(Ext As String) As String

        ' Nothing becomes "", and " MP3 " becomes ".mp3".
        Dim Clean As String = If(Ext, "").Trim().ToLowerInvariant()
        If Clean = "" Then Return ""

        If Not Clean.StartsWith(".") Then Clean = "." & Clean
        Return Clean

    End Function

    Private Shared Function ExtensionOf(FullPath As String) As String

        Try
            ' Any exception from parsing the path, or a Nothing path, gives "".
            Return IO.Path.GetExtension(FullPath).ToLowerInvariant()
        Catch
            Return ""
        End Try

    End Function

    Private Shared Function TargetKey(FullPath As String) As String

        ' " D:\Photos\ " becomes "d:\photos"; Nothing gives "".
        Return If(FullPath, "").Trim().TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar).ToLowerInvariant()

    End Function

    Private Shared Function OnTheNetwork(FullPath As String) As Boolean

        ' A path counts as network when Reach names a host for it.
        Return Reach.NetworkHost(FullPath) <> ""

    End Function

    Private Shared Function Owned(Picture As System.Drawing.Image) As System.Drawing.Bitmap

        ' Pictures from outside pass through Pixels.Own before being kept. A missing picture or a
        ' failure gives Nothing, which callers take as no face from that source.
        If Picture Is Nothing Then Return Nothing

        Try
            Return Pixels.Own(Picture)
        Catch
            Return Nothing
        End Try

    End Function

    Private Shared Function Generic(Side As Integer) As System.Drawing.Image

        Return ShellFace(":file", Side)

    End Function

    ' The files of a folder that decide its face, with a stamp of them all.
    Private Shared Function ReadRelevant(Dir As IO.DirectoryInfo) As Relevant

        Try
            Dim Found As New Relevant()
            ' Hidden and system files are not skipped, and Win32 matching is used for "Cover.*" and
            ' "Folder.*", as net48 lists them.

            For Each Name As String In {"desktop.ini", "Desktop.dmini", ".Icon.ico", "Download.dm"}
                ' The four fixed names are probed directly. Files is case-insensitive, so
                ' "Desktop.ini" and "desktop.ini" find the same entry.
                Dim Made As New IO.FileInfo(IO.Path.Combine(Dir.FullName, Name))
                If Made.Exists Then Found.Files(Name) = Made
            Next

            For Each Prefix As String In {"Cover", "Folder"}
                For Each Candidate As IO.FileInfo In Dir.EnumerateFiles(Prefix & ".*")
                    ' The "Cover.*" pattern also lists names such as "Cover.old.jpg", so a
                    ' candidate needs a picture extension and exactly the prefix as base name. It
                    ' is kept under a key like "cover.jpg".
                    If PictureTypes.Contains(Candidate.Extension, StringComparer.OrdinalIgnoreCase) AndAlso
                            IO.Path.GetFileNameWithoutExtension(Candidate.Name).Equals(Prefix, StringComparison.OrdinalIgnoreCase) Then
                        Found.Files(Prefix & Candidate.Extension.ToLowerInvariant()) = Candidate
                    End If
                Next
            Next

            Dim Parts As New List(Of String)
            ' Names are sorted before joining, so the stamp does not depend on listing order. A
            ' stamp reads like "desktop.ini:<ticks>:<length>;folder.jpg:<ticks>:<length>".
            For Each Name As String In Found.Files.Keys.OrderBy(Function(K) K, StringComparer.OrdinalIgnoreCase)
                Dim Item As IO.FileInfo = Found.Files(Name)
                Parts.Add(Name.ToLowerInvariant() & ":" & Item.LastWriteTimeUtc.Ticks.ToString() & ":" & Item.Length.ToString())
            Next

            Found.Stamp = String.Join(";", Parts)
            Return Found
        Catch
            ' A folder that cannot be listed gives Nothing, which FolderFace and Recheck take as
            ' leaving things as they are.
            Return Nothing
        End Try

    End Function

    Private Shared Function SpecOf(Rule As String, Source As IO.FileInfo) As String

        ' Identifies a source picture by rule, path, write time and length, for example
        ' "cover|d:\music\cover.jpg|<ticks>|<length>". Targets share a cover entry only when they
        ' share this spec.
        Return Rule & "|" & TargetKey(Source.FullName) & "|" & Source.LastWriteTimeUtc.Ticks.ToString() & "|" & Source.Length.ToString()

    End Function

#End Region

#Region "Covers"

    ''' <summary>
    ''' Used by WriteStored for opaque renditions whose longer side is 96 or more.
    ''' </summary>
    Public Const JpegQuality As Long = 90L

    ''' <summary>
    ''' Written first in the index file; LoadCovers rejects a file that starts with anything else.
    ''' </summary>
    Private Const CoverMagic As Integer = 1447251268
    ''' <summary>
    ''' A different number makes LoadCovers discard the whole index, and SweepCovers later deletes
    ''' the files it named.
    ''' </summary>
    Private Const CoverVersion As Integer = 1

    ''' <summary>
    ''' Public and adjustable; Evict trims BySpec to Max(1, CoversKept) entries, least recently used
    ''' first.
    ''' </summary>
    Public Shared CoversKept As Integer = MostCovers
    ''' <summary>
    ''' The cap on decoded bitmaps in memory, applied by DecodedPut as Max(1, DecodedKept).
    ''' </summary>
    Public Shared DecodedKept As Integer = MostDecoded
    ''' <summary>
    ''' Milliseconds a key must wait after it was last queued before RecheckLater queues it again.
    ''' </summary>
    Public Shared RecheckAfter As Integer = 30000

    ''' <summary>
    ''' Also the order in which Relevant.Picture tries extensions.
    ''' </summary>
    Private Shared ReadOnly PictureTypes As String() = {".jpg", ".jpeg", ".png", ".ico", ".bmp", ".gif", ".webp"}

    ''' <summary>
    ''' Guards BySpec, ByTarget, Blanks, every CoverEntry, CoversDirty, UsedClock, Rechecking and
    ''' Rechecked.
    ''' </summary>
    Private Shared ReadOnly CoverGate As New Object
    ''' <summary>
    ''' One entry per source spec. Every key in an entry's Targets points back at that entry in
    ''' ByTarget, and an entry left with no targets is dropped together with its files.
    ''' </summary>
    Private Shared ReadOnly BySpec As New Dictionary(Of String, CoverEntry)(StringComparer.Ordinal)
    Private Shared ReadOnly ByTarget As New Dictionary(Of String, CoverEntry)(StringComparer.Ordinal)
    ''' <summary>
    ''' Network targets found to have no face of their own, with the stamp they were checked at.
    ''' </summary>
    Private Shared ReadOnly Blanks As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' The generation whose index has been merged; -1 means not loaded. This stops SaveCovers from
    ''' writing a partial table over the index on disk.
    ''' </summary>
    Private Shared CoverLoadedGen As Integer = -1
    Private Shared CoversDirty As Boolean = False
    ''' <summary>
    ''' A logical clock for least recent use, saved with the index so use order survives a restart.
    ''' </summary>
    Private Shared UsedClock As Long = 0L

    Private Shared ReadOnly DecodedGate As New Object
    Private Shared ReadOnly DecodedMap As New Dictionary(Of String, LinkedListNode(Of DecodedItem))(StringComparer.Ordinal)
    ''' <summary>
    ''' Least recently used at the front, most recent at the end.
    ''' </summary>
    Private Shared ReadOnly DecodedOrder As New LinkedList(Of DecodedItem)

    Private Shared ReadOnly Rechecking As New HashSet(Of String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Rechecking holds keys with a recheck queued or running; Rechecked holds the tick count when
    ''' each key was last queued.
    ''' </summary>
    Private Shared ReadOnly Rechecked As New Dictionary(Of String, Long)(StringComparer.Ordinal)

    ''' <summary>
    ''' One-shot timer armed by CoversSaveSoon. It saves for whatever generation is current when it
    ''' fires.
    ''' </summary>
    Private Shared ReadOnly CoverSaver As New System.Threading.Timer(
            Sub(State As Object) SaveCovers(System.Threading.Volatile.Read(Generation)), Nothing, -1, -1)

    Private Shared Sub ClearCovers()

        SyncLock CoverGate
            BySpec.Clear()
            ByTarget.Clear()
            Blanks.Clear()
            ' Memory only: the index and files on disk stay, and resetting this marker makes the
            ' next chore load them again.
            CoverLoadedGen = -1
            CoversDirty = False
            UsedClock = 0L
            Rechecking.Clear()
            Rechecked.Clear()
        End SyncLock

        SyncLock DecodedGate
            DecodedMap.Clear()
            DecodedOrder.Clear()
        End SyncLock

        Try
            CoverSaver.Change(-1, -1)
        Catch
            ' Keep faith with the outside world.
        End Try

    End Sub

    Public Shared ReadOnly Property CoverCount() As Integer
        Get
            SyncLock CoverGate
                Return BySpec.Count
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property DecodedCount() As Integer
        Get
            SyncLock DecodedGate
                Return DecodedMap.Count
            End SyncLock
        End Get
    End Property

    Public Shared Function IsKept(FullPath As String) As Boolean

        SyncLock CoverGate
            ' True when a disk cover is recorded for this path, whatever stamp it was made at.
            Return ByTarget.ContainsKey(TargetKey(FullPath))
        End SyncLock

    End Function

    Public Shared ReadOnly Property CoversFolder() As String
        Get
            ' Files here are named by fresh GUIDs and listed in CoverIndex.dat next to this
            ' folder.
            Return IO.Path.Combine(Home, "Covers")
        End Get
    End Property

    Private Shared Function CoverIndexFile() As String

        Return IO.Path.Combine(Home, "CoverIndex.dat")

    End Function

    Private Shared Function CoversLoaded(Gen As Integer) As Boolean

        Return System.Threading.Volatile.Read(CoverLoadedGen) = Gen

    End Function

    Private Shared Function DecodedGet(Key As String) As System.Drawing.Image

        SyncLock DecodedGate
            Dim Node As LinkedListNode(Of DecodedItem) = Nothing
            If Not DecodedMap.TryGetValue(Key, Node) Then Return Nothing

            ' A hit moves the node to the end, so the first node is always the least recently
            ' used.
            DecodedOrder.Remove(Node)
            DecodedOrder.AddLast(Node)
            Return Node.Value.Picture
        End SyncLock

    End Function

    Private Shared Sub DecodedPut(Key As String, Picture As System.Drawing.Image)

        ' Nothing is never cached, so a failed draw is retried next time.
        If Picture Is Nothing Then Return

        SyncLock DecodedGate
            Dim Node As LinkedListNode(Of DecodedItem) = Nothing
            If DecodedMap.TryGetValue(Key, Node) Then
                ' An existing key takes the new picture and counts as just used. The old picture
                ' leaves the cache without being disposed.
                Node.Value.Picture = Picture
                DecodedOrder.Remove(Node)
                DecodedOrder.AddLast(Node)
            Else
                Node = DecodedOrder.AddLast(New DecodedItem() With {.Key = Key, .Picture = Picture})
                DecodedMap(Key) = Node
            End If

            ' Trims from the front until Max(1, DecodedKept) remain; with 150, the 151st put drops
            ' the oldest. Evicted pictures are not disposed, since callers may still hold them.
            Do While DecodedMap.Count > Math.Max(1, DecodedKept)
                Dim Oldest As LinkedListNode(Of DecodedItem) = DecodedOrder.First
                DecodedOrder.RemoveFirst()
                DecodedMap.Remove(Oldest.Value.Key)
            Loop
        End SyncLock

    End Sub

    Private Shared Function MemoKey(Key As String, Stamp As String, Side As Integer, Qualifier As String) As String

        ' Including Version makes every memo from before a Bump unreachable; such memos age out of
        ' the list.
        Return "m|" & Version.ToString() & "|" & Key & "|" & Stamp & "|" & Side.ToString() & "|" & Qualifier

    End Function

    ' Keeps a face in memory only; it is not written to disk.
    Private Shared Function Remember(Key As String, Rel As Relevant, Side As Integer, Qualifier As String,
                                     Mine As System.Drawing.Bitmap, Across As Boolean) As System.Drawing.Image

        ' Detaching first means a silent or network visit no longer serves a disk cover this
        ' folder used to wear.
        Unwear(Key)
        ' Network folders are not memoised, since FolderFace never looks memos up for them.
        If Not Across Then DecodedPut(MemoKey(Key, Rel.Stamp, Side, Qualifier), Mine)
        Return Mine

    End Function

    Private Shared Function CoverServed(Key As String, Side As Integer) As System.Drawing.Image

        Dim Entry As CoverEntry = Nothing

        SyncLock CoverGate
            ' Serves whatever the key wears, whatever its stamp. Used where the object cannot or
            ' should not be read now.
            If Not ByTarget.TryGetValue(Key, Entry) Then Return Nothing
        End SyncLock

        Return ServeEntry(Entry, Side)

    End Function

    Private Shared Function CoverServedIf(Key As String, Stamp As String, Side As Integer) As System.Drawing.Image

        Dim Entry As CoverEntry = Nothing

        SyncLock CoverGate
            If Not ByTarget.TryGetValue(Key, Entry) Then Return Nothing

            Dim Aimed As Aim = Nothing
            ' Only the stamp recorded for this very key counts; other targets sharing the entry
            ' carry their own stamps.
            If Not Entry.Targets.TryGetValue(Key, Aimed) OrElse Aimed.Stamp <> Stamp Then Return Nothing
        End SyncLock

        Return ServeEntry(Entry, Side)

    End Function

    Private Shared Function ServeEntry(Entry As CoverEntry, Side As Integer) As System.Drawing.Image

        Dim Slot As Integer
        Dim Kept As Stored = Nothing

        SyncLock CoverGate
            ' Tiered entries are looked up at the size's tier, others always in slot 0.
            Slot = If(Entry.Tiered, TierSide(Side), 0)
            If Not Entry.Files.TryGetValue(Slot, Kept) Then Return Nothing
            ' An incomplete rendition only serves sizes up to the one it was drawn at. A real icon
            ' stored at 48 serves 32, but a request for 64 gets Nothing, so the caller draws
            ' afresh.
            If Not Kept.Complete AndAlso Kept.Side < Side Then Return Nothing

            ' Serving counts as use for eviction.
            Entry.Used = System.Threading.Interlocked.Increment(UsedClock)
        End SyncLock

        ' Keyed by spec and exact size, so targets wearing the same entry share one decoded
        ' bitmap.
        Dim Memo As String = Entry.Spec & "|" & Side.ToString()
        Dim Known As System.Drawing.Image = DecodedGet(Memo)
        If Known IsNot Nothing Then Return Known

        Dim Raw As System.Drawing.Bitmap = ReadStored(Entry, Slot, Kept.Name)
        ' Nothing means the stored file was gone or broken, and ReadStored has forgotten it.
        If Raw Is Nothing Then Return Nothing

        Dim Shown As System.Drawing.Bitmap = Composed(Raw, Side, Entry.Tiered)
        DecodedPut(Memo, Shown)
        Return Shown

    End Function

    Private Shared Function ReadStored(Entry As CoverEntry, Slot As Integer, Name As String) As System.Drawing.Bitmap

        Try
            ' The bytes are read whole and decoded from memory, so the stored file is not left
            ' open or locked.
            Dim Bytes As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(CoversFolder, Name))

            Using Stream As New IO.MemoryStream(Bytes)
                Using Decoded As System.Drawing.Image = System.Drawing.Image.FromStream(Stream)
                    Return Pixels.Freed(CType(Decoded, System.Drawing.Bitmap))
                End Using
            End Using
        Catch
            ' The file is gone or broken: forget it.
            Dim Doomed As New List(Of String)

            SyncLock CoverGate
                Dim Kept As Stored = Nothing
                ' The slot is forgotten only if it still names this file. Another thread may have
                ' replaced it meanwhile, and that newer file must not be deleted.
                If Entry.Files.TryGetValue(Slot, Kept) AndAlso Kept.Name = Name Then
                    Entry.Files.Remove(Slot)
                    Doomed.Add(Name)
                    CoversDirty = True
                    ' An entry with no files left is dropped with its targets.
                    If Entry.Files.Count = 0 Then Drop(Entry, Doomed)
                End If
            End SyncLock

            ' Files are deleted outside CoverGate, and the changed index is saved later.
            DeleteStored(Doomed)
            CoversSaveSoon()
            Return Nothing
        End Try

    End Function

    Private Shared Function Composed(Raw As System.Drawing.Bitmap, Side As Integer, Tiered As Boolean) As System.Drawing.Bitmap

        If Tiered Then
            ' Tiered renditions were drawn at their tier and are only shrunk, never enlarged. A 48
            ' rendition asked for at 40 is fitted into 40; at 48 it is returned as it is.
            If Raw.Width > Side OrElse Raw.Height > Side Then Return Squared(Raw, Side)
            Return Raw
        End If

        ' Non-tiered renditions are fitted into the exact square unless they already have that
        ' size.
        If Raw.Width = Side AndAlso Raw.Height = Side Then Return Raw

        Return Squared(Raw, Side)

    End Function

    ' A picture fitted into a square, keeping its proportions.
    Private Shared Function Squared(Picture As System.Drawing.Bitmap, Side As Integer) As System.Drawing.Bitmap

        Dim Made As New System.Drawing.Bitmap(Side, Side, System.Drawing.Imaging.PixelFormat.Format32bppArgb)

        Using Pen As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Made)
            Pen.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            Pen.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
            Pen.Clear(System.Drawing.Color.Transparent)

            ' The smaller ratio makes the whole picture fit, centred with transparent margins. For
            ' example, 200×100 into 64 gives a scale of 0.32 and a 64×32 image drawn at (0, 16).
            Dim Scale As Double = Math.Min(Side / Picture.Width, Side / Picture.Height)
            ' Max(1, …) keeps a very thin picture at least one pixel wide or high.
            Dim Wide As Integer = Math.Max(1, CInt(Picture.Width * Scale))
            Dim High As Integer = Math.Max(1, CInt(Picture.Height * Scale))

            Pen.DrawImage(Picture, New System.Drawing.Rectangle((Side - Wide) \ 2, (Side - High) \ 2, Wide, High))
        End Using

        Return Made

    End Function

    ' A picture file, shrunk to at most the largest cover size.
    Private Shared Function Largest(FullPath As String) As System.Drawing.Bitmap

        Try
            Using Decoded As System.Drawing.Image = Document_Image.Decoded(FullPath)
                If Decoded Is Nothing Then Return Nothing

                Dim Longer As Integer = Math.Max(Decoded.Width, Decoded.Height)
                ' Pictures already within LargestCover keep their own size.
                If Longer <= LargestCover Then Return Pixels.Own(Decoded)

                ' For example, 1024×768 gives a scale of 0.25 and is stored at 256×192.
                Dim Scale As Double = LargestCover / Longer
                Dim Wide As Integer = Math.Max(1, CInt(Decoded.Width * Scale))
                Dim High As Integer = Math.Max(1, CInt(Decoded.Height * Scale))

                Dim Made As New System.Drawing.Bitmap(Wide, High, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                Using Pen As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Made)
                    Pen.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                    Pen.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
                    Pen.Clear(System.Drawing.Color.Transparent)
                    Pen.DrawImage(Decoded, New System.Drawing.Rectangle(0, 0, Wide, High))
                End Using

                Return Made
            End Using
        Catch
            ' An unreadable picture gives Nothing, and ResolveFolder tries the next prefix.
            Return Nothing
        End Try

    End Function

    ' Keeps a face on disk and in memory, and returns it at the size asked for.
    Private Shared Function Keep(Key As String, Stamp As String, Rule As String, Spec As String, Tiered As Boolean,
                                 Slot As Integer, Rendition As System.Drawing.Bitmap, Side As Integer) As System.Drawing.Image

        ' Complete means the stored rendition can serve every size: tiered icons and pictures can.
        ' A real file face drawn below LargestCover cannot; drawn at 48, it is stored incomplete
        ' and replaced when 64 is asked for.
        Dim Complete As Boolean = Tiered OrElse Rule <> "real" OrElse Not (Side < LargestCover)

        ' CoverPut does the disk work. Keep then shapes the rendition for this request and primes
        ' the memo that ServeEntry looks up.
        CoverPut(Key, Stamp, Spec, Rule, Tiered, Slot, Rendition, Side, Complete)

        Dim Shown As System.Drawing.Bitmap = Composed(Rendition, Side, Tiered)
        DecodedPut(Spec & "|" & Side.ToString(), Shown)
        Return Shown

    End Function

    Private Shared Sub CoverPut(Key As String, Stamp As String, Spec As String, Rule As String, Tiered As Boolean,
                                Slot As Integer, Rendition As System.Drawing.Bitmap, Side As Integer, Complete As Boolean)

        ' The longer side records the largest size the rendition can serve.
        Dim Longer As Integer = Math.Max(Rendition.Width, Rendition.Height)
        Dim Needed As Boolean = True

        SyncLock CoverGate
            Dim Entry As CoverEntry = Nothing
            Dim Existing As Stored = Nothing
            If BySpec.TryGetValue(Spec, Entry) AndAlso Entry.Files.TryGetValue(Slot, Existing) Then
                ' An existing rendition in this slot that is complete or at least as large makes
                ' writing unnecessary; the target is still pointed at the entry below.
                If Existing.Complete OrElse Existing.Side >= Longer Then Needed = False
            End If
        End SyncLock

        Dim Written As Stored = Nothing
        If Needed Then
            ' Written outside CoverGate. If the write fails, nothing changes in memory: the face
            ' is shown this once but not kept.
            Written = WriteStored(Rendition, Longer, Complete)
            If Written Is Nothing Then Return
        End If

        Dim Doomed As New List(Of String)

        SyncLock CoverGate
            Dim Entry As CoverEntry = Nothing
            If Not BySpec.TryGetValue(Spec, Entry) Then
                ' The entry vanished between the two locks and nothing new was written, so there
                ' is nothing to attach and the target stays as it was.
                If Written Is Nothing Then Return

                Entry = New CoverEntry() With {.Spec = Spec, .Rule = Rule, .Tiered = Tiered}
                BySpec(Spec) = Entry
            End If

            If Written IsNot Nothing Then
                Dim Replaced As Stored = Nothing
                ' The replaced rendition's file is deleted once the lock is released.
                If Entry.Files.TryGetValue(Slot, Replaced) Then Doomed.Add(Replaced.Name)
                Entry.Files(Slot) = Written
            End If

            Dim Former As CoverEntry = Nothing
            ' A target moving to another entry leaves the old one, which is dropped when no target
            ' wears it any more.
            If ByTarget.TryGetValue(Key, Former) AndAlso Former IsNot Entry Then
                Former.Targets.Remove(Key)
                If Former.Targets.Count = 0 Then Drop(Former, Doomed)
            End If

            Entry.Targets(Key) = New Aim() With {.Stamp = Stamp, .Side = Side}
            ByTarget(Key) = Entry
            ' A target that gets a cover is no longer blank.
            Blanks.Remove(Key)
            Entry.Used = System.Threading.Interlocked.Increment(UsedClock)
            CoversDirty = True

            ' The entry just used has the newest clock, so eviction takes older entries first.
            Evict(Doomed)
        End SyncLock

        DeleteStored(Doomed)
        CoversSaveSoon()

    End Sub

    Private Shared Sub Unwear(Key As String)

        Dim Doomed As New List(Of String)

        SyncLock CoverGate
            Dim Entry As CoverEntry = Nothing
            If ByTarget.TryGetValue(Key, Entry) Then
                ' Detaches a target from the cover it wears; an entry left with no targets is
                ' dropped and its files deleted.
                Entry.Targets.Remove(Key)
                ByTarget.Remove(Key)
                If Entry.Targets.Count = 0 Then Drop(Entry, Doomed)
                CoversDirty = True
            End If
        End SyncLock

        DeleteStored(Doomed)
        ' A save is scheduled only when files were deleted. A plain detach leaves CoversDirty set
        ' for the next save.
        If Doomed.Count > 0 Then CoversSaveSoon()

    End Sub

    ' Forgets an entry; its files are added to Doomed.  Called under CoverGate.
    Private Shared Sub Drop(Entry As CoverEntry, Doomed As List(Of String))

        BySpec.Remove(Entry.Spec)

        For Each Target As String In Entry.Targets.Keys
            Dim Holder As CoverEntry = Nothing
            ' Only targets still pointing at this entry leave ByTarget, so a target already moved
            ' elsewhere keeps its new cover.
            If ByTarget.TryGetValue(Target, Holder) AndAlso Holder Is Entry Then ByTarget.Remove(Target)
        Next

        For Each Kept As Stored In Entry.Files.Values
            Doomed.Add(Kept.Name)
        Next

        CoversDirty = True

    End Sub

    ' Drops the least recently used entries beyond CoversKept.
    Private Shared Sub Evict(Doomed As List(Of String))

        ' Each pass scans all entries for the smallest Used, so 1001 entries against a limit of
        ' 1000 lose the least recently used one.
        Do While BySpec.Count > Math.Max(1, CoversKept)
            Dim Oldest As CoverEntry = Nothing

            For Each Entry As CoverEntry In BySpec.Values
                If Oldest Is Nothing OrElse Entry.Used < Oldest.Used Then Oldest = Entry
            Next

            If Oldest Is Nothing Then Exit Do
            Drop(Oldest, Doomed)
        Loop

    End Sub

    Private Shared Function BlankKnown(Key As String) As Boolean

        SyncLock CoverGate
            Return Blanks.ContainsKey(Key)
        End SyncLock

    End Function

    Private Shared Sub BlankPut(Key As String, Stamp As String)

        Unwear(Key)

        SyncLock CoverGate
            ' The blank table is emptied whole at 4096 keys; a forgotten blank only means the
            ' folder is read once more.
            If Blanks.Count >= 4096 Then Blanks.Clear()
            Blanks(Key) = Stamp
        End SyncLock

    End Sub

    ' The face a file draws of itself.
    Private Shared Function RealFace(Target As IO.FileSystemInfo, Side As Integer, Qualifier As String) As System.Drawing.Image

        Dim FullPath As String = Target.FullName
        Dim Key As String = TargetKey(FullPath)
        ' The quick face is the fallback for every failure and the yardstick that shows whether
        ' the file draws anything of its own.
        Dim Placeholder As System.Drawing.Image = Quick(Target, Side, Qualifier)
        Dim Muted As Boolean = Reach.IsSilent(FullPath)
        Dim Across As Boolean = IsNetwork.Invoke(FullPath)

        ' Same rule as for folders: a kept cover is served unchecked, and only network files are
        ' rechecked later.
        If Muted OrElse Across Then
            Dim FromCover As System.Drawing.Image = CoverServed(Key, Side)
            If FromCover IsNot Nothing Then
                If Not Muted Then RecheckLater(FullPath, Side, False)
                Return FromCover
            End If

            If Muted Then Return Placeholder
        End If

        ' Network files skip the stamp check and are drawn afresh. MakeReal still stamps them when
        ' storing.
        Dim Stamp As String = If(Across, "", RealStamp(Target))
        If Stamp <> "" Then
            Dim Recorded As System.Drawing.Image = CoverServedIf(Key, Stamp, Side)
            If Recorded IsNot Nothing Then Return Recorded
        End If

        Return MakeReal(Target, Key, Stamp, Side, Placeholder)

    End Function

    Private Shared Function MakeReal(Target As IO.FileSystemInfo, Key As String, Stamp As String, Side As Integer,
                                     Placeholder As System.Drawing.Image) As System.Drawing.Image

        ' When FileItem.RealIcon gives nothing, the quick face stands and nothing is kept.
        Dim Drawn As System.Drawing.Bitmap = Owned(FileItem.RealIcon(Target.FullName, Side))
        If Drawn Is Nothing Then Return Placeholder

        ' Nothing of its own: keep nothing.
        If SamePicture(Drawn, Placeholder) Then
            ' A cover kept earlier for this key is detached too, so it is no longer served on
            ' silent or network visits.
            Unwear(Key)
            Return Placeholder
        End If

        ' Network files arrive without a stamp. A file whose stamp cannot be read is shown but not
        ' kept.
        If Stamp = "" Then Stamp = RealStamp(Target)
        If Stamp = "" Then Return Drawn

        Dim Source As IO.FileInfo = Nothing
        Try
            Source = New IO.FileInfo(Target.FullName)
        Catch
            ' Keep faith with the outside world.
        End Try

        ' A target that is not an existing file, such as one deleted meanwhile, is shown but not
        ' kept.
        If Source Is Nothing OrElse Not Source.Exists Then Return Drawn

        ' Each real face is its own non-tiered entry in slot 0, keyed by the file's path, write
        ' time and length.
        Return Keep(Key, Stamp, "real", SpecOf("real", Source), False, 0, Drawn, Side)

    End Function

    Private Shared Function RealStamp(Target As IO.FileSystemInfo) As String

        Try
            Dim Info As New IO.FileInfo(Target.FullName)
            If Not Info.Exists Then Return ""

            ' The parent folder's write time is part of the stamp, so adding, removing or renaming
            ' files beside it makes the face be read again; vCards leave it out. The result reads
            ' "<ticks>|<length>|<parent ticks>".
            Dim Parent As String = If(FenreVel.ContactList.IsVCard(Info.Name), "",
                                      IO.Directory.GetLastWriteTimeUtc(Info.DirectoryName).Ticks.ToString())

            Return Info.LastWriteTimeUtc.Ticks.ToString() & "|" & Info.Length.ToString() & "|" & Parent
        Catch
            ' No stamp means the face can be drawn but is not kept.
            Return ""
        End Try

    End Function

    Private Shared Function SamePicture(One As System.Drawing.Bitmap, Other As System.Drawing.Image) As Boolean

        Try
            Dim Two As System.Drawing.Bitmap = TryCast(Other, System.Drawing.Bitmap)
            ' Only two bitmaps of the same size can match; a placeholder that is not a Bitmap
            ' never does.
            If One Is Nothing OrElse Two Is Nothing Then Return False
            If One.Width <> Two.Width OrElse One.Height <> Two.Height Then Return False

            ' Compared pixel by pixel. Any failure counts as different, so the drawn face is then
            ' kept.
            Dim First As Integer() = Pixels.Read(One)
            Dim Second As Integer() = Pixels.Read(Two)

            For I As Integer = 0 To First.Length - 1
                If First(I) <> Second(I) Then Return False
            Next

            Return True
        Catch
            Return False
        End Try

    End Function

    ' Asks again, in the background, for a face served from what was kept.
    Private Shared Sub RecheckLater(Where As String, Side As Integer, IsFolder As Boolean)

        Dim Key As String = TargetKey(Where)

        SyncLock CoverGate
            ' A key with a recheck already queued or running is not queued again.
            If Rechecking.Contains(Key) Then Return

            Dim Last As Long = 0L
            ' A key queued less than RecheckAfter milliseconds ago is skipped; the table is
            ' emptied whole at 8192 keys.
            If Rechecked.TryGetValue(Key, Last) AndAlso FenreVel.Net48.TickCount64 - Last < RecheckAfter Then Return

            If Rechecked.Count >= 8192 Then Rechecked.Clear()
            Rechecking.Add(Key)
            Rechecked(Key) = FenreVel.Net48.TickCount64
        End SyncLock

        ' The generation is captured now, so a job that runs after a Reset does nothing.
        Dim Gen As Integer = System.Threading.Volatile.Read(Generation)

        Try
            Jobs.Add(Sub()
                         Try
                             ' Rechecking is cleared in Finally, so a failing recheck does not
                             ' block the key for good.
                             If Gen = System.Threading.Volatile.Read(Generation) Then Recheck(Where, Key, Side, IsFolder, Gen)
                         Catch
                             ' Keep faith with the outside world.
                         Finally
                             SyncLock CoverGate
                                 Rechecking.Remove(Key)
                             End SyncLock
                         End Try
                     End Sub)
            Hire()
        Catch
            SyncLock CoverGate
                ' If the job could not be queued, the key is released at once.
                Rechecking.Remove(Key)
            End SyncLock
        End Try

    End Sub

    Private Shared Sub Recheck(Where As String, Key As String, Side As Integer, IsFolder As Boolean, Gen As Integer)

        Dim Found As Reach.Found = Reach.Look(Where)
        ' The place must still be what it was. A folder that became a file, or a path that is
        ' gone, is left alone.
        If IsFolder AndAlso Found <> Reach.Found.AFolder Then Return
        If Not IsFolder AndAlso Found <> Reach.Found.AFile Then Return

        ' Before is the spec the key wore. Stamp is the stamp it was kept at, or the blank's
        ' stamp; Nothing when neither exists, which never equals a real stamp.
        Dim Before As String = ""
        Dim Stamp As String = Nothing

        SyncLock CoverGate
            Dim Entry As CoverEntry = Nothing
            If ByTarget.TryGetValue(Key, Entry) Then
                Before = Entry.Spec

                Dim Aimed As Aim = Nothing
                If Entry.Targets.TryGetValue(Key, Aimed) Then Stamp = Aimed.Stamp
            ElseIf Blanks.ContainsKey(Key) Then
                Stamp = Blanks(Key)
            End If
        End SyncLock

        If IsFolder Then
            Dim Folder As New IO.DirectoryInfo(Where)
            Dim Rel As Relevant = ReadRelevant(Folder)
            ' A folder whose deciding files are unchanged is not resolved again; a Reset meanwhile
            ' also stops the work.
            If Rel Is Nothing OrElse Rel.Stamp = Stamp OrElse Gen <> System.Threading.Volatile.Read(Generation) Then Return

            ' Resolved as a network folder with no qualifier, so the result is kept on disk or
            ' recorded as blank.
            ResolveFolder(Folder, Rel, Key, Side, "", True)
        Else
            Dim Item As New IO.FileInfo(Where)
            Dim Current As String = RealStamp(Item)
            If Current = "" OrElse Current = Stamp OrElse Gen <> System.Threading.Volatile.Read(Generation) Then Return

            ' A Nothing placeholder never matches the drawn face, so any face drawn is kept.
            MakeReal(Item, Key, Current, Side, Nothing)
        End If

        Dim After As String = ""

        SyncLock CoverGate
            Dim Entry As CoverEntry = Nothing
            If ByTarget.TryGetValue(Key, Entry) Then After = Entry.Spec
        End SyncLock

        ' FaceChanged is raised only when the key now wears a different entry, or none where it
        ' wore one.
        If After <> Before Then Announce(Where)

    End Sub

    Private Shared Function JpegEncoder() As System.Drawing.Imaging.ImageCodecInfo

        For Each Codec As System.Drawing.Imaging.ImageCodecInfo In System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
            ' The first installed encoder whose format is JPEG; Nothing when there is none, and
            ' WriteStored then writes PNG.
            If Codec.FormatID = System.Drawing.Imaging.ImageFormat.Jpeg.Guid Then Return Codec
        Next

        Return Nothing

    End Function

    Private Shared Function IsOpaque(Picture As System.Drawing.Bitmap) As Boolean

        For Each Pixel As Integer In Pixels.Read(Picture)
            ' The top byte of each ARGB pixel is alpha, so any value under 255 means some
            ' transparency; for example, 0x80FF0000 has alpha 128.
            If ((Pixel >> 24) And 255) <> 255 Then Return False
        Next

        Return True

    End Function

    ' Writes a face into the covers folder: large opaque ones as JPEG.
    Private Shared Function WriteStored(Picture As System.Drawing.Bitmap, Longer As Integer, Complete As Boolean) As Stored

        Try
            IO.Directory.CreateDirectory(CoversFolder)

            ' Renditions with a longer side under 96, or with any transparency, are stored as PNG,
            ' and larger opaque ones as JPEG.
            Dim Solid As Boolean = Longer >= 96 AndAlso IsOpaque(Picture)
            Dim Codec As System.Drawing.Imaging.ImageCodecInfo = If(Solid, JpegEncoder(), Nothing)
            ' The GUID is written as 32 hex digits with no dashes. A fresh name per write never
            ' overwrites a file another entry may still name.
            Dim Name As String = Guid.NewGuid().ToString("N") & If(Solid AndAlso Codec IsNot Nothing, ".jpg", ".png")

            Using Buffer As New IO.MemoryStream()
                If Name.EndsWith(".jpg", StringComparison.Ordinal) Then
                    Using Settings As New System.Drawing.Imaging.EncoderParameters(1)
                        Settings.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, JpegQuality)
                        Picture.Save(Buffer, Codec, Settings)
                    End Using
                Else
                    Picture.Save(Buffer, System.Drawing.Imaging.ImageFormat.Png)
                End If

                ' Encoded into memory first, so an encoding failure leaves no file behind.
                IO.File.WriteAllBytes(IO.Path.Combine(CoversFolder, Name), Buffer.ToArray())
            End Using

            Return New Stored() With {.Name = Name, .Side = Longer, .Complete = Complete}
        Catch
            ' Any failure gives Nothing, and CoverPut keeps nothing.
            Return Nothing
        End Try

    End Function

    Private Shared Sub DeleteStored(Names As List(Of String))

        For Each Name As String In Names
            Try
                ' Failures are ignored; SweepCovers later deletes files no entry knows of.
                IO.File.Delete(IO.Path.Combine(CoversFolder, Name))
            Catch
                ' Keep faith with the outside world.
            End Try
        Next

    End Sub

    Private Shared Sub LoadCovers(Gen As Integer)

        Dim Loaded As New List(Of CoverEntry)
        Dim Clock As Long = 0L

        Try
            ' The layout is the one SaveCovers writes: magic, version, clock and entry count, then
            ' each entry's spec, rule, tiered flag and last use, its files (slot, name, side,
            ' complete) and its targets (key, stamp, side).
            If IO.File.Exists(CoverIndexFile()) Then
                Using Stream As New IO.FileStream(CoverIndexFile(), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Using Reader As New IO.BinaryReader(Stream)
                        If Reader.ReadInt32() <> CoverMagic Then Throw New IO.InvalidDataException("not a cover index")
                        If Reader.ReadInt32() <> CoverVersion Then Throw New IO.InvalidDataException("another version")

                        Clock = Reader.ReadInt64()

                        Dim Count As Integer = Reader.ReadInt32()
                        ' Counts are bounded (1,000,000 entries, 16 files, 100,000 targets), so a
                        ' damaged file fails quickly instead of reading on.
                        If Count < 0 OrElse Count > 1000000 Then Throw New IO.InvalidDataException("bad count")

                        For I As Integer = 1 To Count
                            Dim Entry As New CoverEntry() With {
                                    .Spec = Reader.ReadString(),
                                    .Rule = Reader.ReadString(),
                                    .Tiered = Reader.ReadBoolean(),
                                    .Used = Reader.ReadInt64()}

                            Dim FileCount As Integer = Reader.ReadInt32()
                            If FileCount < 0 OrElse FileCount > 16 Then Throw New IO.InvalidDataException("bad files")

                            For Each Unused As Integer In Enumerable.Range(1, FileCount)
                                Dim Slot As Integer = Reader.ReadInt32()
                                Entry.Files(Slot) = New Stored() With {
                                        .Name = Reader.ReadString(),
                                        .Side = Reader.ReadInt32(),
                                        .Complete = Reader.ReadBoolean()}
                            Next

                            Dim TargetCount As Integer = Reader.ReadInt32()
                            If TargetCount < 0 OrElse TargetCount > 100000 Then Throw New IO.InvalidDataException("bad targets")

                            For Each Unused As Integer In Enumerable.Range(1, TargetCount)
                                Dim Target As String = Reader.ReadString()
                                Entry.Targets(Target) = New Aim() With {
                                        .Stamp = Reader.ReadString(),
                                        .Side = Reader.ReadInt32()}
                            Next

                            Loaded.Add(Entry)
                        Next
                    End Using
                End Using
            End If
        Catch
            ' Any error discards the whole index; memory keeps only what was learned since the
            ' start.
            Loaded.Clear()
        End Try

        If Gen <> Generation Then Return

        Dim Doomed As New List(Of String)

        SyncLock CoverGate
            ' Checked again under the lock because a Reset can come between reading and merging.
            If Gen <> Generation Then Return

            ' The clock only moves forward, so entries used since the start stay newer than loaded
            ' ones.
            UsedClock = Math.Max(UsedClock, Clock)

            ' What was learned since the start wins over what was kept.
            For Each Entry As CoverEntry In Loaded
                ' A loaded entry is added only if its spec is new and some target remains after
                ' dropping targets already held. Files of skipped entries are left for
                ' SweepCovers.
                If Not BySpec.ContainsKey(Entry.Spec) Then
                    For Each Target As String In Entry.Targets.Keys.ToList()
                        If ByTarget.ContainsKey(Target) Then Entry.Targets.Remove(Target)
                    Next

                    If Entry.Targets.Count <> 0 Then
                        BySpec(Entry.Spec) = Entry
                        For Each Target As String In Entry.Targets.Keys
                            ByTarget(Target) = Entry
                        Next
                    End If
                End If
            Next

            Evict(Doomed)
            ' Marking the generation loaded only now lets SaveCovers write the merged table.
            CoverLoadedGen = Gen
        End SyncLock

        DeleteStored(Doomed)
        ' The sweep runs after the merge, so the files of loaded entries count as known.
        SweepCovers(Gen)

    End Sub

    ' Deletes files in the covers folder that no entry knows of.
    Private Shared Sub SweepCovers(Gen As Integer)

        Try
            If Not IO.Directory.Exists(CoversFolder) Then Return

            Dim Known As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            SyncLock CoverGate
                For Each Entry As CoverEntry In BySpec.Values
                    For Each Kept As Stored In Entry.Files.Values
                        Known.Add(Kept.Name)
                    Next
                Next
            End SyncLock

            For Each Found As String In IO.Directory.EnumerateFiles(CoversFolder)
                ' Stops as soon as a Reset happens.
                If Gen <> Generation Then Return

                ' Files written within the last minute are spared. CoverPut writes a file before
                ' registering it under CoverGate, so a fresh file may not be in Known yet.
                If Not Known.Contains(IO.Path.GetFileName(Found)) AndAlso
                        Not (DateTime.UtcNow - IO.File.GetLastWriteTimeUtc(Found) < TimeSpan.FromMinutes(1)) Then
                    Try
                        IO.File.Delete(Found)
                    Catch
                        ' Keep faith with the outside world.
                    End Try
                End If
            Next
        Catch
            ' Keep faith with the outside world.
        End Try

    End Sub

    Private Shared Sub SaveCovers(Gen As Integer)

        Dim Copy As List(Of CoverEntry)
        Dim Clock As Long

        SyncLock CoverGate
            ' Nothing is saved for a stale generation, before this generation's index was merged,
            ' or when nothing has changed.
            If Gen <> Generation OrElse CoverLoadedGen <> Gen OrElse Not CoversDirty Then Return

            ' Entries are copied deep under the lock, so the file can be written without the lock
            ' while other threads change the originals.
            Copy = New List(Of CoverEntry)
            For Each Entry As CoverEntry In BySpec.Values
                Dim Twin As New CoverEntry() With {.Spec = Entry.Spec, .Rule = Entry.Rule, .Tiered = Entry.Tiered, .Used = Entry.Used}

                For Each Pair As KeyValuePair(Of Integer, Stored) In Entry.Files
                    Twin.Files(Pair.Key) = New Stored() With {.Name = Pair.Value.Name, .Side = Pair.Value.Side, .Complete = Pair.Value.Complete}
                Next

                For Each Pair As KeyValuePair(Of String, Aim) In Entry.Targets
                    Twin.Targets(Pair.Key) = New Aim() With {.Stamp = Pair.Value.Stamp, .Side = Pair.Value.Side}
                Next

                Copy.Add(Twin)
            Next

            Clock = UsedClock
            CoversDirty = False
        End SyncLock

        Try
            IO.Directory.CreateDirectory(Home)

            Dim IndexFile As String = CoverIndexFile()
            ' Written to a ".writing" file and then moved over the index, so the index is replaced
            ' only once the new file is complete.
            Dim Writing As String = IndexFile & ".writing"

            Using Stream As New IO.FileStream(Writing, IO.FileMode.Create, IO.FileAccess.Write)
                Using Writer As New IO.BinaryWriter(Stream)
                    Writer.Write(CoverMagic)
                    Writer.Write(CoverVersion)
                    Writer.Write(Clock)
                    Writer.Write(Copy.Count)

                    For Each Entry As CoverEntry In Copy
                        Writer.Write(Entry.Spec)
                        Writer.Write(Entry.Rule)
                        Writer.Write(Entry.Tiered)
                        Writer.Write(Entry.Used)

                        Writer.Write(Entry.Files.Count)
                        For Each Pair As KeyValuePair(Of Integer, Stored) In Entry.Files
                            Writer.Write(Pair.Key)
                            Writer.Write(Pair.Value.Name)
                            Writer.Write(Pair.Value.Side)
                            Writer.Write(Pair.Value.Complete)
                        Next

                        Writer.Write(Entry.Targets.Count)
                        For Each Pair As KeyValuePair(Of String, Aim) In Entry.Targets
                            Writer.Write(Pair.Key)
                            Writer.Write(Pair.Value.Stamp)
                            Writer.Write(Pair.Value.Side)
                        Next
                    Next
                End Using
            End Using

            FenreVel.Net48.MoveFile(Writing, IndexFile, True)
        Catch
            SyncLock CoverGate
                ' A failed write marks the table dirty again, so a later save tries once more.
                CoversDirty = True
            End SyncLock
        End Try

    End Sub

    Private Shared Sub CoversSaveSoon()

        Try
            ' Each call re-arms the timer for 3 seconds, so a stream of changes ends in one save 3
            ' seconds after the last.
            CoverSaver.Change(3000, -1)
        Catch
            ' Keep faith with the outside world.
        End Try

    End Sub

#End Region

#Region "Catalogue Types"

    ' One face of our own, drawn on demand and kept per size for the current
    ' Version.
    Private NotInheritable Class DmFace

        Private ReadOnly Maker As Func(Of Integer, System.Drawing.Image)
        Public ReadOnly PerFile As Boolean

        ''' <summary>
        ''' Pictures per size, valid only while Built equals Version.
        ''' </summary>
        Private ReadOnly Kept As New Dictionary(Of Integer, System.Drawing.Image)
        Private Built As Integer = -1

        Public Sub New(NewMaker As Func(Of Integer, System.Drawing.Image), NewPerFile As Boolean)

            Maker = NewMaker
            PerFile = NewPerFile

        End Sub

        Public ReadOnly Property HasMaker() As Boolean
            Get
                Return Maker IsNot Nothing
            End Get
        End Property

        Public Function Picture(Side As Integer) As System.Drawing.Image

            If Maker Is Nothing Then Return Nothing

            ' Version is read once before drawing, so a change during the draw is noticed below.
            Dim Now As Integer = Version()
            SyncLock Kept
                If Built <> Now Then
                    Kept.Clear()
                    Built = Now
                End If

                Dim Known As System.Drawing.Image = Nothing
                If Kept.TryGetValue(Side, Known) Then Return Known
            End SyncLock

            Dim Fresh As System.Drawing.Image = Nothing
            Try
                ' The maker runs outside the lock, so a slow draw does not block other sizes of
                ' this face. An exception counts as Nothing.
                Fresh = Maker(Side)
            Catch
                Fresh = Nothing
            End Try

            SyncLock Kept
                ' The appearance changed meanwhile: do not keep it.
                If Built <> Now Then Return Fresh

                ' A picture stored by another thread meanwhile wins, so every caller gets the same
                ' instance.
                Dim Already As System.Drawing.Image = Nothing
                If Kept.TryGetValue(Side, Already) Then Return Already

                ' Nothing is cached too, so a face that cannot draw at a size is not asked again
                ' until Version changes.
                Kept(Side) = Fresh
                Return Fresh
            End SyncLock

        End Function

        Public Sub Forget()

            SyncLock Kept
                Kept.Clear()
                ' -1 matches no Version, so the next Picture call starts from empty.
                Built = -1
            End SyncLock

        End Sub

    End Class

    ' The faces learned for one extension or kind: a plain one, and one per
    ' qualifier.
    Private NotInheritable Class DmEntry

        ''' <summary>
        ''' Nothing when only qualified faces were taught.
        ''' </summary>
        Public Plain As DmFace
        ''' <summary>
        ''' Keys are trimmed qualifiers, matched case-insensitively.
        ''' </summary>
        Public ReadOnly Qualified As New Dictionary(Of String, DmFace)(StringComparer.OrdinalIgnoreCase)

    End Class

    ' The files of a folder that decide its face.
    Private NotInheritable Class Relevant

        ''' <summary>
        ''' Keys are the fixed names as probed, and "cover.jpg" style names for pictures.
        ''' </summary>
        Public ReadOnly Files As New Dictionary(Of String, IO.FileInfo)(StringComparer.OrdinalIgnoreCase)
        Public Stamp As String = ""

        Public Function Find(Name As String) As System.IO.FileInfo

            Dim Made As System.IO.FileInfo = Nothing
            Files.TryGetValue(Name, Made)

            Return Made

        End Function

        Public Function Picture(BaseName As String) As System.IO.FileInfo

            ' The first extension in PictureTypes order wins.
            For Each Ext As String In PictureTypes
                Dim Made As System.IO.FileInfo = Find(BaseName & Ext)
                If Made IsNot Nothing Then Return Made
            Next

            Return Nothing

        End Function

    End Class

#End Region

#Region "Cover Types"

    ' One place a kept face is worn by, with the stamp it was made at.
    Private NotInheritable Class Aim

        ''' <summary>
        ''' The stamp of the deciding files when this target got the cover, compared by
        ''' CoverServedIf and Recheck.
        ''' </summary>
        Public Stamp As String = ""
        Public Side As Integer = 32

    End Class

    ' One file in the covers folder.
    Private NotInheritable Class Stored

        Public Name As String = ""
        ''' <summary>
        ''' The rendition's longer side; when Complete is False, it serves no larger size.
        ''' </summary>
        Public Side As Integer = 0
        Public Complete As Boolean = False

    End Class

    ' One kept face, by its source, with its files per size and the places
    ' that wear it.
    Private NotInheritable Class CoverEntry

        ''' <summary>
        ''' Spec is the key in BySpec; Rule is one of "dmini", "ini", "cover", "folder" or "real".
        ''' </summary>
        Public Spec As String = ""
        Public Rule As String = ""
        Public Tiered As Boolean = False
        ''' <summary>
        ''' The UsedClock value at last use; Evict drops the smallest first.
        ''' </summary>
        Public Used As Long = 0

        ''' <summary>
        ''' Keyed by slot: the tier sizes for tiered entries, 0 otherwise.
        ''' </summary>
        Public ReadOnly Files As New Dictionary(Of Integer, Stored)
        ''' <summary>
        ''' Target keys as made by TargetKey; each also has a ByTarget entry pointing back here.
        ''' </summary>
        Public ReadOnly Targets As New Dictionary(Of String, Aim)(StringComparer.Ordinal)

    End Class

    ' One decoded picture in memory.
    Private NotInheritable Class DecodedItem

        ''' <summary>
        ''' The key is kept on the item so eviction can remove the map entry as well.
        ''' </summary>
        Public Key As String = ""
        Public Picture As System.Drawing.Image

    End Class

#End Region

End Class
