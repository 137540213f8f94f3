''' <summary>
''' Holds a key, caption and tip, each set once at construction and read-only afterwards.
''' </summary>
Public NotInheritable Class Facet
	Public ReadOnly Key As String
	Public ReadOnly Caption As String
	Public ReadOnly Tip As String

	Public Sub New(ByVal NewKey As String, ByVal NewCaption As String, Optional ByVal NewTip As String = "")
		Key = NewKey
		Caption = NewCaption
		' A tip passed as Nothing is stored as an empty string, so Tip is never Nothing.
		Tip = If(NewTip, "")
	End Sub
End Class
