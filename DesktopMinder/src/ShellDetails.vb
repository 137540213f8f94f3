Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Reads the Windows shell's own panel of columns: the Details-pane info
''' Windows already keeps for any folder - Title, Comments, Contributing
''' artists, Language, plus everything Windows itself gathered for the
''' type. Asks the shell itself, one folder at a time.
''' </summary>
''' <remarks>
''' The column names and their indices are discovered once for the process
''' from the first folder that binds, and shared by every reader.
''' </remarks>
Public Class ShellDetails
    'a run this long of empty column names marks the end of the columns
    Private Const Barren As Integer = 64

    ''' <summary>
    ''' Stays Nothing until some folder yields at least one column name, so a failed discovery is
    ''' retried on the next call.
    ''' </summary>
    Private Shared Indices As Dictionary(Of String, Integer) = Nothing
    ''' <summary>
    ''' Only one reader is cached: asking for a different folder replaces it, and the previous
    ''' reader is dropped.
    ''' </summary>
    Private Shared Last As ShellDetails = Nothing
    Private Shared LastWhere As String = ""


    Private ReadOnly Where As String
    Private Folder As Shell32.Folder
    Private Bound As Boolean = False


    Public Sub New(ByVal FolderPath As String)
        MyBase.New()
        Me.Where = FolderPath
    End Sub


    ''' <summary>
    ''' The reader for a directory, created once and kept: the last reader
    ''' is kept and a request for the same folder takes it.
    ''' </summary>
    Public Shared Function For_(ByVal FolderPath As String) As ShellDetails
        If String.IsNullOrWhiteSpace(FolderPath) Then Return Nothing
        ' Paths that differ only in case share one reader, but a different spelling, such as a
        ' trailing backslash, builds a new one.
        If Not Last Is Nothing AndAlso
            String.Equals(LastWhere, FolderPath, StringComparison.OrdinalIgnoreCase) Then Return Last
        Last = New ShellDetails(FolderPath)
        LastWhere = FolderPath
        Return Last
    End Function

    ''' <summary>
    ''' One cell of the Details table: the requested column of one file.
    ''' Any failure - no file, the column was never discovered, the shell
    ''' has nothing there - answers "", never a throw.
    ''' </summary>
    Public Shared Function Of_(ByVal FullPath As String,
                               ByVal ColumnName As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) OrElse Not File.Exists(FullPath) Then Return ""
            ' GetDirectoryName gives Nothing for a root path, so For_ returns Nothing and the
            ' answer is "".
            Dim With_ As ShellDetails = For_(Path.GetDirectoryName(FullPath))
            If With_ Is Nothing Then Return ""
            Return With_.Value(Path.GetFileName(FullPath), ColumnName)
        Catch ex As Exception
            Return ""
        End Try
    End Function


    Private Function Reader() As Shell32.Folder
        If Bound Then Return Folder
        ' Set before the attempt, so a bind that fails is never retried and Available stays False
        ' for this reader's lifetime.
        Bound = True
        Try
            Dim Shell_ As Shell32.Shell = CType(Activator.CreateInstance(
                Marshal.GetTypeFromCLSID(New Guid("13709620-C279-11CE-A49E-444553540000"))), Shell32.Shell)
            Folder = Shell_.NameSpace(Where)
            Discover(Folder)
        Catch ex As Exception
            Folder = Nothing
        End Try
        Return Folder
    End Function


    Private Shared Sub Discover(ByVal From_ As Shell32.Folder)
        ' The first folder that yields names decides the indices for the whole process, and later
        ' folders never rescan.
        If Not Indices Is Nothing OrElse From_ Is Nothing Then Return
        Dim Columns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim Which As Integer = 0
            Dim Hollow As Integer = 0
            ' Scanning stops 64 indices past the last named column. For example, if the last name
            ' is at 300, indices 301 to 364 are read and then the loop ends.
            Do While Hollow < Barren
                ' With no item, GetDetailsOf answers the column's heading rather than a value.
                Dim Name As String = From_.GetDetailsOf(Nothing, Which)
                If Not Name = "" Then
                    Hollow = 0
                    ' A repeated heading keeps its lowest index.
                    If Not Columns.ContainsKey(Name) Then Columns(Name) = Which
                Else
                    Hollow = Hollow + 1
                End If
                Which = Which + 1
            Loop
        Catch ex As Exception
        End Try
        If Columns.Count > 0 Then Indices = Columns
    End Sub

    ''' <summary>
    ''' Discovery with no real folder yet, from the program's own folder.
    ''' Does nothing once the names are known.
    ''' </summary>
    Private Shared Sub LearnTheNames()
        If Not Indices Is Nothing Then Return
        Try
            Discover(CType(Activator.CreateInstance(
                Marshal.GetTypeFromCLSID(New Guid("13709620-C279-11CE-A49E-444553540000"))), Shell32.Shell).
                    NameSpace(Application.StartupPath))
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' True once this folder has been bound and the shell answered.
    ''' </summary>
    Public ReadOnly Property Available() As Boolean
        Get
            Return Not Reader() Is Nothing
        End Get
    End Property

    Public Shared Function Knows(ByVal ColumnName As String) As Boolean
        LearnTheNames()
        Return Not Indices Is Nothing AndAlso Indices.ContainsKey(ColumnName)
    End Function

    Public Function Value(ByVal FileName As String,
                          ByVal ColumnName As String) As String
        ' This runs before Reader, so the names normally come from the program's own folder rather
        ' than this one.
        LearnTheNames()
        If Indices Is Nothing Then Return ""
        Dim Column As Integer
        ' Column names match without regard to case.
        If Not Indices.TryGetValue(ColumnName, Column) Then Return ""
        Dim From_ As Shell32.Folder = Reader()
        If From_ Is Nothing Then Return ""
        Try
            ' ParseName takes a name relative to this folder, not a full path.
            Dim Item As Shell32.FolderItem = From_.ParseName(FileName)
            If Item Is Nothing Then Return ""
            Return Plain(From_.GetDetailsOf(Item, Column))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A value as Explorer shows it - without the invisible characters the
    ''' shell wraps around a value to keep its direction when it is written
    ''' out right to left.
    ''' </summary>
    Private Shared Function Plain(ByVal Said As String) As String
        If String.IsNullOrEmpty(Said) Then Return ""
        Dim Kept As New Text.StringBuilder(Said.Length)
        For Each Letter As Char In Said
            Select Case AscW(Letter)
                Case &H200E, &H200F, &H202A To &H202E, &H2066 To &H2069
                    'left-to-right and right-to-left marks, embedding and
                    'override marks, the isolate marks - formatting only
                Case Else
                    Kept.Append(Letter)
            End Select
        Next
        ' Trimming after the marks are removed also drops spaces that sat between a mark and the
        ' text.
        Return Kept.ToString.Trim
    End Function

End Class
