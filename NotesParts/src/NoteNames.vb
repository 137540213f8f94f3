Option Strict On
Imports System.IO
Imports System.Globalization

Public NotInheritable Class NoteNames

Private Sub New
	End Sub

	''' <summary>This folder's name for a note created on the given moment, "Note yyyy-MM-dd HH.mm (#).ext"</summary>
	Public Shared Function Fresh(ByVal Folder As String, ByVal Moment As Date,
			Optional ByVal Extension As String = ".txt") As String
		' Uses a literal dot because Windows forbids colons in file names. The invariant culture
		' keeps the digits the same in every locale.
		Dim Name As String = "Note " & Moment.ToString("yyyy-MM-dd HH'.'mm", CultureInfo.InvariantCulture)
		Dim Candidate As String = Path.Combine(Folder, Name & Extension), Number As Integer = 2
		' Folders are also checked, so a folder with the same name is never returned.
		While File.Exists(Candidate) OrElse Directory.Exists(Candidate)
		'	Ensure uniqueness by adding " (#)" before the extension.
		'	Not thread safe with creation.
			Candidate = Path.Combine(Folder, Name & " (" & Number & ")" & Extension)
			Number += 1
		End While
		Return Candidate
	End Function
End Class
