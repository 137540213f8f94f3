Imports FenreVel

''' <summary>
''' One desktop's own file — Desktop.dmini, living in the desktop's own folder.
''' It holds what a desktop remembers about itself, next to the panes and notes
''' and files a desktop is made of.
''' </summary>
''' <remarks>
''' A plain key store — every setting sits under one [Desktop] section, and the
''' desk drawing under [Panes]. None of it is particular to any one desktop type
''' or view, so per-desktop settings have one permanent place. Reading never
''' creates the file; Save writes it, and Forget clears both sections again.
''' </remarks>
Public Class Desktop_Store
    Private Const OurFile As String = "Desktop.dmini"
    Private Const Main As String = "Desktop"   'section
    Private Const Panes As String = "Panes"    'section -- the desk drawing
    Private ReadOnly Where As String    'this desktop's folder

    Public Sub New(FolderPath As String)
        ' A Nothing folder becomes "", which leaves Usable False and every call returning its
        ' empty answer.
        Where = If(FolderPath, "")
    End Sub

    ''' <summary>True when there's a readable folder to work with.</summary>
    Public ReadOnly Property Usable As Boolean
        Get
            Try
                Return Where <> "" AndAlso IO.Directory.Exists(Where)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>The book itself -- the file that exists, else this folder's own
    ''' Desktop.dmini.</summary>
    Private Function Book() As IniFile
        Dim Existing As String = SettingsFiles.Existing(Where)
        Return New IniFile(If(Existing = "", IO.Path.Combine(Where, OurFile), Existing))
    End Function

    ''' <summary>A setting of this one desktop, or "" if it has not been kept.
    ''' Never creates the file. Key capitals are IniFile's business.</summary>
    Public Function Value(Key As String) As String
        ' Usable is checked on each call, so a folder removed after construction gives "" rather
        ' than an error.
        If Not Usable Then Return ""
        Try
            Return Book.Value(Main, Key)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>True when this desktop remembers <paramref name="Key"/> on disk.
    ''' Value answers "" both for a missing key and an empty one — this tells
    ''' them apart.</summary>
    Public Function Has(Key As String) As Boolean
        If Not Usable Then Return False
        Try
            ' The match ignores case, so "Theme" and "theme" count as the same key.
            Return Book.Keys(Main).Contains(Key, StringComparer.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>One pane's line on the desk drawing ([Panes], key = pane name),
    ''' as stored. "" when the desk hasn't drawn it (or hasn't the drawing yet).
    ''' </summary>
    Public Function Pane(Named As String) As String
        If Not Usable Then Return ""
        Try
            Return Book.Value(Panes, Named)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Every line the desk drawing holds, pane name as key. Empty when
    ''' the file is there but the drawing was never begun.</summary>
    Public Function EveryPane() As Dictionary(Of String, String)
        ' Pane names that differ only in case share one entry here, and the later line read
        ' overwrites the earlier one.
        Dim Result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If Not Usable Then Return Result
        Try
            ' One IniFile serves the whole loop, so names and values come from the same read.
            Dim B As IniFile = Book()
            For Each Named In B.Keys(Panes)
                Result(Named) = B.Value(Panes, Named)
            Next
        Catch ex As Exception
        End Try
        Return Result
    End Function

    ''' <summary>Set this desktop back to its defaults: both sections of the
    ''' file are cleared and the file is saved. Returns true when there is
    ''' nothing here — already default; false when there is, but it can't be
    ''' cleared.</summary>
    Public Function Forget() As Boolean
        If Not Usable Then Return False
        Try
            ' Forget goes through SettingsFiles.Existing instead of Book, so a missing file
            ' returns True without a path being made up for it.
            Dim Existing As String = SettingsFiles.Existing(Where)
            If Existing = "" Then Return True   'nothing to forget
            Dim Ini As New IniFile(Existing)
            If Ini.ReadFailed Then Return False 'keep the book -- blank could cost everything
            ' An existing file holding neither section counts as already default and is left
            ' untouched rather than rewritten.
            If Ini.Keys(Main).Count = 0 AndAlso Ini.Keys(Panes).Count = 0 Then Return True   'nothing yet to forget
            Ini.RemoveSection(Main)
            Ini.RemoveSection(Panes)
            Return Ini.Save(True)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Write this desktop's settings and its drawing onto the file and
    ''' save it to disk. Returns true when saved; always false when there's no
    ''' folder.</summary>
    Public Function Save(Settings As IDictionary(Of String, String),
                         PaneLines As IDictionary(Of String, String)) As Boolean
        If Not Usable Then Return False
        Try
            Dim Ini As IniFile = Book()
            If Ini.ReadFailed Then Return False 'keep the book -- blank could cost everything
            ' Keys only get added or overwritten; a setting absent from Settings keeps its old
            ' value in the file. A Nothing dictionary throws here and ends as False.
            For Each Entry In Settings
                Ini.Value(Main, Entry.Key) = Entry.Value
            Next
            For Each Entry In PaneLines
                Ini.Value(Panes, Entry.Key) = Entry.Value
            Next
            Return Ini.Save(True)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
