' Stand-in for the Windows shell's Recycle Bin (a delete that can be undone, the bin's folder of
' items with where each came from, and emptying it), which is not there under Mono. It keeps the
' freedesktop.org Trash in the user's home, as the desktops of Linux do: an item goes into
' Trash/files under a free name, and Trash/info holds a .trashinfo beside it naming the path it was
' deleted from and when.
Imports System.IO

''' <summary>The user's Trash: items put in, listed with where they came from, and emptied.</summary>
Public NotInheritable Class TrashCan

    Private Sub New()
    End Sub

    ''' <summary>One item in the Trash: its name when it was deleted, where it is now, and the folder it came from.</summary>
    Public NotInheritable Class Item
        Public ReadOnly Name As String, Path As String, CameFrom As String
        Public Sub New(NewName As String, NewPath As String, NewCameFrom As String)
            Name = NewName : Path = NewPath : CameFrom = NewCameFrom
        End Sub
    End Class

    ''' <summary>The Trash folder: Trash in the user's data folder.</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Trash")
        End Get
    End Property

    Private Shared ReadOnly Property Files As String
        Get
            Return IO.Path.Combine(Folder, "files")
        End Get
    End Property

    Private Shared ReadOnly Property Infos As String
        Get
            Return IO.Path.Combine(Folder, "info")
        End Get
    End Property

    ''' <summary>Moves a file or folder into the Trash, noting where it came from; throws when it cannot.</summary>
    Public Shared Sub Put(FullPath As String)
        Dim Full As String = IO.Path.GetFullPath(FullPath).TrimEnd(IO.Path.DirectorySeparatorChar)
        Directory.CreateDirectory(Files)
        Directory.CreateDirectory(Infos)
        Dim Stem As String = IO.Path.GetFileNameWithoutExtension(Full), Ending As String = IO.Path.GetExtension(Full)
        Dim Name As String = IO.Path.GetFileName(Full)
        Dim Number As Integer = 1
        ' The info file is made first, with CreateNew, so two deletes never take one name.
        Do
            Try
                Using Info As New FileStream(IO.Path.Combine(Infos, Name & ".trashinfo"), FileMode.CreateNew, FileAccess.Write)
                    Using Said As New StreamWriter(Info)
                        Said.Write("[Trash Info]" & vbLf & "Path=" & String.Join("/", Full.Split("/"c).Select(AddressOf Uri.EscapeDataString)) & vbLf &
                                   "DeletionDate=" & Date.Now.ToString("yyyy-MM-ddTHH:mm:ss") & vbLf)
                    End Using
                End Using
                If Not File.Exists(IO.Path.Combine(Files, Name)) AndAlso Not Directory.Exists(IO.Path.Combine(Files, Name)) Then Exit Do
                File.Delete(IO.Path.Combine(Infos, Name & ".trashinfo"))
            Catch ex As IOException When File.Exists(IO.Path.Combine(Infos, Name & ".trashinfo"))
            End Try
            Number += 1
            Name = Stem & "." & Number.ToString() & Ending
        Loop
        Try
            If Directory.Exists(Full) Then
                Microsoft.VisualBasic.FileIO.FileSystem.MoveDirectory(Full, IO.Path.Combine(Files, Name))
            Else
                File.Move(Full, IO.Path.Combine(Files, Name))
            End If
        Catch
            File.Delete(IO.Path.Combine(Infos, Name & ".trashinfo"))
            Throw
        End Try
    End Sub

    ''' <summary>What is in the Trash, each with the name and folder it was deleted from; an item with no readable info comes from nowhere known.</summary>
    Public Shared Function Items() As List(Of Item)
        Dim Found As New List(Of Item)
        If Not Directory.Exists(Files) Then Return Found
        For Each One As String In Directory.EnumerateFileSystemEntries(Files)
            Dim Was As String = ""
            Try
                For Each Line As String In File.ReadAllLines(InfoOf(One))
                    If Line.StartsWith("Path=", StringComparison.Ordinal) Then Was = Uri.UnescapeDataString(Line.Substring(5).Trim())
                Next
            Catch ex As Exception
            End Try
            Found.Add(New Item(If(Was = "", IO.Path.GetFileName(One), IO.Path.GetFileName(Was)), One,
                               If(Was = "", "", IO.Path.GetDirectoryName(Was))))
        Next
        Return Found
    End Function

    ''' <summary>The .trashinfo of an item in the Trash, or "" for a path that is not in it.</summary>
    Public Shared Function InfoOf(FullPath As String) As String
        If String.IsNullOrEmpty(FullPath) OrElse Not String.Equals(IO.Path.GetDirectoryName(FullPath), Files, StringComparison.Ordinal) Then Return ""
        Return IO.Path.Combine(Infos, IO.Path.GetFileName(FullPath) & ".trashinfo")
    End Function

    ''' <summary>Deletes everything in the Trash for good; True when it is empty.</summary>
    Public Shared Function Empty() As Boolean
        Try
            For Each One As Item In Items()
                If Directory.Exists(One.Path) Then Directory.Delete(One.Path, True) Else File.Delete(One.Path)
                If File.Exists(InfoOf(One.Path)) Then File.Delete(InfoOf(One.Path))
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
