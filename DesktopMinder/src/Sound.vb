Public NotInheritable Class Sound

    ''' <summary>
    ''' A source that is playing, and how to silence it.
    ''' </summary>
    Private NotInheritable Class Voice
        Public ReadOnly Who As Object
        Public Silence As Action
        Public Sub New(NewWho As Object, NewSilence As Action)
            Who = NewWho : Silence = NewSilence
        End Sub
    End Class

    Private Shared ReadOnly Voices As New List(Of Voice)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Who starts playing; every other source is silenced.
    ''' </summary>
    Public Shared Sub Began(Who As Object, Silence As Action)
        If Who Is Nothing Then Exit Sub

        ' A source that calls again is not silenced. Its entry is replaced with the new Silence
        ' action.
        Dim Other = (From V In Voices Where V.Who IsNot Who).ToList()
        ' The list is reset before any Silence runs, so a Silence that calls Gone or Began sees
        ' the new state.
        Voices.Clear()
        Voices.Add(New Voice(Who, Silence))

        For Each One In Other
            ' A failing Silence does not stop the others from being silenced.
            Try : One.Silence?.Invoke() : Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Who stopped playing.
    ''' </summary>
    Public Shared Sub Gone(Who As Object)
        Voices.RemoveAll(Function(V) V.Who Is Who)
    End Sub

    ''' <summary>
    ''' Forgets all sources.
    ''' </summary>
    Public Shared Sub Clear()
        Voices.Clear()
    End Sub
End Class
