Imports System.IO
Imports System.Text

''' <summary>
''' A settings file in the INI form: [Section] lines, each followed by Key=Value lines. The file is
''' read whole when the object is made and written whole by Save; sections and keys keep the order
''' they were read or set in, and are matched without regard to case. A file that is not there reads
''' as empty; one that is there but cannot be read sets ReadFailed, so a caller never saves blank
''' values over it.
''' </summary>
Public Class IniFile

    Private ReadOnly Where As String
    Private ReadOnly Sections As New List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String))))
    Private Shape As Encoding = New UTF8Encoding(False)

    ''' <summary>True when the file is there but could not be read.</summary>
    Public ReadOnly Property ReadFailed As Boolean = False

    Public Sub New(FullPath As String)
        Where = If(FullPath, "")
        Try
            If Where = "" OrElse Not File.Exists(Where) Then Return
            Using Reader As New StreamReader(Where, Shape, True)
                Dim Lines As String() = Reader.ReadToEnd().Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
                ' A byte-order mark in the file decides how it is written back.
                If Reader.CurrentEncoding.GetPreamble().Length > 0 Then Shape = Reader.CurrentEncoding
                Dim Current As List(Of KeyValuePair(Of String, String)) = Nothing
                For Each Line As String In Lines
                    Dim Said As String = Line.Trim()
                    If Said = "" OrElse Said.StartsWith(";") OrElse Said.StartsWith("#") Then Continue For
                    If Said.StartsWith("[") AndAlso Said.EndsWith("]") Then
                        Current = Keyed(Said.Substring(1, Said.Length - 2).Trim(), True)
                    ElseIf Current IsNot Nothing AndAlso Said.Contains("=") Then
                        Dim At As Integer = Said.IndexOf("="c)
                        Put(Current, Said.Substring(0, At).Trim(), Said.Substring(At + 1).Trim())
                    End If
                Next
            End Using
        Catch Ex As Exception
            _ReadFailed = True
        End Try
    End Sub

    ''' <summary>The file this object reads and saves.</summary>
    Public ReadOnly Property FullPath As String
        Get
            Return Where
        End Get
    End Property

    ''' <summary>Whether there is anything to keep: at least one value in some section.</summary>
    Public ReadOnly Property Exists As Boolean
        Get
            Return Sections.Any(Function(S) S.Value.Count > 0)
        End Get
    End Property

    ''' <summary>The value under Key in Section, or "" when there is none. Setting it adds the section and the key as needed.</summary>
    Default Public Property Value(Section As String, Key As String) As String
        Get
            Return ValueOr(Section, Key, "")
        End Get
        Set(Said As String)
            Put(Keyed(Section, True), If(Key, "").Trim(), If(Said, ""))
        End Set
    End Property

    ''' <summary>The value under Key in Section, or Otherwise when the key is not there.</summary>
    Public Function ValueOr(Section As String, Key As String, Otherwise As String) As String
        Dim Entries As List(Of KeyValuePair(Of String, String)) = Keyed(Section, False)
        If Entries Is Nothing Then Return Otherwise
        Dim At As Integer = Entries.FindIndex(Function(E) String.Equals(E.Key, If(Key, "").Trim(), StringComparison.OrdinalIgnoreCase))
        Return If(At < 0, Otherwise, Entries(At).Value)
    End Function

    ''' <summary>The value read as True or False; anything else, or no value, gives Otherwise.</summary>
    Public Function BoolValue(Section As String, Key As String, Otherwise As Boolean) As Boolean
        Dim Said As Boolean
        If Boolean.TryParse(ValueOr(Section, Key, "").Trim(), Said) Then Return Said
        Return Otherwise
    End Function

    ''' <summary>The keys of a section, in file order, as a copy the caller may change.</summary>
    Public Function Keys(Section As String) As List(Of String)
        Dim Entries As List(Of KeyValuePair(Of String, String)) = Keyed(Section, False)
        If Entries Is Nothing Then Return New List(Of String)
        Return Entries.Select(Function(E) E.Key).ToList()
    End Function

    Public Sub Remove(Section As String, Key As String)
        Dim Entries As List(Of KeyValuePair(Of String, String)) = Keyed(Section, False)
        If Entries IsNot Nothing Then Entries.RemoveAll(Function(E) String.Equals(E.Key, If(Key, "").Trim(), StringComparison.OrdinalIgnoreCase))
    End Sub

    Public Sub RemoveSection(Section As String)
        Sections.RemoveAll(Function(S) String.Equals(S.Key, If(Section, "").Trim(), StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>Writes the file where it was read from. Safely writes a file beside it first and puts that in its place, so a reader never meets a half-written file. False when it could not be written.</summary>
    Public Function Save(Safely As Boolean) As Boolean
        Return SaveAs(Where, Safely)
    End Function

    ''' <summary>Writes the sections to Target; empty sections are left out.</summary>
    Public Function SaveAs(Target As String, Safely As Boolean) As Boolean
        Try
            If String.IsNullOrEmpty(Target) Then Return False
            Dim Text As New StringBuilder()
            For Each Section In Sections.Where(Function(S) S.Value.Count > 0)
                If Text.Length > 0 Then Text.Append(vbCrLf)
                Text.Append("[" & Section.Key & "]" & vbCrLf)
                For Each Entry In Section.Value
                    Text.Append(Entry.Key & "=" & Entry.Value & vbCrLf)
                Next
            Next
            Dim Folder As String = Path.GetDirectoryName(Path.GetFullPath(Target))
            If Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
            If Not Safely Then
                File.WriteAllText(Target, Text.ToString(), Shape)
                Return True
            End If
            Dim Aside As String = Target & ".saving"
            File.WriteAllText(Aside, Text.ToString(), Shape)
            If File.Exists(Target) Then
                File.Replace(Aside, Target, Nothing)
            Else
                File.Move(Aside, Target)
            End If
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Deletes the file at Target, clearing read-only first; True when it is gone.</summary>
    Public Function Delete(Target As String) As Boolean
        Try
            If File.Exists(Target) Then
                File.SetAttributes(Target, FileAttributes.Normal)
                File.Delete(Target)
            End If
            Return Not File.Exists(Target)
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Private Function Keyed(Section As String, Making As Boolean) As List(Of KeyValuePair(Of String, String))
        Dim Named As String = If(Section, "").Trim()
        Dim At As Integer = Sections.FindIndex(Function(S) String.Equals(S.Key, Named, StringComparison.OrdinalIgnoreCase))
        If At >= 0 Then Return Sections(At).Value
        If Not Making Then Return Nothing
        Dim Entries As New List(Of KeyValuePair(Of String, String))
        Sections.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))(Named, Entries))
        Return Entries
    End Function

    Private Shared Sub Put(Entries As List(Of KeyValuePair(Of String, String)), Key As String, Said As String)
        Dim At As Integer = Entries.FindIndex(Function(E) String.Equals(E.Key, Key, StringComparison.OrdinalIgnoreCase))
        If At >= 0 Then
            Entries(At) = New KeyValuePair(Of String, String)(Entries(At).Key, Said)
        Else
            Entries.Add(New KeyValuePair(Of String, String)(Key, Said))
        End If
    End Sub

End Class
