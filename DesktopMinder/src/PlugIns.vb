Imports System.IO
Imports System.Reflection

''' <summary>
''' Finds, loads, starts and stops the plug-ins. A plug-in is a folder under a Plugins folder,
''' beside the program (shipped with it) or in the user's Apps\Norbenia folder, holding a DLL of
''' the same name: a library with a class implementing <see cref="IPlugIn"/>, or a theme, an icon
''' library which is read rather than run. Every one found is listed, loaded or not, so Settings
''' can show why one did not load; only those switched on in the preferences are started.
''' </summary>
Public NotInheritable Class PlugIns

    Private Sub New()
    End Sub

    Private Const RootName As String = "Plugins"

    ''' <summary>Every plug-in found, in the order found; locked, as themes are read off the drawing thread.</summary>
    Private Shared ReadOnly Known As New List(Of PlugInInfo)
    ''' <summary>The slide-outs of the started plug-ins, made once so the frame hosts each once.</summary>
    Private Shared ReadOnly Outs As New List(Of SideOut)
    Private Shared Begun As Boolean = False

    ''' <summary>Raised when a plug-in comes or goes this session.</summary>
    Public Shared Event Changed()

    ''' <summary>How the plug-ins find the desktop in front; the frame sets it.</summary>
    Public Shared Property DesktopInFront As Func(Of Desktop_General)

    ''' <summary>The folders the shipped plug-ins lie in, beside the program.</summary>
    Public Shared Function DefaultRoots() As String()
        Return {Path.Combine(Application.StartupPath, RootName)}
    End Function

    ''' <summary>The folder the user's own plug-ins go in.</summary>
    Public Shared ReadOnly Property UserRoot As String
        Get
            Return Path.Combine(IconLibrary.Norbenia(), RootName)
        End Get
    End Property

    ''' <summary>Every plug-in found, a copy.</summary>
    Public Shared ReadOnly Property Found As List(Of PlugInInfo)
        Get
            SyncLock Known
                Return Known.ToList()
            End SyncLock
        End Get
    End Property

    ''' <summary>Finds the plug-ins, and starts those switched on. Once only.</summary>
    Public Shared Sub Start()
        If Begun Then Exit Sub
        Begun = True
        ' The shipped ones first: a folder of the same name under the user's root is passed over.
        For Each Root As String In DefaultRoots()
            Look(Root, True)
        Next
        Look(UserRoot, False)
        For Each Info As PlugInInfo In Found
            Bring(Info)
        Next
        RaiseEvent Changed()
    End Sub

    ''' <summary>The slide-outs of the started plug-ins, the same ones on every call.</summary>
    Public Shared Function SlideOuts() As List(Of SideOut)
        SyncLock Known
            Return Outs.ToList()
        End SyncLock
    End Function

    ''' <summary>Stops every started plug-in, as the program closes.</summary>
    Public Shared Sub StopAll()
        For Each Info As PlugInInfo In Found
            If Not Info.Started Then Continue For
            Try
                Info.Instance.Stop()
            Catch ex As Exception
                ' One that fails to stop keeps none of the others from stopping.
            End Try
            Info.Started = False
        Next
    End Sub

    ''' <summary>A plug-in just put in its folder under the user's root, given by its DLL: it is
    ''' listed, and started when it is switched on.</summary>
    Public Shared Sub Added(DllPath As String)
        If String.IsNullOrWhiteSpace(DllPath) OrElse Not File.Exists(DllPath) Then Exit Sub
        Dim Info As PlugInInfo = Taken(DllPath, False)
        SyncLock Known
            Known.RemoveAll(Function(One) String.Equals(One.Folder, Info.Folder, StringComparison.OrdinalIgnoreCase))
            Known.Add(Info)
        End SyncLock
        Bring(Info)
        RaiseEvent Changed()
    End Sub

    ''' <summary>Lists each folder under Root that holds a DLL of its own name.</summary>
    Private Shared Sub Look(Root As String, Shipped As Boolean)
        Dim Folders As String()
        Try
            If String.IsNullOrWhiteSpace(Root) OrElse Not Directory.Exists(Root) Then Exit Sub
            Folders = Directory.GetDirectories(Root)
        Catch ex As Exception
            Exit Sub
        End Try
        Array.Sort(Folders, StringComparer.OrdinalIgnoreCase)
        For Each Folder As String In Folders
            Dim Named As String = Path.GetFileName(Folder)
            Dim Dll As String = Path.Combine(Folder, Named & ".dll")
            If Not File.Exists(Dll) Then Continue For
            SyncLock Known
                If Known.Any(Function(One) String.Equals(One.Folder, Named, StringComparison.OrdinalIgnoreCase)) Then Continue For
            End SyncLock
            Dim Info As PlugInInfo = Taken(Dll, Shipped)
            SyncLock Known
                Known.Add(Info)
            End SyncLock
        Next
    End Sub

    ''' <summary>What is known of the plug-in in Dll: its theme, or its loaded IPlugIn, or why
    ''' neither.</summary>
    Private Shared Function Taken(Dll As String, Shipped As Boolean) As PlugInInfo
        Dim Folder As String = Path.GetFileName(Path.GetDirectoryName(Dll))
        Dim Info As New PlugInInfo(Folder) With {
            .Shipped = Shipped,
            .LibraryPath = Dll,
            .Enabled = Preferences.IsPlugInEnabled(Folder, Shipped)}
        Try
            AssemblyName.GetAssemblyName(Dll)
        Catch ex As BadImageFormatException
            ' Not a library of code: an icon library holding a theme, or nothing of ours.
            Dim Theme As String = AppTheme.NameIn(Dll)
            If Theme <> "" Then
                Info.IsTheme = True
                Info.Name = Theme
            Else
                Info.LoadError = "It is neither a plug-in nor a theme."
            End If
            Return Info
        Catch ex As Exception
            Info.LoadError = ex.Message
            Return Info
        End Try
        Try
            Dim Origin As Assembly = Assembly.LoadFrom(Dll)
            Dim Types As Type()
            Try
                Types = Origin.GetTypes()
            Catch ex As ReflectionTypeLoadException
                Types = ex.Types.Where(Function(T) T IsNot Nothing).ToArray()
            End Try
            Dim Kind As Type = Types.FirstOrDefault(Function(T) T.IsPublic AndAlso Not T.IsAbstract AndAlso GetType(IPlugIn).IsAssignableFrom(T) AndAlso T.GetConstructor(Type.EmptyTypes) IsNot Nothing)
            If Kind Is Nothing Then
                Info.LoadError = "It holds no plug-in."
                Return Info
            End If
            Dim Made As IPlugIn = DirectCast(Activator.CreateInstance(Kind), IPlugIn)
            Info.Origin = Origin
            Info.Instance = Made
            Info.Name = If(String.IsNullOrWhiteSpace(Made.Name), Folder, Made.Name)
            Info.Version = If(Made.Version, "")
        Catch ex As Exception
            Info.LoadError = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
            Info.Instance = Nothing
        End Try
        Return Info
    End Function

    ''' <summary>Starts a loaded plug-in that is switched on: its documents are learned, it is
    ''' started with its host, and its slide-outs are kept for the frame.</summary>
    Private Shared Sub Bring(Info As PlugInInfo)
        If Info.Instance Is Nothing OrElse Not Info.Enabled OrElse Info.Started Then Exit Sub
        Try
            Document_Type_Registry.Learn(Info.Origin)
            Info.Instance.Start(New Host(Info))
            Info.Started = True
            Dim Specs As IEnumerable(Of SlideOutSpec) = Info.Instance.SlideOuts()
            If Specs Is Nothing Then Exit Sub
            SyncLock Known
                For Each Spec As SlideOutSpec In Specs
                    If Spec IsNot Nothing Then Outs.Add(New SideOut(Info, Spec))
                Next
            End SyncLock
        Catch ex As Exception
            Info.LoadError = "It did not start: " & ex.Message
        End Try
    End Sub

    ''' <summary>The program, as one plug-in sees it.</summary>
    Private NotInheritable Class Host
        Implements IPlugInHost

        Private ReadOnly Info As PlugInInfo

        Public Sub New(NewInfo As PlugInInfo)
            Info = NewInfo
        End Sub

        ''' <summary>PlugInData\(its folder) in the user's Apps\Norbenia folder.</summary>
        Public Function GetDataFolder() As String Implements IPlugInHost.GetDataFolder
            Dim Folder As String = Path.Combine(IconLibrary.Norbenia(), "PlugInData", Info.Folder)
            Directory.CreateDirectory(Folder)
            Return Folder
        End Function

        Public Function OpenDocument(FullPath As String) As Task(Of Boolean) Implements IPlugInHost.OpenDocument
            Dim Front As Desktop_General = Ahead()
            If Front Is Nothing OrElse String.IsNullOrWhiteSpace(FullPath) Then Return Task.FromResult(False)
            Return Front.TryOpenInline(New FileItem(FullPath))
        End Function

        Public Function ViewTitle() As String Implements IPlugInHost.ViewTitle
            Dim View As Document_Host = Ahead()?.ActiveView
            Return If(View Is Nothing OrElse Not View.HasDocument, "", View.Headed)
        End Function

        Private Shared Function Ahead() As Desktop_General
            Dim Asking As Func(Of Desktop_General) = DesktopInFront
            Return If(Asking Is Nothing, Nothing, Asking())
        End Function
    End Class

End Class
