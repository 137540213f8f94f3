' Wraps a file, folder, shortcut or made-up shell place, and supplies the title, kind, pictures
' and launch behaviour that a desktop tile shows for it. The constructors funnel into InitFolder
' or InitFile. These set the flags, keep the FileSystemInfo in _Info, resolve a shortcut's target
' into _Target, and assign Title and Image, each of which raises its change event. An item built
' from a display name and shell path has no _Info, and that absence is what marks it as a shell
' item everywhere else. Shared helpers build pictures from shell calls, document describers and a
' per-extension icon cache, trying custom faces and shortcut overlays before the shell's own icon.
' Run starts the item through the shell and keeps the process so that Terminate can later ask it
' to close.
Imports System.IO
Imports FenreVel
Imports IWshRuntimeLibrary
Imports System.Runtime.InteropServices
Partial Public Class FileItem
    ''' <summary>
    ''' Raised by the Title setter on every assignment, even when the new title equals the old one.
    ''' </summary>
    Public Event OnTitleChanged()
    ''' <summary>
    ''' Raised by the Image setter, and by UpgradeIcons when a new small picture arrives.
    ''' </summary>
    Public Event OnImageChanged()
    Private _Title As String
    Private _Image As Image
    ''' <summary>
    ''' A shell item has IsFolder, IsFile and IsShortcut all False; a shortcut has both IsFile and
    ''' IsShortcut True.
    ''' </summary>
    Public IsFolder As Boolean
    Public IsFile As Boolean
    Public IsShortcut As Boolean
    ''' <summary>
    ''' Nothing only for items made by the manual constructor, which is exactly what IsShellItem
    ''' tests.
    ''' </summary>
    Private _Info As FileSystemInfo = Nothing
    ''' <summary>
    ''' Set only for shortcuts; a shortcut whose _Target is Nothing counts as broken.
    ''' </summary>
    Private _Target As FileSystemInfo = Nothing
    ''' <summary>
    ''' Read only when the item is a shell item, as its path and as the argument handed to explorer.
    ''' </summary>
    Private _ShellPath As String = ""
    ''' <summary>
    ''' The process from the last Run, which Terminate reads; it stays Nothing until Run succeeds.
    ''' </summary>
    Private MyProcess As Process
    Public Sub New(AnyOldFolder As DirectoryInfo)
        InitFolder(AnyOldFolder)
    End Sub
    Public Sub New(AnyOldFile As FileInfo)
        InitFile(AnyOldFile)
    End Sub
    ''' <summary>
    ''' The argument must really be the DirectoryInfo or FileInfo that its Directory attribute
    ''' implies, or DirectCast throws.
    ''' </summary>
    Public Sub New(AnyOldWhatever As FileSystemInfo)
        If AnyOldWhatever.Attributes.HasFlag(FileAttributes.Directory) Then
            InitFolder(DirectCast(AnyOldWhatever, DirectoryInfo))
            Return
        End If
        InitFile(DirectCast(AnyOldWhatever, FileInfo))
    End Sub
    Public Sub New(AnyOldPath As String)
        ' Reach.Look sorts the path into a file, a folder or an unreachable one, and the two
        ' failure cases throw different messages so the caller can tell an offline computer from a
        ' bad name.
        Select Case Reach.Look(AnyOldPath)
            Case Reach.Found.AFolder
                InitFolder(New IO.DirectoryInfo(AnyOldPath))
                Return
            Case Reach.Found.AFile
                InitFile(New IO.FileInfo(AnyOldPath))
                Return
            Case Reach.Found.Unreachable
                Throw New ArgumentException(AnyOldPath & " cannot be reached just now: the computer it is on is not answering.")
            Case Else
                Throw New ArgumentException(AnyOldPath & " does not exist or is not a valid file or folder name.")
        End Select
    End Sub
    'Constructing a FileItem entirely manually - for creating a fictional item such as a link ...
    Public Sub New(DisplayName As String, ShellPath As String, Picture As Image, Optional Describes As String = "", Optional Little As Image = Nothing)
        ' With all flags False and _Info left Nothing, this item is a shell item, so ItemPath,
        ' IconPath and FullName all return the shell path.
        IsFile = False
        IsFolder = False
        IsShortcut = False
        _ShellPath = If(ShellPath, "")
        ' Set before Image, so handlers of the OnImageChanged raised by Image see the intended
        ' small picture; without it, SmallImage falls back to the large one.
        _SmallImage = Little
        Title = DisplayName
        Image = Picture
        KindName = If(Describes, "")
    End Sub
    Public Event OnFullnessChanged()
    Private _Fullness As DiskSpace
    Public Property Fullness As DiskSpace
        Get
            Return _Fullness
        End Get
        Set(value As DiskSpace)
            ' Only Total and Free are compared, so assigning a DiskSpace with the same two figures
            ' raises no event.
            If _Fullness.Total <> value.Total OrElse _Fullness.Free <> value.Free Then
                _Fullness = value
                RaiseEvent OnFullnessChanged()
            End If
        End Set
    End Property
    Public Event OnProgressChanged()
    Private _DownloadProgress As TileProgress
    Public Property DownloadProgress As TileProgress
        Get
            Return _DownloadProgress
        End Get
        Set(value As TileProgress)
            ' Uses Equals, so reassigning an equal progress value raises nothing.
            If Not _DownloadProgress.Equals(value) Then
                _DownloadProgress = value
                RaiseEvent OnProgressChanged()
            End If
        End Set
    End Property
    Private _LeavesRoomForFullness As Boolean = False
    Public Property LeavesRoomForFullness As Boolean
        Get
            Return _LeavesRoomForFullness
        End Get
        Set(value As Boolean)
            ' Stored only; unlike the neighbouring properties, no event is raised.
            _LeavesRoomForFullness = value
        End Set
    End Property
    Private _KindName As String = ""
    Public Property KindName As String
        Get
            Return _KindName
        End Get
        Set(value As String)
            _KindName = value
        End Set
    End Property
    Private _SmallImage As Image
    Private Sub InitFolder(AnyOldFolder As DirectoryInfo)
        IsFile = False
        IsFolder = True
        IsShortcut = False
        _Info = AnyOldFolder
        ' A drive root takes the shell's display name through DriveTitle; any other folder uses
        ' its own name.
        Title = If(Volumes.IsDrive(_Info.FullName), DriveTitle(_Info.FullName), _Info.Name)
        Image = LoadKindIcon("", True)
    End Sub
    Private Sub InitFile(AnyOldFile As FileInfo)
        IsFile = True
        IsFolder = False
        ' IsShortcut must be set before Standing and Points run on the picture line, since both
        ' read it.
        IsShortcut = Shortcuts.IsShortcut(AnyOldFile.FullName)
        _Info = AnyOldFile
        If IsShortcut Then
            ' _Info is assigned first because ResolveShortcut reads it; a Nothing result leaves
            ' the item broken.
            _Target = ResolveShortcut()
        End If
        Title = If(IsShortcut, SuperFiles.BaseName(AnyOldFile), AnyOldFile.Name)
        ' A describer's 32-pixel badge wins. Otherwise the cached kind icon is used, for the
        ' extension the item stands for, and drawn as a folder when a shortcut points at a folder.
        Image = If(Badged(AnyOldFile.FullName, 32), LoadKindIcon(Standing(AnyOldFile), Points()))
    End Sub
    ''' <summary>
    ''' Returns Nothing for an empty path, a shortcut, a kind with no describer, or any exception,
    ''' so callers can fall back with If().
    ''' </summary>
    Public Shared Function Badged(FullPath As String, Side As Integer) As Image
        Try
            If String.IsNullOrEmpty(FullPath) OrElse Shortcuts.IsShortcut(FullPath) Then Return Nothing
            Dim Kind As FileKind = FenreVel.FileKinds.KindOf(FullPath, False)
            Dim D As Document_Base = Document_Type_Registry.DescriberFor(FullPath, Kind)
            If D Is Nothing Then Return Nothing
            Return D.Badge(Side)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Function Standing(AnyOldFile As FileInfo) As String
        'The extension the item stands for: a Shortcut stands for what it points at, not for ".lnk".
        If Not IsShortcut OrElse _Target Is Nothing Then Return AnyOldFile.Extension
        ' A folder target yields an empty extension; Points then passes True, so the folder icon
        ' is used. For example, a shortcut to a PDF yields ".pdf", while a broken one yields
        ' ".lnk".
        If TypeOf _Target Is DirectoryInfo Then Return ""
        Return Path.GetExtension(_Target.FullName)
    End Function
    Private Function Points() As Boolean
        ' True only for a shortcut whose target resolved to a folder.
        Return IsShortcut AndAlso TypeOf _Target Is DirectoryInfo
    End Function
    Public ReadOnly Property IsShellItem As Boolean
        Get
            Return _Info Is Nothing
        End Get
    End Property
    Public ReadOnly Property Kind As FenreVel.FileKind
        Get
            If IsShellItem OrElse IsBroken Then Return FenreVel.FileKind.Unknown
            ' AndAlso binds tighter than OrElse, so this reads IsFolder OrElse (IsShortcut AndAlso
            ' target is a folder); the kind is judged from FullName, which is the target for a
            ' live shortcut.
            Return FenreVel.FileKinds.KindOf(FullName, IsFolder OrElse IsShortcut AndAlso TypeOf _Target Is DirectoryInfo)
        End Get
    End Property
    Public ReadOnly Property IsBroken As Boolean
        Get
            ' Plain files, folders and shell items are never broken; only a shortcut whose target
            ' could not be resolved is.
            Return IsShortcut AndAlso _Target Is Nothing
        End Get
    End Property
    Public ReadOnly Property ItemPath As String
        Get
            'where the item lives itself: for a shortcut, the shortcut's own spot (not what it points at)
            If IsShellItem Then Return _ShellPath
            Return _Info.FullName
        End Get
    End Property
    Public ReadOnly Property IconPath As String
        Get
            If IsShellItem Then Return _ShellPath
            If _Info Is Nothing Then Return ""
            Return _Info.FullName
        End Get
    End Property
    Public ReadOnly Property FullName As String
        Get
            'what the item actually refers to: a shortcut resolves to its target
            If IsShellItem Then Return _ShellPath
            If IsShortcut AndAlso _Target IsNot Nothing Then Return _Target.FullName
            Return _Info.FullName
        End Get
    End Property
    ''' <summary>
    ''' Only _Info, _Target and Title change here; the flags and Image keep their earlier values. A
    ''' path that is neither an existing folder nor an existing file leaves the item untouched.
    ''' </summary>
    Public Sub Relocate(NewPath As String)
        If IsShellItem OrElse String.IsNullOrWhiteSpace(NewPath) Then Return
        Try
            If Directory.Exists(NewPath) Then
                _Info = New DirectoryInfo(NewPath)
                Title = If(Volumes.IsDrive(_Info.FullName), DriveTitle(_Info.FullName), _Info.Name)
            ElseIf File.Exists(NewPath) Then
                Dim NewFile As New FileInfo(NewPath)
                _Info = NewFile
                ' The target is resolved again only for an item that was already a shortcut.
                If IsShortcut Then _Target = ResolveShortcut()
                Title = If(IsShortcut, SuperFiles.BaseName(NewFile), NewFile.Name)
            End If
        Catch ex As Exception
            'the new spot could not be read; the item keeps pointing at its old one
        End Try
    End Sub
    'A broken shortcut looks up its target again
    Public Sub Mend()
        Try
            ' Relocating to its own path re-runs ResolveShortcut, so a target that has since
            ' reappeared is picked up again.
            If IsBroken Then Relocate(ItemPath)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Two routes. Paths that Reference.Names accepts go through Reference.Resolve, and every other
    ''' path is read as a Windows Script Host shortcut. Either route returns Nothing when the
    ''' shortcut file is gone, its target is empty, unreachable or missing, or anything throws.
    ''' </summary>
    Public Function ResolveShortcut() As FileSystemInfo
        If Not _Info.Exists Then Return Nothing
        If Reference.Names(_Info.FullName) Then
            Try
                Dim Target As String = Reference.Resolve(_Info.FullName, False, False, Nothing).Path
                ' An empty target maps straight to Nothing_, so Reach.Look is never asked about an
                ' empty string.
                Select Case If(Target = "", Reach.Found.Nothing_, Reach.Look(Target))
                    Case Reach.Found.AFile : Return New FileInfo(Target)
                    Case Reach.Found.AFolder : Return New DirectoryInfo(Target)
                End Select
            Catch ex As Exception
            End Try
            ' When Reference claims the path, a failed resolve ends here and the WshShell route is
            ' not tried.
            Return Nothing
        End If
        Try
            Dim TargetInfo As New WshShell()
            ' CreateShortcut on an existing .lnk loads its stored properties; because Save is
            ' never called, nothing is written back.
            Dim Shortcut As WshShortcut = CType(TargetInfo.CreateShortcut(_Info.FullName), WshShortcut)
            Dim TargetPath As String = Shortcut.TargetPath
            If String.IsNullOrEmpty(TargetPath) Then Return Nothing
            Select Case Reach.Look(TargetPath)
                Case Reach.Found.AFile : Return New FileInfo(TargetPath)
                Case Reach.Found.AFolder : Return New DirectoryInfo(TargetPath)
            End Select
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
            RaiseEvent OnTitleChanged()
        End Set
    End Property
    ''' <summary>
    ''' Passing both images raises OnImageChanged twice: once through the Image setter and once for
    ''' the small one.
    ''' </summary>
    Public Sub UpgradeIcons(Large As Image, Small As Image)
        If Large IsNot Nothing Then Image = Large
        If Small IsNot Nothing Then
            _SmallImage = Small
            RaiseEvent OnImageChanged()
        End If
    End Sub
    Public ReadOnly Property SmallImage As Image
        Get
            ' A shell item with no small picture reuses its large Image.
            If IsShellItem Then Return If(_SmallImage, Image)
            If _SmallImage Is Nothing Then
                Dim AsFile As FileInfo = TryCast(_Info, FileInfo)
                ' Computed once and kept. Folders take the folder icon; files take the icon for
                ' what they stand for, which for a shortcut is its target.
                _SmallImage = If(AsFile Is Nothing, LoadKindIcon(_Info.Extension, IsFolder, True), LoadKindIcon(Standing(AsFile), IsFolder OrElse Points(), True))
            End If
            Return _SmallImage
        End Get
    End Property
    Public Property Image As Image
        Get
            Return _Image
        End Get
        Set(value As Image)
            _Image = value
            RaiseEvent OnImageChanged()
        End Set
    End Property
    'A kind's icon is read once, then kept.
    Private Shared ReadOnly KindIcons As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The key ignores case. For example, (".PDF", False, True) gives ".PDF|small" and hits an
    ''' earlier ".pdf|small", while every folder shares ":folder|large" or ":folder|small". Returned
    ''' images are shared across callers.
    ''' </summary>
    Public Shared Function LoadKindIcon(Extension As String, ForFolder As Boolean, Optional Small As Boolean = False) As Image
        Dim Key As String = If(ForFolder, ":folder", If(Extension, "")) & If(Small, "|small", "|large")
        SyncLock KindIcons
            Dim Cached As Image = Nothing
            If KindIcons.TryGetValue(Key, Cached) Then Return Cached
        End SyncLock
        ' The fetch runs outside the lock so a slow shell call does not block other lookups; two
        ' threads may fetch the same key at once.
        Dim Icon As Image = FetchKindIcon(Extension, ForFolder, Small)
        SyncLock KindIcons
            Dim Already As Image = Nothing
            ' Whichever thread stored first wins, so every caller gets the same Image for a key.
            If KindIcons.TryGetValue(Key, Already) Then Return Already
            KindIcons(Key) = Icon
        End SyncLock
        Return Icon
    End Function
    'A generic stand-in for a kind of file, by size: small from the icon set, large from the kind's face.
    Public Shared Function KindPicture(Extension As String, ForFolder As Boolean, Side As Integer) As Image
        ' Side up to 16 gets the small icon and up to 32 the large one; for example, Side 48 tries
        ' DocumentFaces and falls back to the 32-pixel icon.
        If Side <= 32 Then Return LoadKindIcon(Extension, ForFolder, Side <= 16)
        Dim Face As Image = Nothing
        Try
            Face = DocumentFaces.KindFace(Extension, ForFolder, Side)
        Catch ex As Exception
        End Try
        Return If(Face, LoadKindIcon(Extension, ForFolder, False))
    End Function
    'What a thing shows when left to itself. A shortcut shows what it points at.
    Public Shared Function RealIcon(Path As String, Optional Small As Boolean = False) As Image
        ' Small maps to 16 pixels, otherwise 32.
        Return RealIcon(Path, If(Small, 16, 32))
    End Function
    Public Shared Function RealIcon(Path As String, Side As Integer) As Image
        ' The stages run in order: a shortcut's folder face, a shortcut's arrowed face, a
        ' cloud-only path, a folder document face, a describer thumbnail, and finally
        ' ShellPicture. Each stage swallows its own errors and falls through.
        Dim Behind As Image = FolderBehind(Path, Side)
        If Behind IsNot Nothing Then Return Behind
        Dim Laid As Image = LinkFace(Path, Side)
        If Laid IsNot Nothing Then Return Laid
        'A spot that lives wholly in the cloud is seen for what it really is, not invented from a face, a mosaic or a stock icon.
        Try
            If Not String.IsNullOrEmpty(Path) AndAlso Not Shortcuts.IsShortcut(Path) AndAlso FrameStack.IsCloudOnly(Path) AndAlso Not Directory.Exists(Path) Then Return ShellPicture(Path, Side, True)
        Catch ex As Exception
        End Try
        'A document that draws its own picture shows that.
        Try
            ' Exit Try skips straight to ShellPicture for empty paths and for shortcuts the
            ' earlier stages did not handle.
            If String.IsNullOrEmpty(Path) OrElse Shortcuts.IsShortcut(Path) Then Exit Try
            Dim Kind As FileKind = FenreVel.FileKinds.KindOf(Path, Directory.Exists(Path))
            ' InFaces keeps a nested RealIcon call on the same thread from entering this branch
            ' again while a face is being built; Finally clears it even when GetIcon throws.
            If Kind = FenreVel.FileKind.Folder AndAlso Not InFaces AndAlso Document_Type_Registry.ClaimedBy(Path) Is Nothing Then
                InFaces = True
                Try
                    Dim Face As Image = DocumentFaces.GetIcon(New DirectoryInfo(Path), Side, "")
                    ' Copied, so the caller owns a bitmap independent of whatever GetIcon
                    ' returned.
                    If Face IsNot Nothing Then Return New Bitmap(Face)
                Finally
                    InFaces = False
                End Try
            End If
            Dim AdHoc As Document_Base = Document_Type_Registry.DescriberFor(Path, Kind)
            If AdHoc IsNot Nothing Then
                Dim Made As Image = AdHoc.Thumbnail(Path, Side, True)
                If Made IsNot Nothing Then Return Made
            End If
        Catch ex As Exception
        End Try
        Return ShellPicture(Path, Side, True)
    End Function
    'A shortcut announces that it is a shortcut: the picture it points at, the shortcut arrow added on.
    Private Shared Function LinkFace(Path As String, Side As Integer) As Image
        Try
            If Not Shortcuts.IsShortcut(Path) Then Return Nothing
            Dim Laid As Image = Nothing
            Dim Spec As String = Shortcuts.IconSpecOf(Path)
            ' An icon spec the shortcut names is used first, unless Reach.IsSilent rules it out.
            If Spec <> "" AndAlso Not Reach.IsSilent(Spec) Then Laid = FolderIcons.Pictured(Spec, Side)
            If Laid Is Nothing Then
                Dim Target As String = Shortcuts.TargetOf(Path)
                ' With no usable spec, the target must pass Reach.FileExists, or the shortcut gets
                ' no face here.
                If Target = "" OrElse Not Reach.FileExists(Target) Then Return Nothing
                'A website shortcut shows the address's own icon.
                If Target.EndsWith(".url", StringComparison.OrdinalIgnoreCase) Then Laid = WebFace(Target, Side)
                If Laid Is Nothing Then Laid = ShellPicture(Target, Side, True)
            End If
            If Laid Is Nothing Then Return Nothing
            ' Every face produced here gets the arrow, whether it came from the spec, a web face
            ' or the shell.
            Return Arrowed(Laid, Side)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    'A website shortcut shows its website's icon.
    Private Shared Function WebFace(Web As String, Side As Integer) As Image
        Try
            Dim D As Document_Base = Document_Type_Registry.DescriberFor(Web, FenreVel.FileKinds.KindOf(Web, False))
            ' The describer's thumbnail is copied on the next line, so the caller gets its own
            ' bitmap.
            Dim Laid As Image = If(D Is Nothing, Nothing, D.Thumbnail(Web, Side, False))
            If Laid Is Nothing Then Return Nothing
            Return New Bitmap(Laid)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    'A copy of the picture with the system's shortcut arrow drawn into its corner.
    Private Shared Function Arrowed(Picture As Image, Side As Integer) As Image
        Try
            Dim Arrow As Image = LinkArrow()
            If Arrow Is Nothing Then Return Picture
            Dim Face As New Bitmap(Picture.Width, Picture.Height, Imaging.PixelFormat.Format32bppArgb)
            Using G As Graphics = Graphics.FromImage(Face)
                G.Clear(Color.Transparent)
                G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                G.DrawImage(Picture, 0, 0, Picture.Width, Picture.Height)
                ' The arrow is a third of the picture's height, capped at the arrow's own width
                ' and never under 10. For example, a 32-pixel picture with a 32-pixel arrow gets
                ' min(32, 10) = 10, while a 96-pixel picture gets 32. It is drawn in the
                ' bottom-left corner.
                Dim At As Integer = Math.Max(10, Math.Min(Arrow.Width, Picture.Height \ 3))
                G.DrawImage(Arrow, 0, Picture.Height - At, At, At)
            End Using
            Return Face
        Catch ex As Exception
            ' On failure, or with no arrow, the picture comes back as it was instead of a copy.
            Return Picture
        End Try
    End Function
    Private Shared Arrow_ As Image = Nothing
    ''' <summary>
    ''' Set before the first lookup, so a failed lookup is never retried and Arrow_ stays Nothing.
    ''' </summary>
    Private Shared ArrowAsked As Boolean = False
    Private Shared ReadOnly ArrowLock As New Object
    ''' <summary>
    ''' Friend and assignable, so code in the same assembly can change how Run starts a process.
    ''' </summary>
    Friend Shared Starting As Func(Of ProcessStartInfo, Process) = Function(Info As ProcessStartInfo) Process.Start(Info)
    <ThreadStatic>
    Private Shared InFaces As Boolean
    Private Const SIID_LINK As UInteger = 159
    Private Const SHGSI_ICON As UInteger = &H100
    Private Const SHGSI_LARGEICON As UInteger = 0
    Private Const LauncherPatience As Integer = 25000
    Private Const SHGFI_ICON As UInteger = &H100
    Private Const SHGFI_LARGEICON As UInteger = 0
    Private Const SHGFI_SMALLICON As UInteger = 1
    Private Const SHGFI_DISPLAYNAME As UInteger = &H200
    Private Const SHGFI_USEFILEATTRIBUTES As UInteger = &H10
    Private Const FILE_ATTRIBUTE_DIRECTORY As UInteger = &H10
    Private Const FILE_ATTRIBUTE_NORMAL As UInteger = &H80
    <DllImport("shell32.dll", EntryPoint:="SHGetStockIconInfo", CharSet:=CharSet.Unicode)>
    Private Shared Function SHGetStockIconInfo(siid As UInteger, uFlags As UInteger, ByRef psii As SHSTOCKICONINFO) As Integer
    End Function
    <DllImport("shell32.dll", EntryPoint:="SHGetFileInfo", CharSet:=CharSet.Unicode)>
    Private Shared Function SHGetFileInfo(pszPath As String, dwFileAttributes As UInteger, ByRef psfi As SHFILEINFO, cbFileInfo As UInteger, uFlags As UInteger) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="DestroyIcon", SetLastError:=True)>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' The layout must match the native SHFILEINFO, with a 260-character display name and an
    ''' 80-character type name, or SHGetFileInfo writes past the fields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
        Public szTypeName As String
    End Structure
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHSTOCKICONINFO
        ''' <summary>
        ''' Must hold the structure's size before SHGetStockIconInfo is called; LinkArrow fills it
        ''' in.
        ''' </summary>
        Public cbSize As UInteger
        Public hIcon As IntPtr
        Public iSysImageIndex As Integer
        Public iIcon As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szPath As String
    End Structure
    Private Shared Function LinkArrow() As Image
        SyncLock ArrowLock
        If ArrowAsked Then Return Arrow_
        ArrowAsked = True
        Try
            Dim Arrow As New SHSTOCKICONINFO
            Arrow.cbSize = CUInt(Marshal.SizeOf(GetType(SHSTOCKICONINFO)))
            If SHGetStockIconInfo(SIID_LINK, SHGSI_ICON, Arrow) <> 0 OrElse Arrow.hIcon = IntPtr.Zero Then Return Nothing
            Try
                ' ToBitmap copies the pixels, so the icon handle can be destroyed in the Finally
                ' without harming Arrow_.
                Using IncomingIcon As Icon = Icon.FromHandle(Arrow.hIcon)
                    Arrow_ = IncomingIcon.ToBitmap
                End Using
            Finally
                DestroyIcon(Arrow.hIcon)
            End Try
        Catch ex As Exception
            Arrow_ = Nothing
        End Try
        Return Arrow_
        End SyncLock
    End Function
    'A shortcut to a folder takes the folder's own custom face first.
    Private Shared Function FolderBehind(Path As String, Side As Integer) As Image
        Try
            ' A custom face of the target folder comes first, returned without an arrow.
            If Not Shortcuts.IsShortcut(Path) Then Return Nothing
            Dim Spot As String = Shortcuts.TargetOf(Path)
            If Spot = "" OrElse Not Reach.FolderExists(Spot) Then Return Nothing
            Dim Custom As Image = FolderIcons.CustomFor(Spot, Side)
            If Custom IsNot Nothing Then Return Custom
            'A shortcut that carries its OWN icon wants to look like that icon: leave it to the platform's own way of drawing links.
            Dim OwnIcon As String = Shortcuts.IconNamed(Path)
            ' A shortcut naming no icon, or naming one that exists, gets Nothing here and falls
            ' through to LinkFace; only a named but missing icon leads to the shell picture of the
            ' target folder.
            If OwnIcon = "" OrElse Reach.FileExists(OwnIcon) Then
                Return Nothing
            End If
            Return ShellPicture(Spot, Side, True)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function ShellPicture(Path As String, Side As Integer, OrIcon As Boolean) As Image
        Try
            ' A custom folder face overrides everything, even when OrIcon is False.
            Dim Custom As Image = FolderIcons.CustomFor(Path, Side)
            If Custom IsNot Nothing Then Return Custom
        Catch ex As Exception
        End Try
        ' A path Volumes.CanBeMapped rejects is not handed to the shell; UntouchedIcon builds its
        ' picture instead, or Nothing comes back when OrIcon is False.
        If Not Volumes.CanBeMapped(Path) Then Return If(OrIcon, UntouchedIcon(Path, Side), Nothing)
        ' Only sizes above 32 try a thumbnail; smaller ones go straight to the shell icon.
        If Side > 32 Then
            Try
                Dim Picture As Image = If(OrIcon, Thumbnails.OrIcon(Path, Side), Thumbnails.Of_(Path, Side, False))
                If Picture IsNot Nothing Then Return Picture
            Catch ex As Exception
            End Try
        End If
        Return If(OrIcon, LoadShellIcon(Path, Side <= 16), Nothing)
    End Function
    ''' <summary>
    ''' Builds a picture without asking the shell about the path itself: drives get a stock icon,
    ''' folders their custom or generic face, program files and .ico files their own images, and all
    ''' else the generic kind picture.
    ''' </summary>
    Private Shared Function UntouchedIcon(Path As String, Side As Integer) As Image
        Try
            If Volumes.IsDrive(Path) Then
                Dim Live As Image = StockIcons.ForDrive(Path, Side)
                If Live IsNot Nothing Then Return Live
                Return KindPicture("", True, Side)
            End If
            If Directory.Exists(Path) Then Return If(FolderIcons.CustomFor(Path, Side), KindPicture("", True, Side))
            Dim Ext As String = IO.Path.GetExtension(Path)
            Select Case Ext.ToLowerInvariant()
                Case ".exe", ".dll", ".scr", ".cpl", ".ocx"
                    Dim FromCode As Image = ProgramIcons.Pictured(Path, 0, Side)
                    If FromCode IsNot Nothing Then Return FromCode
                    ' GoTo Stand sends a failed read to the same generic fallback the unmatched
                    ' extensions reach.
                    GoTo Stand
                Case ".ico"
                    Dim Laid As Image = FolderIcons.Pictured(Path, Side)
                    If Laid IsNot Nothing Then Return Laid
                    GoTo Stand
            End Select
Stand:      Return KindPicture(Ext, False, Side)
        Catch ex As Exception
            ' Any failure gives the generic file picture with an empty extension.
            Return KindPicture("", False, Side)
        End Try
    End Function
    Private Function RunsAScript() As Boolean
        Try
            ' For a shortcut, the target comes from Shortcuts.TargetOf on the shortcut's own path,
            ' not from the resolved _Target.
            Return ItemMenu.IsScript(If(IsShortcut, Shortcuts.TargetOf(ItemPath), FullName))
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Shared Function Ended(Started As Process) As Boolean
        If Started Is Nothing Then Return True
        Try
            Return Started.HasExited
        Catch ex As Exception
            Return True
        End Try
    End Function
    Public Sub Terminate()
        Try
            If MyProcess Is Nothing OrElse MyProcess.HasExited Then Return
            ' This only asks politely: with no main window, CloseMainWindow returns False and
            ' nothing else happens; otherwise it waits at most 3 seconds and never kills the
            ' process.
            If MyProcess.CloseMainWindow() Then MyProcess.WaitForExit(3000)
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Function ShellNameOf(Path As String) As String
        Try
            If String.IsNullOrEmpty(Path) Then Return ""
            Dim Info As New SHFILEINFO
            ' Returns an empty string for an empty path, a failed call or any exception.
            If SHGetFileInfo(Path, 0UI, Info, CUInt(Marshal.SizeOf(Of SHFILEINFO)(Info)), SHGFI_DISPLAYNAME) = IntPtr.Zero Then Return ""
            Return If(Info.szDisplayName, "").Trim()
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Shared Function DriveTitle(Root As String) As String
        ' Falls back to Volumes.TitleOf when the shell gives no name.
        Dim Named As String = ShellNameOf(Root)
        If Named <> "" Then Return Named
        Return Volumes.TitleOf(Root)
    End Function
    Private Sub OpenInExplorer()
        Try
            ' The path is wrapped in quotes so that spaces survive as one argument.
            Process.Start(New ProcessStartInfo("explorer.exe") With {.Arguments = """" & _ShellPath & """", .UseShellExecute = True})
        Catch ex As Exception
            SuperMessages.MsgBox("Could not open " & Title & ".", Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub
    ''' <summary>
    ''' The icon the shell gives a path, small (16) or large (32). Where the shell is not there, the
    ''' picture of the path's kind stands in.
    ''' </summary>
    Public Shared Function LoadShellIcon(Path As String, Small As Boolean) As Image
        Try
            Dim Info As New SHFILEINFO
            ' The icon is copied into a new Bitmap before the handle is destroyed in the Finally;
            ' without DestroyIcon each call would leak a handle.
            If SHGetFileInfo(Path, 0UI, Info, CUInt(Marshal.SizeOf(Of SHFILEINFO)(Info)), SHGFI_ICON Or If(Small, SHGFI_SMALLICON, SHGFI_LARGEICON)) <> IntPtr.Zero AndAlso Info.hIcon <> IntPtr.Zero Then
                Try
                    Using Got As Icon = Icon.FromHandle(Info.hIcon)
                        Using Shown As Bitmap = Got.ToBitmap()
                            Return New Bitmap(Shown)
                        End Using
                    End Using
                Finally
                    DestroyIcon(Info.hIcon)
                End Try
            End If
        Catch ex As Exception
        End Try
        Dim IsFolder As Boolean = Directory.Exists(Path)
        ' The fallback returns the shared cached kind icon, whereas the shell route returns a
        ' fresh bitmap.
        Return LoadKindIcon(If(IsFolder, "", IO.Path.GetExtension(If(Path, ""))), IsFolder, Small)
    End Function
    ''' <summary>
    ''' The shell's icon for a kind of file, or for a folder, without any file to hand. Where the
    ''' shell is not there, a plain page (or folder) drawn here stands in.
    ''' </summary>
    Private Shared Function FetchKindIcon(Extension As String, ForFolder As Boolean, Small As Boolean) As Image
        Try
            Dim Info As New SHFILEINFO
            ' SHGFI_USEFILEATTRIBUTES makes the shell answer from the name and attribute alone, so
            ' the made-up names "folder" and "file" plus the extension need not exist.
            Dim Flags As UInteger = SHGFI_ICON Or SHGFI_USEFILEATTRIBUTES Or If(Small, SHGFI_SMALLICON, SHGFI_LARGEICON)
            If SHGetFileInfo(If(ForFolder, "folder", "file" & Extension), If(ForFolder, FILE_ATTRIBUTE_DIRECTORY, FILE_ATTRIBUTE_NORMAL), Info, CUInt(Marshal.SizeOf(Of SHFILEINFO)(Info)), Flags) <> IntPtr.Zero AndAlso Info.hIcon <> IntPtr.Zero Then
                Try
                    Using Got As Icon = Icon.FromHandle(Info.hIcon)
                        Using Shown As Bitmap = Got.ToBitmap()
                            Return New Bitmap(Shown)
                        End Using
                    End Using
                Finally
                    DestroyIcon(Info.hIcon)
                End Try
            End If
        Catch ex As Exception
        End Try
        Dim Side As Integer = If(Small, 16, 32)
        Dim Drawn As New Bitmap(Side, Side)
        Using G As Graphics = Graphics.FromImage(Drawn)
            G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            If ForFolder Then
                ' At 32 pixels, the folder's tab is a 24×4 rectangle at (4,8) and its body a 28×16
                ' rectangle at (2,10).
                G.FillRectangle(Brushes.Goldenrod, Side \ 8, Side \ 4, Side * 3 \ 4, Side \ 8)
                G.FillRectangle(Brushes.Gold, Side \ 16, Side \ 3, Side * 7 \ 8, Side \ 2)
            Else
                ' At 32 pixels, the page is a 19×25 rectangle at (6,3) with a gray outline.
                G.FillRectangle(Brushes.White, Side \ 5, Side \ 10, Side * 3 \ 5, Side * 4 \ 5)
                G.DrawRectangle(Pens.Gray, Side \ 5, Side \ 10, Side * 3 \ 5, Side * 4 \ 5)
            End If
        End Using
        Return Drawn
    End Function
    ''' <summary>
    ''' Runs the item outside Desktop Minder, the way the system opens it: a shell place in File
    ''' Explorer, anything else with its own program, a script only once asked. The process is
    ''' kept, so Terminate can close it.
    ''' </summary>
    Public Sub Run(Desktop As Desktop_Base)
        ' Shell items open in File Explorer and skip every check below.
        If IsShellItem Then OpenInExplorer() : Return
        If IsBroken Then
            SuperMessages.MsgBox(Title & " is not there any more.", Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' Declining the question, or closing it without Yes, ends Run before anything starts.
        If RunsAScript() AndAlso SuperMessages.MsgBox("Run the script " & Title & "?", Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Dim Info As New ProcessStartInfo(FullName) With {.UseShellExecute = True}
            ' FullName is the target for a live shortcut, so the working directory is the folder
            ' that holds the target.
            If IsFile Then Info.WorkingDirectory = Path.GetDirectoryName(FullName)
            ' Starting may return Nothing when the shell hands the item to an existing process;
            ' Terminate then does nothing.
            MyProcess = Starting(Info)
        Catch ex As Exception
            SuperMessages.MsgBox("Could not open " & Title & ":" & vbCrLf & vbCrLf & ex.Message, Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub
End Class
