''' <summary>
''' Holds one span from Start to Finish with a label, a colour, a free Tag, flags for allowed edits
''' and the container it sits on.
''' </summary>
Public Class StretchItem

	Public Property Start As Double
	Public Property Finish As Double

	Public Property Text As String = ""
	Public Property Tag As Object

	Public Property Fill As System.Drawing.Color = System.Drawing.Color.SteelBlue

	Public Property CanMove As Boolean = True
	Public Property CanStretchStart As Boolean = True
	Public Property CanStretchFinish As Boolean = True

	Public ReadOnly Property Owner As StretchableContainer

	Friend Sub PutOn(ByVal Container As StretchableContainer)
		_Owner = Container
	End Sub

	Public Overridable Function Copy() As StretchItem
		Dim NewItem As StretchItem = DirectCast(MemberwiseClone(), StretchItem)
		' The copy is shallow, so Tag is shared. Its owner is cleared so the copy can be placed on
		' another container.
		NewItem._Owner = Nothing
		Return NewItem
	End Function

	Public Sub New(ByVal NewStart As Double, ByVal NewFinish As Double, Optional ByVal NewText As String = "")
		MyBase.New
		Start = NewStart
		' Only the constructor clamps: New(5, 3) gives Start 5, Finish 5, Length 0.
		Finish = Math.Max(NewStart, NewFinish)
		Text = If(NewText, "")
	End Sub


	Public ReadOnly Property Length As Double
		Get
			Return Finish - Start
		End Get
	End Property

End Class
