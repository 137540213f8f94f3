Imports System
Imports System.IO

''' <summary>Finds and throws away the work that renders leave behind in the app's own
''' folder. Each render has its own folder there, and an owner file in it names what the
''' render was made for.</summary>
Public NotInheritable Class RenderWork
	''' <summary>The most render folders one cleaning looks at.</summary>
	Public Const MostLooked As Integer = 300

	''' <summary>A render's files that have not changed for this long are thrown away.</summary>
	Public Shared ReadOnly StaleAfter As TimeSpan = TimeSpan.FromDays(30)

	''' <summary>Half-finished files (.part, .graph, .txt, Ready...) that have not changed for
	''' this long are thrown away.</summary>
	Public Shared ReadOnly HalfStaleAfter As TimeSpan = TimeSpan.FromDays(1)

	''' <summary>A folder that owns nothing is thrown away when nothing in it has changed for
	''' this long.</summary>
	Public Shared ReadOnly UnownedAfter As TimeSpan = TimeSpan.FromDays(7)

	Private Sub New()
	End Sub

	''' <summary>Where the renders live, if set; "" for the default folder.</summary>
	Public Shared Property Root As String = ""

	''' <summary>Where the renders live; the Root if one is set, else a folder under the
	''' local application data.</summary>
	Public Shared Function RootFolder() As String
		' A set Root wins over the default folder, so a caller can aim the cleaning elsewhere.
		If Root <> "" Then Return Root
		Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Desktop Minder", "Renders")
	End Function

	''' <summary>Throws away the old render work inside RootFolder(); the count of what has
	''' gone. When Busy answers True, cleaning stops at once.</summary>
	Public Shared Function Clean(Busy As Func(Of Boolean)) As Integer
		Return Clean(RootFolder, DateTime.UtcNow, Busy)
	End Function

	''' <summary>The one that does the work, for a given folder at a given now.</summary>
	Public Shared Function Clean(Where As String, Now_ As DateTime, Busy As Func(Of Boolean)) As Integer
		Dim Count As Integer = 0
		Try
			' A missing or empty folder means nothing has gone; any failure while listing ends the
			' cleaning with the count so far.
			If String.IsNullOrEmpty(Where) OrElse Not Directory.Exists(Where) Then Return 0
			Dim Looked As Integer = 0
			For Each Folder In Directory.EnumerateDirectories(Where)
				' Busy is asked before each folder, so a stop keeps what has already gone; Nothing
				' never stops.
				If Busy IsNot Nothing AndAlso Busy() Then Return Count
				Looked += 1
				' Looked counts before the check, so at most MostLooked folders are cleaned and
				' the next one ends the loop.
				If Looked > MostLooked Then Exit For
				Try
					Count += CleanOne(Folder, Now_)
				Catch ex As Exception
					' One render that cannot be cleaned just waits
				End Try
			Next
		Catch ex As Exception
		End Try
		Return Count
	End Function

	''' <summary>One folder: thrown away whole when it owns nothing for long enough, when what
	''' its owner file names is gone, or when a build has no instructions left; else its
	''' files that have gone stale. The count of folders or files that went.</summary>
	Private Shared Function CleanOne(Folder As String, Now_ As DateTime) As Integer
		' What the folder owns
		Dim Owner As String = Path.Combine(Folder, "Owner.dmowner")
		Dim What As String = ""
		Try
			' An owner file that cannot be read counts as owning nothing, so that folder goes
			' after UnownedAfter.
			If File.Exists(Owner) Then What = File.ReadAllText(Owner).Trim
		Catch ex As Exception
			'Doesn't much matter
		End Try
		If What = "" Then
			' Nothing owns it; a folder still being written into is left alone
			If Now_ - Newest(Folder) < UnownedAfter Then Return 0
			Return Gone(Folder)
		End If

		' Where what it was made for no longer is, it goes whole
		Dim GroupDir As String = Path.GetDirectoryName(What)
		' A name with no folder part, or a drive root, gives no GroupDir, so the folder goes
		' whole.
		If String.IsNullOrEmpty(GroupDir) OrElse Not Directory.Exists(GroupDir) Then Return Gone(Folder)
		If String.Equals(Path.GetFileName(What), "Build.mp4", StringComparison.OrdinalIgnoreCase) AndAlso VideoFolder.InstructionsOf(GroupDir) = "" Then _
		 Return Gone(Folder)

		' Else its files go when they have gone stale; half-finished ones sooner
		Dim Removed As Integer = 0
		' Only the folder's own files are looked at; folders inside it stay.
		For Each One In Directory.EnumerateFiles(Folder)
			Dim Name As String = Path.GetFileName(One)
			' The owner file always stays, so a folder keeps its owner while its files age out.
			If String.Equals(Name, "Owner.dmowner", StringComparison.OrdinalIgnoreCase) Then Continue For
			' Now_ must be UTC to match these times; Clean(Busy) passes DateTime.UtcNow.
			Dim Since As TimeSpan = Now_ - File.GetLastWriteTimeUtc(One)
			' ".part" is looked for anywhere in the name, so "a.part3" counts as half-finished
			' too.
			Dim Waiting As Boolean = Name.IndexOf(".part", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
			 Name.EndsWith(".graph", StringComparison.OrdinalIgnoreCase) OrElse Name.EndsWith(".txt", StringComparison.OrdinalIgnoreCase) OrElse
			 Name.StartsWith("Ready", StringComparison.OrdinalIgnoreCase)
			' A .txt written 2 days ago goes; an .mp4 written 2 days ago waits until 30 days.
			If Since < If(Waiting, HalfStaleAfter, StaleAfter) Then Continue For
			Try
				File.Delete(One)
				Removed += 1
			Catch ex As Exception
			End Try
		Next
		' Here each file counts 1, while a folder gone whole counts 1 in all.
		Return Removed
	End Function

	''' <summary>The most recent moment a folder or a file in it was changed.</summary>
	Private Shared Function Newest(Folder As String) As DateTime
		Dim LastChange As DateTime = Directory.GetLastWriteTimeUtc(Folder)
		For Each One In Directory.EnumerateFiles(Folder)
			Dim Changed As DateTime = File.GetLastWriteTimeUtc(One)
			If Changed > LastChange Then LastChange = Changed
		Next
		Return LastChange
	End Function

	''' <summary>Deletes the folder with its files; 1 if it went, else 0.</summary>
	Private Shared Function Gone(Folder As String) As Integer
		Try
			Directory.Delete(Folder, True)
			Return 1
		Catch ex As Exception
			Return 0
		End Try
	End Function
End Class
