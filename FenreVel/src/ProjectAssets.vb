Imports System.Globalization
Imports System.IO

''' <summary> Brings loose files into a project folder, a file of identical size and modification time shares the existing file instead of a second copy, a different file with the same name gets the next free numbered name.
''' </summary>

Public NotInheritable Class ProjectAssets

	Private Sub New()
	End Sub

	''' <summary> Copies Source into Folder and answers the path of the copy, a Source already inside Folder (or an empty Folder) answers Source as it is, an existing file of the same size and modification time is shared, a different file with the same name gets the next free numbered name.
	''' </summary>

	Public Shared Function Bring(SourcePath As String, Folder As String) As String

		Dim Source = Path.GetFullPath(SourcePath)
		' An empty Folder answers Source as a full path, with nothing copied.
		If String.IsNullOrWhiteSpace(Folder) Then Return Source
		Directory.CreateDirectory(Folder)

		' The trailing separator keeps a sibling such as "Assets2" from counting as inside
		' "Assets".
		Dim Prefix = Path.GetFullPath(Folder).TrimEnd("\"c) & "\"
		If Source.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) Then Return Source

		Dim Original As New FileInfo(Source)
		Dim BaseName = Path.GetFileNameWithoutExtension(Source)
		Dim Extension = Path.GetExtension(Source)
		Dim Target = Path.Combine(Folder, Path.GetFileName(Source))
		Dim Number = 2
		While File.Exists(Target)
			Dim Present As New FileInfo(Target)
			' Only length and UTC modification time are compared, never content.
			If Present.Length = Original.Length AndAlso Present.LastWriteTimeUtc = Original.LastWriteTimeUtc Then Return Target
			' The first clash gives "Name (2).ext", the next "Name (3).ext".
			Target = Path.Combine(Folder, BaseName & " (" & Number.ToString(CultureInfo.InvariantCulture) & ")" & Extension)
			Number += 1
		End While

		'Write the copy to an unreserved name first, the rename onto Target happens
		'directly afterwards.
		Dim Part = Target & "." & Guid.NewGuid().ToString("N") & ".part"
		Try
			File.Copy(Source, Part, True)
			' Copying the modification time lets a later Bring recognise this copy as the same file.
			File.SetLastWriteTimeUtc(Part, Original.LastWriteTimeUtc)
			' The move does not overwrite, so it throws if Target appeared in the meantime.
			File.Move(Part, Target)
		Catch
			File.Delete(Part)
			Throw
		End Try
		Return Target

	End Function

	''' <summary> Brings the file in the background, the asynchronous form of Bring.
	''' </summary>

	Public Shared Async Function BringAsync(SourcePath As String, Folder As String) As Task(Of String)

		Return Await Task.Run(Function() Bring(SourcePath, Folder))

	End Function

End Class
