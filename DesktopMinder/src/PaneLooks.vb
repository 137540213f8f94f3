''' <summary>Saves the Look of a Pane - its View, how the Entries are Sorted, which Entries
''' are shown, and which Folders remain Open - as one line of text, and restores it;
''' and makes the Settings keys under which those lines are stored per Launcher.
''' </summary>
Public NotInheritable Class PaneLooks
    ''' <summary>
    ''' LauncherOf recognises keys only by this exact prefix, compared ordinally.
    ''' </summary>
    Private Const Tab As String = "Tab "
    Private Sub New()
    End Sub
    ''' <summary>Makes the Look of the Pane into a Line of Text such that it is Storeable.</summary>
    ''' <returns>The Pane's settings, comma-separated, with any Open Folders on the end.</returns>
    Public Shared Function Line(Pane As FileViewer) As String
        Dim Looks As String = String.Join(",", {Pane.ViewMode.ToString, Pane.SortBy.ToString, Pane.FoldersFirst.ToString,
                              Pane.ShowHidden.ToString, Pane.SortDescending.ToString, Pane.ExtensionsKept})
        ' and the Open Subfolders 'hang' on the end of the Line
        Dim Opened As List(Of String) = Pane.OpenFolders.ToList
        ' Escaping turns ',' and '|' into %2C and %7C, so a folder path cannot split the line.
        ' With no folders nothing is appended, and Apply then leaves the pane's open folders
        ' as they are.
        If Opened.Count > 0 Then Looks &= "," & String.Join("|", Opened.Select(Function(P) Uri.EscapeDataString(P)))
        Return Looks
    End Function
    ''' <summary>Applies a Line of comma-separated Constituents back onto the Pane, each
    ''' only if it is present and valid:
    ''' <list type="bullet">
    ''' <item>The ViewMode, at 0,</item>
    ''' <item>then SortBy, at 1,</item>
    ''' <item>then FoldersFirst, at 2.</item>
    ''' <item>Then ShowHidden, at 3.</item>
    ''' <item>Then SortDescending, at 4.</item>
    ''' <item>Then ShowExtensions, at 5.</item>
    ''' <item>Then every Open Subfolder, escaped and separated by '|', at 6.</item>
    ''' </list>
    ''' Lines with fewer than three Constituents are ignored.
    ''' </summary>
    ''' <param name="Pane">The Pane to apply the Look to.</param>
    ''' <param name="Saved">The stored Line.</param>
    Public Shared Sub Apply(Pane As FileViewer, Saved As String)
        If Pane Is Nothing OrElse String.IsNullOrWhiteSpace(Saved) Then Return
        Dim Parts = Saved.Split(","c)
        ' A line this short changes nothing, not even the view.
        If Parts.Length < 3 Then Return
        Dim Mode As PaneView
        ' A value that fails to parse leaves that setting as it was.
        If [Enum].TryParse(Parts(0).Trim, True, Mode) Then Pane.ViewMode = Mode
        Dim Field As PaneSort
        If [Enum].TryParse(Parts(1).Trim, True, Field) Then Pane.SortBy = Field
        Dim Grouped As Boolean
        If Boolean.TryParse(Parts(2).Trim, Grouped) Then Pane.FoldersFirst = Grouped
        ' Each further field is optional, so a line with fewer fields still applies the fields
        ' it has.
        If Parts.Length < 4 Then Return
        Dim Covert As Boolean
        If Boolean.TryParse(Parts(3).Trim, Covert) Then Pane.ShowHidden = Covert
        If Parts.Length < 5 Then Return
        Dim Reversed As Boolean
        If Boolean.TryParse(Parts(4).Trim, Reversed) Then Pane.SortDescending = Reversed
        If Parts.Length < 6 Then Return
        Dim Extensions As Boolean
        If Boolean.TryParse(Parts(5).Trim, Extensions) Then Pane.ShowExtensions = Extensions
        If Parts.Length < 7 Then Return
        ' Any text after the seventh field is ignored, and empty segments are dropped.
        Pane.OpenFolders = Parts(6).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(P) Uri.UnescapeDataString(P)).ToList
    End Sub

    ''' <summary>The Settings key under which a Launcher's Pane Look is stored: a fixed prefix
    ''' followed by the Launcher's name, with '%' and '=' escaped.</summary>
    ''' <param name="Launcher">The name of the Launcher the key
    ''' is to be named after.</param>
    Public Shared Function KeyFor(Launcher As String) As String
        ' '%' is escaped first, so a name holding "%3D" becomes "%253D" and does not come back
        ' as '='.
        Return Tab & Launcher.Replace("%", "%25").Replace("=", "%3D")
    End Function
    ''' <summary>The Launcher named by a key made by KeyFor. A key that isn't one of
    ''' these yields ''.</summary>
    ''' <param name="Named">The Settings key.</param>
    ''' <returns>The unveiled Launcher, or ''.</returns>
    Public Shared Function LauncherOf(Named As String) As String
        If Named Is Nothing OrElse Not Named.StartsWith(Tab, StringComparison.Ordinal) Then Return ""
        ' Decoded in the reverse order, so "%253D" comes back as "%3D".
        Return Named.Substring(Tab.Length).Replace("%3D", "=").Replace("%25", "%")
    End Function
End Class
