''' <summary>The document view of a <c>.tags</c> file — a list of recordings whose tags are shown and edited in a sheet.</summary>
''' <remarks>A <c>.tags</c> file is a plain <c>[Tags]</c> INI, one <c>File=</c> line for every recording in it. Written puts
''' such a file down for a set of recordings, and Read gives the recordings in it back.</remarks>
<OpensFiles> _
Public Class Document_Tags
    Inherits Document_Base

    '''<summary>The suffix of a tags file.</summary>
    Public Const Extension As String = ".tags"

    '''<summary>True exactly when this path is one — a <c>.tags</c> file.</summary>
    Public Shared Function ClaimsFile(FullPath As String) As Boolean
        Try
            Return Not String.IsNullOrEmpty(FullPath) AndAlso System.IO.Path.GetExtension(FullPath).Equals(Extension, StringComparison.OrdinalIgnoreCase)
        Catch Ex As Exception
            Return False
        End Try
    End Function

    '''<summary>The folder in the system's temporary place where tags files are written.</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            Return System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Desktop Minder", "Tags")
        End Get
    End Property

    '''<summary>Write the given recordings down as a <c>.tags</c> file and hand back its
    ''' full path — or <c>""</c> when there are none or the write would not take.</summary>
    Public Shared Function Written(Paths As IEnumerable(Of String)) As String
        Try
            ' A null list counts as empty, and null or empty entries are dropped. Duplicates are
            ' kept and each gets its own File= line.
            Dim Recordings As List(Of String) = (If(Paths, CType(Array.Empty(Of String)(), IEnumerable(Of String))).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList)
            If Recordings.Count = 0 Then Return ""

            ' One recording names the file after itself; otherwise the count does, e.g. "3
            ' recordings". Any two sets of three therefore share a name, and the later write
            ' replaces the earlier file.
            Dim Name As String = If(Recordings.Count = 1, System.IO.Path.GetFileNameWithoutExtension(Recordings(0)), Recordings.Count & " recordings")
            Dim H As New System.Text.StringBuilder
            H.AppendLine("[Tags]")
            For Each Recording As String In Recordings
                H.AppendLine("File=" & Recording)
            Next
            If Not System.IO.Directory.Exists(Folder) Then System.IO.Directory.CreateDirectory(Folder)
            Dim Target As String = System.IO.Path.Combine(Folder, Safe(Name) & Extension)
            ' UTF-8 is written without a byte-order mark, so the file begins with "[Tags]" itself.
            System.IO.File.WriteAllText(Target, H.ToString, New System.Text.UTF8Encoding(False))
            Return Target
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    '''<summary>Read this tags file back to the recordings in it — those still there when it is read.</summary>
    Public Shared Function Read(FullPath As String) As List(Of String)
        Dim Output As New List(Of String)

        Try
            ' A missing file gives an empty list, and LoadDocument refuses to open on an empty
            ' list.
            If Not System.IO.File.Exists(FullPath) Then Return Output
            For Each Line As String In System.IO.File.ReadAllLines(FullPath)
                Dim Text As String = Line.Trim
                If Text.StartsWith("File=", StringComparison.OrdinalIgnoreCase) Then
                    ' Five characters is the length of "File=". The prefix match ignores case, and
                    ' recordings no longer on disk are left out without notice.
                    Dim Recording As String = Text.Substring(5).Trim
                    If Recording <> "" AndAlso System.IO.File.Exists(Recording) Then Output.Add(Recording)
                End If
            Next
        Catch Ex As Exception
            ' a file that cannot be read gives what was read so far
        End Try

        Return Output
    End Function

    '''<summary>The passed text stripped of the marks a file's name may not hold, trimmed, and with a safe fall-back if that leaves nothing.</summary>
    Private Shared Function Safe(Name As String) As String
        Dim Text As String = Name
        For Each Bad As Char In System.IO.Path.GetInvalidFileNameChars
            Text = Text.Replace(Bad, "-"c)
        Next
        ' Trailing dots are removed because Windows does not keep them on file names. Names are
        ' cut to 80 characters, and a name left empty becomes "Tags".
        Text = Text.Trim.TrimEnd("."c)
        If Text.Length > 80 Then Text = Text.Substring(0, 80)
        Return If(Text <> "", Text, "Tags")
    End Function

    '''<summary>The sheet of recordings opened on this document.</summary>
    Private WithEvents Sheet As TagSheet

    '''<summary>The line at the foot of the page that says why a write did not take.</summary>
    Private Status As Label

    '''<summary>True while a change has been made that is not yet written.</summary>
    Private Owed As Boolean = False

    '''<summary>The quiet after the last change, at the end of which the change is written.</summary>
    Private WithEvents Flush As New System.Windows.Forms.Timer With {.Interval = 60000}

    '''<summary>The page behind a <c>.tags</c> file: the sheet of recordings, and below it the line that reports a
    ''' write that would not take, resized with the page.</summary>
    Protected Overrides Function BuiltDisplay() As Control
        Sheet = New TagSheet
        Status = New Label With {.Dock = DockStyle.Bottom, .Height = 22, .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.Firebrick, .Padding = New Padding(8, 0, 0, 0),
            .TextAlign = ContentAlignment.MiddleLeft, .Visible = False}
        AddHandler Status.Resize, AddressOf Status_Resize
        Sheet.Dock = DockStyle.Fill
        Dim Surface As New DocumentSurface
        Surface.Controls.Add(Sheet)
        Surface.Controls.Add(Status)
        Return Surface
    End Function

    '''<summary>Read the recordings in the file and show them on the sheet.</summary>
    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        ' Shell items, and files whose recordings are all gone, are not opened.
        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return Task.FromResult(False)

        Dim Recordings As List(Of String) = Read(NewItem.FullName)
        If Recordings.Count = 0 Then Return Task.FromResult(False)

        Sheet.Present(Recordings)
        Owed = False
        Flush.Stop()
        ' Removing first means a second load on the same page still leaves exactly one
        ' subscription to the shared event.
        RemoveHandler TagClipboard.Changed, AddressOf TagsChanged
        AddHandler TagClipboard.Changed, AddressOf TagsChanged

        Return Task.FromResult(True)
    End Function

    '''<summary>The view mode of a tags sheet is called Edit.</summary>
    Public Overrides Function VerbCaption(Mode As DocumentMode) As String
        If Mode = DocumentMode.View Then Return "Edit"
        Return MyBase.VerbCaption(Mode)
    End Function

    '''<summary>When the tags of recordings on this sheet were written elsewhere, show them afresh — unless a change here is
    '''still waiting to be written.</summary>
    Private Sub TagsChanged(Paths As IReadOnlyList(Of String))
        Try
            ' BeginInvoke needs a live handle, so a sheet without one takes no update.
            If Sheet Is Nothing OrElse Sheet.IsDisposed OrElse Not Sheet.IsHandleCreated Then Return
            Dim Recordings As IReadOnlyList(Of String) = Sheet.Recordings
            If Paths.Any(Function(P) Recordings.Any(Function(M) String.Equals(M, P, StringComparison.OrdinalIgnoreCase))) Then
                Sheet.BeginInvoke(New Action(Sub()
                                                 Try
                                                     ' This is checked again on the sheet's thread, since
                                                     ' the sheet may have gone or an edit may have begun
                                                     ' since the post. An unsaved change here is never
                                                     ' overwritten by the reload.
                                                     If Sheet Is Nothing OrElse Sheet.IsDisposed OrElse Me.IsDirty Then Return
                                                     For Each Path As String In Sheet.Recordings
                                                         AudioFacts.Forget(Path)
                                                     Next
                                                     ' Present is given a new list rather than the
                                                     ' sheet's own one.
                                                     Sheet.Present(Sheet.Recordings.ToList)
                                                 Catch Ex As Exception
                                                 End Try
                                             End Sub))
            End If
        Catch Ex As Exception
        End Try
    End Sub

    '''<summary>The sheet shown.</summary>
    Public ReadOnly Property Contents As TagSheet
        Get
            Return Sheet
        End Get
    End Property

    '''<summary>Start the quiet again when the sheet reports a change — so the change is written at the end of the quiet and not
    ''' through all the typing that follows it.</summary>
    Private Sub Sheet_Edited() Handles Sheet.Edited
        Owed = True
        ' Stopping before starting restarts the countdown. With the default 60000 ms, the write
        ' comes a minute after the last edit.
        Flush.Stop()
        Flush.Start()
    End Sub

    '''<summary>Write the change down when the quiet ends.</summary>
    Private Sub Flush_Tick(sender As Object, e As EventArgs) Handles Flush.Tick
        SaveDocument()
    End Sub

    '''<summary>The length of the quiet, in milliseconds.</summary>
    Public Property SaveDelay As Integer
        Get
            Return Flush.Interval
        End Get
        Set(Value As Integer)
            ' A Windows Forms timer does not accept an interval below 1, so smaller values are
            ' raised to 1.
            Flush.Interval = Math.Max(1, Value)
        End Set
    End Property

    '''<summary>A change that has not been written — waiting for the quiet, or held by the sheet.</summary>
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            If Sheet Is Nothing Then Return Owed
            Return Owed OrElse Sheet.IsChanged
        End Get
    End Property

    '''<summary>Write the change out; when writes fail, say so at the foot of the page, and when they take, forget what was known
    ''' of the recordings.</summary>
    Public Overrides Function SaveDocument() As Boolean
        ' Stopping first keeps a pending tick from saving again while this write runs, or after
        ' it.
        Flush.Stop()
        If Sheet Is Nothing Then Return True
        If Not Me.IsDirty Then Return True
        Dim Failed As Integer = Sheet.Apply
        ' This is cleared even when writes fail, so a failed change is not retried by the timer;
        ' only the next edit starts the wait again.
        Owed = False
        If Failed > 0 Then
            ' The first reason is shown only when every failed write gave one.
            Dim Whys As List(Of String) = Sheet.LastReasons
            ' For example, "2 of the writes failed: " followed by the first reason.
            Status.Text = Failed & " of the writes failed: " & If(Whys.Count > 0 AndAlso Whys.All(Function(R) R <> ""),
                Whys(0), "a number that is not a number, or a file that would not take the change.")
            Status.Visible = True
            FitStatus()
            Return False
        End If
        Status.Visible = False
        AudioFactsForgotten()
        Return True
    End Function

    '''<summary>Size the status line to its words — a reason may run longer than the page is wide, so it is wrapped
    ''' and the line made as tall as that.</summary>
    Private Sub FitStatus()
        Try
            If Status Is Nothing OrElse Not Status.Visible Then Return
            ' The text is wrapped to the label's width less its left padding and 4, but never
            ' narrower than 60. The height keeps at least the starting 22.
            Dim Width As Integer = Math.Max(60, Status.Width - Status.Padding.Left - 4)
            Dim Height As Integer = TextRenderer.MeasureText(Status.Text, Status.Font, New Size(Width, 0), TextFormatFlags.WordBreak).Height
            Status.Height = Math.Max(22, Height + 6)
        Catch Ex As Exception
        End Try
    End Sub

    '''<summary>Size the line again as the page is made wider or narrower under it.</summary>
    Private Sub Status_Resize(sender As Object, e As EventArgs)
        FitStatus()
    End Sub

    '''<summary>Forget what was known of every recording in the sheet, for their tags have just been written.</summary>
    Private Sub AudioFactsForgotten()
        For Each Path As String In Sheet.Recordings
            Try
                AudioFacts.Forget(Path)
            Catch Ex As Exception
            End Try
        Next
    End Sub

    '''<summary>A waiting change is written before the page goes; a write that would not take is nothing to raise here.</summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                ' The write happens before the timer is disposed, because SaveDocument stops that
                ' timer.
                SaveDocument()
            Catch Ex As Exception
            End Try
            ' The event is shared, so unsubscribing keeps it from holding this page after it
            ' closes.
            RemoveHandler TagClipboard.Changed, AddressOf TagsChanged
            Flush.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '''<summary>The title of this tags page — the one recording's name, or the count of them where there are more, or the
    ''' file's own name when it holds none.</summary>
    Public Overrides Function TitleOf(Subject As FileItem) As String
        If Subject Is Nothing Then Return "Tags"
        Try
            Dim Recordings As List(Of String) = Read(Subject.FullName)
            ' For example, "Song.mp3 (Tags)" or "3 recordings (Tags)". Only recordings still on
            ' disk are counted.
            If Recordings.Count = 1 Then Return System.IO.Path.GetFileName(Recordings(0)) & " (Tags)"
            If Recordings.Count > 1 Then Return Recordings.Count & " recordings (Tags)"
            Return System.IO.Path.GetFileNameWithoutExtension(Subject.FullName) & " (Tags)"
        Catch Ex As Exception
            Return MyBase.TitleOf(Subject)
        End Try
    End Function

End Class
