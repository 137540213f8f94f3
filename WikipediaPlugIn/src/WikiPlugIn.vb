Imports System.IO

''' <summary>
''' The plug-in at the door: it remembers the browser's place and pages in a little
''' file in its data folder, offers the browser as the thing that slides out from the
''' top edge, and can turn a page into a small shortcut in a Views folder of its own
''' that the host then opens.
''' </summary>
Public NotInheritable Class WikiPlugIn
    Implements DesktopMinder.IPlugIn

    ''' <summary>The shared page history, set up when the plug-in is started.</summary>
    Public Shared Property History As WikiHistory

    Private Host As DesktopMinder.IPlugInHost

    Public ReadOnly Property Name As String Implements DesktopMinder.IPlugIn.Name
        Get
            Return "Wikipedia"
        End Get
    End Property

    ''' <summary>The version that was built, as major.minor.build.</summary>
    Public ReadOnly Property Version As String Implements DesktopMinder.IPlugIn.Version
        Get
            Return GetType(WikiPlugIn).Assembly.GetName.Version.ToString(3)
        End Get
    End Property

    Public Sub Start(NewHost As DesktopMinder.IPlugInHost) Implements DesktopMinder.IPlugIn.Start
        Host = NewHost
        ' Each start replaces the shared history with a fresh one read from the same file in
        ' the host's data folder.
        History = New WikiHistory(Path.Combine(Host.GetDataFolder, "Wikipedia.json"))
    End Sub

    Public Sub [Stop]() Implements DesktopMinder.IPlugIn.Stop
        ' Save writes only when something changed since the last save.
        If History IsNot Nothing Then History.Save()
    End Sub

    ''' <summary>The browser, offered as the thing that slides out from the top edge.</summary>
    Public Function SlideOuts() As IEnumerable(Of DesktopMinder.SlideOutSpec) _
            Implements DesktopMinder.IPlugIn.SlideOuts
        Return New List(Of DesktopMinder.SlideOutSpec) From {
            New DesktopMinder.SlideOutSpec("Wikipedia", DesktopMinder.PlugInEdge.Top, AddressOf Made)}
    End Function

    Private Function Made() As WikiBrowser
        ' Every browser made here shares the one history, so pages read in any of them land in
        ' the same list.
        Dim Bar As New WikiBrowser(History) With {.Dock = DockStyle.Fill}
        AddHandler Bar.ViewRequested, AddressOf OpenView
        Return Bar
    End Function

    ''' <summary>A page becomes a small shortcut in the plug-in's own Views folder,
    ''' named for the page, and the host is asked to open it.</summary>
    ''' <param name="Address">The page's address.</param>
    ''' <param name="Title">The page's name.</param>
    Private Sub OpenView(Address As String, Title As String)
        Try
            Dim Views = Path.Combine(Host.GetDataFolder, "Views")
            Directory.CreateDirectory(Views)
            ' The same title always gives the same file name, so a later page with that title
            ' overwrites the earlier shortcut.
            Dim Shortcut = Path.Combine(Views, WikiRules.ShortcutName(Title))
            File.WriteAllText(Shortcut, WikiRules.ShortcutText(Address))
            Host.OpenDocument(Shortcut)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Name, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
