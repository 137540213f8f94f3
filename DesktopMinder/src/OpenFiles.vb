Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Uses the Windows Restart Manager to name the programs that hold a folder's files open.
''' </summary>
Friend NotInheritable Class OpenFiles

    ' The most files of a folder that are looked at
    Private Const MostFiles As Integer = 60

    ''' <summary>
    ''' These two structures must match the layout rstrtmgr.dll writes, field for field and with
    ''' the same fixed string sizes. Any change shifts every field that follows.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RmUniqueProcess
        Public ProcessId As Integer
        Public StartTime As System.Runtime.InteropServices.ComTypes.FILETIME
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure RmProcessInfo
        Public Process As RmUniqueProcess
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public AppName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public ServiceShortName As String
        Public ApplicationType As Integer
        Public AppStatus As UInteger
        Public SessionId As UInteger
        <MarshalAs(UnmanagedType.Bool)> Public Restartable As Boolean
    End Structure

    Private Declare Unicode Function RmStartSession Lib "rstrtmgr.dll" (ByRef Session As UInteger,
                                                                        ByVal Flags As Integer,
                                                                        ByVal Key As StringBuilder) As Integer

    Private Declare Function RmEndSession Lib "rstrtmgr.dll" (ByVal Session As UInteger) As Integer

    Private Declare Unicode Function RmRegisterResources Lib "rstrtmgr.dll" (ByVal Session As UInteger,
                                                                             ByVal Files As UInteger,
                                                                             ByVal FileNames() As String,
                                                                             ByVal Apps As UInteger,
                                                                             ByVal Applications() As RmUniqueProcess,
                                                                             ByVal Services As UInteger,
                                                                             ByVal ServiceNames() As String) As Integer

    Private Declare Function RmGetList Lib "rstrtmgr.dll" (ByVal Session As UInteger,
                                                           ByRef Needed As UInteger,
                                                           ByRef Count As UInteger,
                                                           <[In], Out> ByVal Affected() As RmProcessInfo,
                                                           ByRef Reasons As UInteger) As Integer

    Private Sub New()
    End Sub

    ' Who has the files of a folder open, each file with who has it held, so a
    ' move that would fail can say why. Nothing when the folder holds too many
    ' files to look at in time.
    Friend Shared Function Holding(ByVal Folder As String) As List(Of String)
        Dim Who As New List(Of String)
        Try
            If String.IsNullOrWhiteSpace(Folder) OrElse Not Directory.Exists(Folder) Then Return Who
            ' Taking one file past MostFiles shows that the folder is too big, without listing
            ' all of its files. Every file costs its own Restart Manager session.
            Dim Kept As List(Of String) = Directory.EnumerateFiles(Folder, "*", SearchOption.AllDirectories) _
                                                   .Take(MostFiles + 1).ToList()
            If Kept.Count > MostFiles Then Return Who
            For Each File As String In Kept
                Dim Holders As List(Of String) = WhoHolds(File)
                If Holders.Count > 0 Then
                    ' For Folder "C:\Notes\" and file "C:\Notes\a\b.txt", this gives "a\b.txt"
                    ' followed by the holders in brackets. The trailing "\" is trimmed first,
                    ' so both folder spellings give the same cut.
                    Who.Add(File.Substring(Folder.TrimEnd("\"c).Length + 1) & " (" &
                            String.Join(", ", Holders) & ")")
                End If
            Next
        Catch ex As Exception
            ' Guessing who has the folder open is a help, not the thing asked for.
        End Try
        Return Who
    End Function

    ' The programs holding a file open now, by name of program. Empty when
    ' there are none, or when the asking did not work.
    Private Shared Function WhoHolds(ByVal FullPath As String) As List(Of String)
        Dim Who As New List(Of String)
        Dim Session As UInteger = 0
        Dim Key As New StringBuilder(64)
        Try
            ' A session that never started returns here, before the Try whose Finally ends the
            ' session.
            If RmStartSession(Session, 0, Key) <> 0 Then Return Who
        Catch ex As Exception
            Return Who
        End Try
        Try
            If RmRegisterResources(Session, 1, {FullPath}, 0, Nothing, 0, Nothing) <> 0 Then Return Who
            Dim Needed As UInteger = 0
            Dim TooMany As UInteger = 0
            Dim Why As UInteger = 0
            ' The first call passes no room, so it only learns how many entries are needed.
            ' The list is only fetched a second time when it answers 234 and Needed is above
            ' zero.
            If RmGetList(Session, Needed, TooMany, Nothing, Why) = 234 AndAlso Needed > 0 Then
                Dim Room(CInt(Needed) - 1) As RmProcessInfo
                ' TooMany goes in as the size of Room and comes back as the number of entries
                ' actually filled. The loop uses that number, not Needed.
                TooMany = Needed
                If RmGetList(Session, Needed, TooMany, Room, Why) = 0 Then
                    For At As Integer = 0 To CInt(TooMany) - 1
                        Dim Name As String = (Room(At).AppName & "").Trim()
                        If Name = "" Then Name = "process " & Room(At).Process.ProcessId
                        ' Several processes of one program give one name only.
                        If Not Who.Contains(Name) Then Who.Add(Name)
                    Next
                End If
            End If
        Catch ex As Exception
            ' Who is behind the file is not worth a fuss.
        Finally
            Try
                RmEndSession(Session)
            Catch ex As Exception
                ' End of the asking; nothing is left over.
            End Try
        End Try
        Return Who
    End Function

End Class
