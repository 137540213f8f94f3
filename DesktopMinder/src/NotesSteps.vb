Imports FenreVel

''' <summary>The notes view's undoable steps, drawn up here in one place.</summary>
Friend NotInheritable Class NotesSteps

    Private Sub New()
    End Sub

    ''' <summary>Notes carried up or down to the pitches given, each note found by its key.</summary>
    Public Shared Function Repitching(Pitches As Dictionary(Of Integer, Integer)) As MidiStep
        Dim Name As String = "Moved " & If(Pitches.Count = 1, "a note", CStr(Pitches.Count) & " notes")
        ' The copy keeps the step unchanged if the caller's dictionary is changed later.
        Dim Moves As New Dictionary(Of Integer, Integer)(Pitches)
        Return New MidiStep(Name, Function(Score As MidiScore) As String
                                      For Each Entry As KeyValuePair(Of Integer, Integer) In Moves
                                          Dim Note As MidiItem = Score.Find(Entry.Key)
                                          ' A non-empty return is the reason the step is refused;
                                          ' the empty string at the end means every note was
                                          ' moved.
                                          If Note Is Nothing OrElse Note.Kind <> MidiItemKind.Note Then Return "That note is no longer in the score."
                                          ' MIDI note numbers run 0 to 127.
                                          If Entry.Value < 0 OrElse Entry.Value > 127 Then Return "A note's pitch is 0 to 127."
                                          Note.Number = Entry.Value
                                      Next
                                      Return ""
                                  End Function)
    End Function

End Class
