Imports System.Text.RegularExpressions

''' <summary>
''' Which part of a web page was chosen, so the same part can be told not
''' to come back again; where to find it, and the words it held, as the user
''' saw them.
''' </summary>
Public Class SpamSelection

	''' <summary>How many letters of the words are kept.</summary>
	''' <remarks>
	''' This is nowhere near the whole piece, but one piece is more than enough
	''' to recall words for, and there can be many pieces set aside, so the
	''' words cost very little room.
	''' </remarks>
	Public Const Longest As Integer = 200

	''' <summary>
	''' Where to find what was chosen, as a CSS selector: one word of a tag,
	''' of a handle, or of a handle and then parts.
	''' </summary>
	Public Property InText As String = ""

	''' <summary>A short tag, to name what was chosen as, in a list of such things.</summary>
	Public Property InHeading As String = ""

	''' <summary>What the words become before they are kept: the spaces all made single ones, and only what is needed.</summary>
	Public Shared Function Tidied(Said As String) As String

		' Nothing, or only spaces, is kept as an empty.
		If String.IsNullOrWhiteSpace(Said) Then Return ""

		Dim nice = Regex.Replace(Said, "\s+", " ").Trim()

		'cut it down, at a place to break at, if there is too much
		If nice.Length > Longest Then
			' The last space at or before letter 200 is looked for; it is cut there only if that
			' leaves more than 100 letters, else straight at 200. A 300-letter text whose last
			' space before 200 is at 150 keeps 150 letters.
			Dim at = nice.LastIndexOf(" "c, Longest)
			nice = nice.Substring(0, If(at > 100, at, Longest)).Trim()
		End If

		Return nice
	End Function

End Class
