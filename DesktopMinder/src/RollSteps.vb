Option Strict On
Option Explicit On
Option Infer Off

Imports FenreVel

''' <summary>
''' The roll's score commands--a move, a lengthening, a note made, one pasted in, one erased--
''' each a <see cref="MidiStep"/> that runs on any <see cref="MidiScore"/>. Returning an
''' empty string is success; anything else is the message that tells why the step was refused.
''' </summary>
Friend NotInheritable Class RollSteps
	Private Sub New()
	End Sub

	''' <summary>
	''' The command that moves notes by a time and a pitch, or copies them that far,
	''' naming how many notes it moved in its title. Each note is found by its Id, not its
	''' position. A shift that would set a note on a negative tick or off the pitch range
	''' is refused. A note is one note, more are a count.
	''' </summary>
	Public Shared Function Moving(
		ByVal Ids As List(Of Integer), ByVal DeltaTick As Long,
		ByVal DeltaPitch As Integer, ByVal Copy As Boolean) As MidiStep

		' The title is built once here from Ids.Count. The step keeps this same list, so later
		' changes to it alter which notes run but not the title.
		Dim Name As String = If(Copy, "Copied ", "Moved ") &
			If(Ids.Count = 1, "a note", CStr(Ids.Count) & " notes")

		Return New MidiStep(Name, Function(Score As MidiScore) As String
			' Checks run note by note, so a refusal leaves the notes earlier in Ids already moved
			' or copied.
			For Each Id As Integer In Ids
				Dim Item As MidiItem = Score.Find(Id)
				If Item Is Nothing OrElse Item.Kind <> MidiItemKind.Note Then
					Return "That note is no longer in the score."
				End If

				' For example, tick 100 with DeltaTick -150 gives -50 and is refused, not clamped
				' to zero.
				Dim Tick As Long = Item.Tick + DeltaTick
				Dim Pitch As Integer = Item.Number + DeltaPitch
				If Tick < 0 Then
					Return "A note cannot start before the beginning of the score."
				End If

				If Pitch < 0 OrElse Pitch > 127 Then
					Return "A note's pitch is 0 to 127."
				End If

				If Copy Then
					Dim Copied As MidiItem = Item.Copy()
					' Clears the copy's Id so it does not carry the Id of the note it came from.
					Copied.Id = 0
					Copied.Tick = Tick
					Copied.Number = Pitch

					Score.Add(Copied)

				Else
					Item.Tick = Tick
					Item.Number = Pitch
				End If
			Next

			Return ""
		End Function)
	End Function


	''' <summary>
	''' The command that lengthens or shortens notes by a number of ticks, naming how many
	''' notes it changed in its title. Each note is found by its Id--see <see cref="Moving"/>.
	''' A note is kept at least a tick long and refuses a change that would shrink it smaller;
	''' a note is one note, more are a count.
	''' </summary>
	Public Shared Function Resizing(
		ByVal Ids As List(Of Integer), ByVal DeltaLength As Long) As MidiStep

		' A DeltaLength of zero is titled as a shortening.
		Dim Name As String = If(DeltaLength > 0,
			"Lengthened ", "Shortened ") &
			If(Ids.Count = 1, "a note", CStr(Ids.Count) & " notes")

		Return New MidiStep(Name, Function(Score As MidiScore) As String
			For Each Id As Integer In Ids
				Dim Item As MidiItem = Score.Find(Id)
				If Item Is Nothing OrElse Item.Kind <> MidiItemKind.Note Then
					Return "That note is no longer in the score."
				End If

				' For example, length 4 with -3 gives 1 and is kept; with -4 it gives 0 and is
				' refused.
				If Item.Length + DeltaLength < 1 Then
					Return "A note cannot be shorter than a tick."
				End If

				Item.Length += DeltaLength
			Next

			Return ""
		End Function)
	End Function


	''' <summary>
	''' The command that gives a score a new note--its channel, place, pitch, held length,
	''' and velocity, with the channel kept to 1 through 16, the velocity to 1 through 127,
	''' the place at zero or later and the length at least a tick. A pitch off zero through
	''' 127 is refused.
	''' </summary>
	Public Shared Function Making(
		ByVal Channel As Integer, ByVal Tick As Long, ByVal Pitch As Integer,
		ByVal Length As Long, ByVal Velocity As Integer) As MidiStep

		Return New MidiStep("New note", Function(Score As MidiScore) As String
			' Pitch is the only value refused. Channel 0 becomes 1 and velocity 200 becomes 127.
			If Pitch < 0 OrElse Pitch > 127 Then
				Return "A note's pitch is 0 to 127."
			End If

			Score.Add(New MidiItem With {.Kind = MidiItemKind.Note,
				.Channel = Math.Max(1, Math.Min(16, Channel)),
				.Tick = Math.Max(0, Tick), .Number = Pitch,
				.Value = Math.Max(1, Math.Min(127, Velocity)),
				.Length = Math.Max(1, Length)})

			Return ""
		End Function)
	End Function


	''' <summary>
	''' The command that pastes buffered pieces back into a score on one channel, each note
	''' at its buffered Ahead from the start <paramref name="At"/>, with the same limits as
	''' <see cref="Making"/>. A pitch off zero through 127 is refused; a note is one note,
	''' more are a count.
	''' </summary>
	Public Shared Function Pasting(
		ByVal Channel As Integer, ByVal At As Long,
		ByVal Pieces As List(Of RollPiece)) As MidiStep

		Return New MidiStep("Pasted " & If(Pieces.Count = 1,
			"a note", CStr(Pieces.Count) & " notes"), Function(Score As MidiScore) As String
			' A bad pitch stops the paste partway, and the pieces already added stay in the score.
			For Each Piece As RollPiece In Pieces
				If Piece.Pitch < 0 OrElse Piece.Pitch > 127 Then
					Return "A note's pitch is 0 to 127."
				End If

				Score.Add(New MidiItem With {.Kind = MidiItemKind.Note,
					.Channel = Math.Max(1, Math.Min(16, Channel)),
					.Tick = Math.Max(0, At + Piece.Ahead), .Number = Piece.Pitch,
					.Value = Math.Max(1, Math.Min(127, Piece.Velocity)),
					.Length = Math.Max(1, Piece.Length)})
			Next

			Return ""
		End Function)
	End Function


	''' <summary>
	''' The command that deletes notes by Id rather than position, since a position could
	''' then erase a different note. A note that is no longer in the score is the only delete
	''' that fails; a note is one note, more are a count.
	''' </summary>
	Public Shared Function Deleting(ByVal Ids As List(Of Integer)) As MidiStep
		Return New MidiStep(If(Ids.Count = 1,
			"Deleted a note", "Deleted " & CStr(Ids.Count) & " notes"),
			Function(Score As MidiScore) As String
				For Each Id As Integer In Ids
					' A False result from Remove is taken to mean the Id is gone, so the notes
					' before it stay deleted.
					If Not Score.Remove(Id) Then
						Return "That note is no longer in the score."
					End If
				Next

				Return ""
			End Function)
	End Function
End Class
