''' <summary> The inline media decision, film and sound play inline, the rest does not.
''' </summary>

Public NotInheritable Class Playback

	Private Sub New()
	End Sub

	''' <summary> Answers whether the file plays inline (film and sound).
	''' </summary>

	Public Shared Function Inline(FullPath As String) As Boolean

		' Each test looks up the kind on its own; any failure counts as neither film nor sound.
		Return IsFilm(FullPath) OrElse IsSound(FullPath)

	End Function

	''' <summary> Answers whether the file is sound material.
	''' </summary>

	Public Shared Function IsSound(FullPath As String) As Boolean

		Return KindOf(FullPath) = FileKind.Music

	End Function

	''' <summary> Answers whether the file is film material.
	''' </summary>

	Public Shared Function IsFilm(FullPath As String) As Boolean

		Return KindOf(FullPath) = FileKind.Videos

	End Function

	''' <summary> Answers whether the file plays inline (film and sound), identical to Inline yet named as a predicate.
	''' </summary>

	Public Shared Function IsMedia(FullPath As String) As Boolean

		Return Inline(FullPath)

	End Function

	Private Shared Function KindOf(FullPath As String) As FileKind

		Try
			' Any exception from the lookup reads as Unknown, so every predicate here answers
			' False instead of throwing.
			Return FileKinds.KindOf(FullPath, False)
		Catch Ex As Exception
			Return FileKind.Unknown
		End Try

	End Function

End Class
