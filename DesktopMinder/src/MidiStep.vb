Imports FenreVel

''' <summary> One change to a MIDI score: what it is called, and how it alters a copy of the score. </summary>
Friend NotInheritable Class MidiStep
    Implements IEditStep(Of MidiScore)

    Private ReadOnly Said As String
    Private ReadOnly Change As Func(Of MidiScore, String)

    Public Sub New(Summary As String, Change As Func(Of MidiScore, String))
        Said = Summary
        Me.Change = Change
    End Sub

    Public ReadOnly Property Summary As String Implements IEditStep(Of MidiScore).Summary
        Get
            Return Said
        End Get
    End Property

    ''' <summary> Makes the change on a copy of the score; an answer other than "" says why it was refused. </summary>
    Public Function Apply(Before As MidiScore) As EditResult(Of MidiScore) Implements IEditStep(Of MidiScore).Apply
        Dim Result As EditResult(Of MidiScore)
        ' The change runs on a copy, so a refused or throwing change leaves Before as it was.
        Dim After As MidiScore = Before.Copy()
        Dim Problem As String
        Try
            Problem = Change.Invoke(After)
        Catch Ex As Exception
            ' An exception from the change becomes a refusal carrying its message.
            Problem = Ex.Message
        End Try
        ' In Visual Basic a Nothing answer compares equal to "", so it counts as success.
        If Problem <> "" Then
            Result = EditResult(Of MidiScore).Lost(Problem)
        Else
            ' Only a kept copy is marked as touched.
            After.Touched()
            Result = EditResult(Of MidiScore).Made(After)
        End If
        Return Result
    End Function

End Class
