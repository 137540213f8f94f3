' Keeps a snapshot of each folder's entries on disk so a folder can be listed without reading the
' drive again. Keep writes the folder path as given on the first line, then one "D" or "F", a tab
' and the entry name per line. Kept reads those lines back as DirectoryInfo and FileInfo objects
' under the path it is given. Has checks whether a listing exists and Forget deletes it. Every
' file access takes the shared Gate lock, and failures are swallowed, so a missing listing simply
' means reading the folder again.
Imports System.Security.Cryptography


''' <summary>Keeps a folder's listing in a file of its own, named by a hash of the folder's path.</summary>
Public NotInheritable Class Listings

	''' <summary>
	''' One process-wide lock, so a listing is never read or checked while it is being rewritten.
	''' </summary>
	Private Shared ReadOnly Gate As New Object()

	Private Sub New()
	End Sub

	Private Shared Function Folder() As String
		Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder", "Listings")
	End Function

	Private Shared Function FileFor(FolderPath As String) As String
		' Leading and trailing blanks, trailing separators and case are dropped, so "C:\Music\"
		' and "c:\music" hash to the same file.
		Dim Key As String = FolderPath.Trim.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar).ToLowerInvariant
		Dim Hash As String
		Using Sha As SHA1 = SHA1.Create()
			Hash = FenreVel.Net48.ToHexString(Sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key)))
		End Using
		Return IO.Path.Combine(Folder(), Hash & ".txt")
	End Function

	Public Shared Sub Keep(FolderPath As String, Entries As IEnumerable(Of IO.FileSystemInfo))
		If String.IsNullOrWhiteSpace(FolderPath) OrElse Entries Is Nothing Then Return
		Try
			' The lines are built before the lock is taken, so enumerating Entries never holds up
			' other callers.
			Dim Lines As New List(Of String) From {FolderPath}
			For Each Entry In Entries
				If TypeOf Entry Is IO.DirectoryInfo Then
					Lines.Add("D" & vbTab & Entry.Name)
				Else
					Lines.Add("F" & vbTab & Entry.Name)
				End If
			Next
			SyncLock Gate
				IO.Directory.CreateDirectory(Folder())
				Dim Path As String = FileFor(FolderPath)
				' The text is written in full to a ".writing" file beside the listing and only
				' then moved into place.
				Dim Temp As String = Path & ".writing"
				IO.File.WriteAllLines(Temp, Lines, System.Text.Encoding.UTF8)
				FenreVel.Net48.MoveFile(Temp, Path, True)
			End SyncLock
		Catch ex As Exception
			' Best effort only. A listing forgone is just a drive read.
		End Try
	End Sub

	Public Shared Function Kept(FolderPath As String) As List(Of IO.FileSystemInfo)
		If String.IsNullOrWhiteSpace(FolderPath) Then Return Nothing
		Try
			Dim Lines As String()
			SyncLock Gate
				Dim Path As String = FileFor(FolderPath)
				' Nothing means no listing at all, while a listing with only its header line gives
				' an empty list.
				If Not IO.File.Exists(Path) Then Return Nothing
				Lines = IO.File.ReadAllLines(Path, System.Text.Encoding.UTF8)
			End SyncLock
			If Lines.Length = 0 Then Return Nothing
			Dim Result As New List(Of IO.FileSystemInfo)
			' Starts at 1 to skip the stored folder path; entries are rebuilt under the FolderPath
			' passed in.
			For L As Integer = 1 To Lines.Length - 1
				Dim Line As String = Lines(L)
				Dim Tab As Integer = Line.IndexOf(vbTab)
				' Lines with no tab, or with the tab first, carry no kind letter and are skipped;
				' the name is everything after the first tab.
				If Tab >= 1 Then
					Dim Name As String = Line.Substring(Tab + 1)
					If Name <> "" Then
						Dim P As String = IO.Path.Combine(FolderPath, Name)
						' Only "D" makes a folder, and any other letter is read as a file.
						If Line(0) = "D"c Then
							Result.Add(New IO.DirectoryInfo(P))
						Else
							Result.Add(New IO.FileInfo(P))
						End If
					End If
				End If
			Next
			Return Result
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	Public Shared Function Has(FolderPath As String) As Boolean
		Try
			SyncLock Gate
				Return Not String.IsNullOrWhiteSpace(FolderPath) AndAlso IO.File.Exists(FileFor(FolderPath))
			End SyncLock
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Shared Sub Forget(FolderPath As String)
		Try
			SyncLock Gate
				Dim Path As String = FileFor(FolderPath)
				If IO.File.Exists(Path) Then IO.File.Delete(Path)
			End SyncLock
		Catch ex As Exception
		End Try
	End Sub

End Class
