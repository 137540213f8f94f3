Imports System.IO

''' <summary> The language vocabulary (full name plus ISO 639 2 and 639 1 codes), the naming table exists exactly once.
''' </summary>

Public NotInheritable Class Languages

	Private Sub New()
	End Sub

	''' <summary> (Full name, ISO 639 2, ISO 639 1), the table the whole family reads, full name first.
	''' </summary>

	Private Shared ReadOnly Table As (Name As String, Iso2 As String, Iso1 As String)() = New (String, String, String)() {("English", "eng", "en"), ("Spanish", "spa", "es"), ("French", "fre", "fr"), ("German", "ger", "de"), ("Italian", "ita", "it"), ("Portuguese", "por", "pt"), ("Dutch", "dut", "nl"), ("Russian", "rus", "ru"), ("Japanese", "jpn", "ja"), ("Chinese", "chi", "zh"), ("Korean", "kor", "ko"), ("Arabic", "ara", "ar"), ("Hindi", "hin", "hi"), ("Swedish", "swe", "sv"), ("Norwegian", "nor", "no"), ("Danish", "dan", "da"), ("Finnish", "fin", "fi"), ("Polish", "pol", "pl"), ("Czech", "cze", "cs"), ("Greek", "gre", "el"), ("Turkish", "tur", "tr"), ("Hebrew", "heb", "he"), ("Hungarian", "hun", "hu"), ("Latin", "lat", "la"), ("Ukrainian", "ukr", "uk"), ("Romanian", "rum", "ro"), ("Thai", "tha", "th"), ("Vietnamese", "vie", "vi"), ("Indonesian", "ind", "id"), ("Esperanto", "epo", "eo")}

	''' <summary> The full language names, the vocabulary a UI offers.
	''' </summary>

	Public Shared ReadOnly Property Names As IEnumerable(Of String)
		Get
			Return Table.Select(Function(T) T.Name)
		End Get
	End Property

	''' <summary> The ISO 639 2 code of a language, matched against the full name, the ISO 639 2 code, or the ISO 639 1 code, empty when unknown.
	''' </summary>

	Public Shared Function CodeOf(Name As String) As String
		If String.IsNullOrWhiteSpace(Name) Then Return ""
		Dim Wanted = Name.Trim()
		For Each L In Table
			' The full name, ISO 639 2 and ISO 639 1 all match, and the answer is always the ISO
			' 639 2 code, so "de" or "German" both give "ger".
			If L.Name.Equals(Wanted, StringComparison.OrdinalIgnoreCase) OrElse L.Iso2.Equals(Wanted, StringComparison.OrdinalIgnoreCase) OrElse L.Iso1.Equals(Wanted, StringComparison.OrdinalIgnoreCase) Then Return L.Iso2
		Next
		Return ""
	End Function

	''' <summary> The canonical full name for a language code, the code itself for an unrecognised one, nothing when the code is empty.
	''' </summary>

	Public Shared Function Named(Code As String) As String
		If String.IsNullOrWhiteSpace(Code) Then Return ""
		Dim Wanted = Code.Trim()
		For Each L In Table
			' Only codes match here, not full names, so Named("English") returns "English" through
			' the fallback below.
			If L.Iso2.Equals(Wanted, StringComparison.OrdinalIgnoreCase) OrElse L.Iso1.Equals(Wanted, StringComparison.OrdinalIgnoreCase) Then Return L.Name
		Next
		' An unknown code comes back trimmed but otherwise unchanged, so " xx " answers "xx".
		Return Wanted
	End Function

	''' <summary> The language a trailing token of a file name names (Story.en.mkv reads as English), nothing when the name carries none.
	''' </summary>

	Public Shared Function Guess(FileName As String) As String
		' Any exception while splitting or matching answers empty instead of propagating.
		Try
			' The extension is dropped before splitting, and a null name becomes empty and yields
			' no tokens.
			Dim Parts = Path.GetFileNameWithoutExtension(If(FileName, "")).Split(New Char() {"."c, "_"c, "-"c, " "c, "["c, "]"c, "("c, ")"c}, StringSplitOptions.RemoveEmptyEntries)
			' Scans from the last token backwards, so in Story.fr.en.mkv the "en" wins and the
			' result is English.
			For Index = Parts.Length - 1 To 0 Step -1
				Dim Code = CodeOf(Parts(Index))
				If Code <> "" Then Return Named(Code)
			Next
		Catch Ex As Exception
		End Try
		Return ""
	End Function

End Class
