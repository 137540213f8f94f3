Imports System.IO
Imports FenreVel

''' <summary>
''' The search engines the Search tab and Settings > Search choose from. A search engine
''' is a web shortcut (.url) in the Search Engines folder in the home folder: its name is
''' the stem of the file and its address the URL inside, with {searchTerms} where the
''' words go. The engine in use is kept by name in the preferences.
''' </summary>
Public NotInheritable Class SearchEngines

    ''' <summary>Raised when the engines or the engine in use change.</summary>
    Public Shared Event Changed()

    Private Const FolderName As String = "Search Engines"
    Private Const PreferencesSection As String = "Search"
    Private Const EngineKey As String = "Engine"

    ''' <summary>
    ''' The engines Desktop Minder comes with, put in the folder when it is first made and
    ''' by Restore Starters.
    ''' </summary>
    Private Shared ReadOnly Starters As IReadOnlyList(Of SearchStarter) = New List(Of SearchStarter) From {
        New SearchStarter("Google", "https://www.google.com/search?q={searchTerms}", 0),
        New SearchStarter("Bing", "https://www.bing.com/search?q={searchTerms}", 1),
        New SearchStarter("DuckDuckGo", "https://duckduckgo.com/?q={searchTerms}", 2),
        New SearchStarter("Wikipedia", "https://en.wikipedia.org/w/index.php?search={searchTerms}", 3)}

    Private Sub New()
    End Sub

    ''' <summary>Where the engines are kept; the folder need not exist yet.</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), FolderName)
        End Get
    End Property

    ''' <summary>
    ''' The Search Engines folder, made with the starter engines in it when it is not there
    ''' yet; "" when it could not be made.
    ''' </summary>
    Public Shared Function Ready() As String
        Try
            Dim Where As String = Folder
            If Directory.Exists(Where) Then Return Where
            Directory.CreateDirectory(Where)
            For Each One As SearchStarter In Starters
                Written(Where, One.Name, One.Template)
            Next
            Return Where
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>The engines in the folder, by name.</summary>
    Public Shared Function All() As List(Of SearchEngine)
        Dim Found As New List(Of SearchEngine)
        Dim Where As String = Ready()
        If Where = "" Then Return Found
        Try
            For Each One As String In Directory.GetFiles(Where, "*.url")
                Found.Add(New SearchEngine(Path.GetFileNameWithoutExtension(One), One, UrlFile.Value(One, "URL").Trim))
            Next
        Catch ex As Exception
        End Try
        Found.Sort(Function(A, B) String.Compare(A.Name, B.Name, StringComparison.CurrentCultureIgnoreCase))
        Return Found
    End Function

    ''' <summary>
    ''' The name of the engine in use as kept in the preferences, "" when none was chosen.
    ''' Setting it raises Changed.
    ''' </summary>
    Public Shared Property CurrentName As String
        Get
            Try
                Return New IniFile(Preferences.FilePath).ValueOr(PreferencesSection, EngineKey, "")
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(Value As String)
            Value = If(Value, "").Trim
            ' Returning early on an unchanged name skips the disk write and the Changed event.
            If String.Equals(Value, CurrentName, StringComparison.CurrentCultureIgnoreCase) Then Return
            Try
                Dim Book As New IniFile(Preferences.FilePath)
                If Value = "" Then
                    Book.Remove(PreferencesSection, EngineKey)
                Else
                    Book.Value(PreferencesSection, EngineKey) = Value
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(Preferences.FilePath))
                If Book.Save(True) Then RaiseEvent Changed()
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The engine in use: the one CurrentName names, or while that is not in the folder the
    ''' first starter that is, or else the first engine; Nothing when there are none.
    ''' </summary>
    Public Shared Function Current() As SearchEngine
        Dim Engines As List(Of SearchEngine) = All()
        Dim Named As String = CurrentName
        Dim Chosen As SearchEngine = Engines.Find(Function(E) String.Equals(E.Name, Named, StringComparison.CurrentCultureIgnoreCase))
        If Chosen IsNot Nothing Then Return Chosen
        For Each One As SearchStarter In Starters.OrderBy(Function(S) S.InSet)
            Chosen = Engines.Find(Function(E) String.Equals(E.Name, One.Name, StringComparison.CurrentCultureIgnoreCase))
            If Chosen IsNot Nothing Then Return Chosen
        Next
        Return Engines.FirstOrDefault
    End Function

    ''' <summary>
    ''' Why Name cannot be the name of a new engine, "" when it can.
    ''' </summary>
    Public Shared Function NameProblem(Name As String) As String
        Dim Said As String = If(Name, "").Trim
        If Said = "" Then Return "The search engine needs a name."
        If Said.IndexOfAny(Path.GetInvalidFileNameChars) >= 0 Then Return "A name cannot hold any of \ / : * ? "" < > |."
        If Said.EndsWith(".") Then Return "A name cannot end with a dot."
        If All().Exists(Function(E) String.Equals(E.Name, Said, StringComparison.CurrentCultureIgnoreCase)) Then Return "There is already a search engine called " & Said & "."
        Return ""
    End Function

    ''' <summary>
    ''' Makes an engine. Returns the path of its shortcut, or "" with the reason in Said.
    ''' </summary>
    Public Shared Function Create(Name As String, Template As String, ByRef Said As String) As String
        Said = SearchEngineDialog.WhyNot(Name, Template)
        If Said <> "" Then Return ""
        Dim Where As String = Ready()
        If Where = "" Then
            Said = "The Search Engines folder could not be made."
            Return ""
        End If
        Dim Made As String = Written(Where, Name.Trim, SearchRules.Normalized(Template))
        If Made = "" Then
            Said = "The search engine " & Name.Trim & " could not be written in " & Where & "."
            Return ""
        End If
        RaiseEvent Changed()
        Return Made
    End Function

    ''' <summary>
    ''' Puts an engine's shortcut in the Recycle Bin (or, on a drive without one, deletes it).
    ''' False with the reason in Said when it could not.
    ''' </summary>
    Public Shared Function Delete(Engine As SearchEngine, ByRef Said As String) As Boolean
        Said = ""
        If Engine Is Nothing OrElse Not File.Exists(Engine.Pathname) Then
            Said = "That search engine is no longer in the Search Engines folder."
            Return False
        End If
        Try
            FenreVel.ToRecycleBin(Engine.Pathname)
        Catch ex As Exception
            Said = Engine.Name & " could not be deleted: " & ex.Message
            Return False
        Finally
            RaiseEvent Changed()
        End Try
        Return True
    End Function

    ''' <summary>The starter engines that are not in the folder, by name.</summary>
    Public Shared Function MissingStarters() As List(Of SearchStarter)
        Dim Engines As List(Of SearchEngine) = All()
        Return Starters.Where(Function(S) Not Engines.Exists(Function(E) String.Equals(E.Name, S.Name, StringComparison.CurrentCultureIgnoreCase))).
            OrderBy(Function(S) S.InSet).ToList
    End Function

    ''' <summary>Puts back the starter engines that are not in the folder.</summary>
    Public Shared Sub RestoreStarters()
        Dim Where As String = Ready()
        If Where = "" Then Return
        Dim Any As Boolean = False
        For Each One As SearchStarter In MissingStarters()
            If Written(Where, One.Name, One.Template) <> "" Then Any = True
        Next
        If Any Then RaiseEvent Changed()
    End Sub

    ' Writes the shortcut Name.url holding Template; its path, or "" when it could not be written.
    Private Shared Function Written(Where As String, Name As String, Template As String) As String
        Dim Target As String = Path.Combine(Where, Name & ".url")
        Return If(UrlFile.SetValue(Target, "URL", Template), Target, "")
    End Function

End Class
