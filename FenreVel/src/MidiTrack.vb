''' <summary>What binds a score to a range of 1 to 16 channel numbers.</summary>
Public NotInheritable Class MidiTrack

    ''' <summary>The channel number.</summary>
    Public ReadOnly Channel As Integer

    ''' <summary>The items on this track in order.</summary>
    Public ReadOnly Items As New List(Of MidiItem)

    ''' <summary>
    ''' The channel is stored as given and is never checked against 1 to 16.
    ''' </summary>
    Public Sub New(NewChannel As Integer)
        Channel = NewChannel
    End Sub

    ''' <summary>The track name text in this score.</summary>
    Public ReadOnly Property Name As String
        Get
            ' The earliest track name wins, and ties keep Items order. If there is none, the
            ' result is empty.
            Dim I As MidiItem = Items.Where(Function(W) W.Kind = MidiItemKind.Text AndAlso W.TextType = MidiItem.TextTrackName) _
                .OrderBy(Function(W) W.Tick).FirstOrDefault

            If I IsNot Nothing Then Return I.Text
            Return ""
        End Get
    End Property


    ''' <summary>Enumerates the notes in this track in tick time order.</summary>
    Public Function Notes() As IEnumerable(Of MidiItem)
        ' The query is lazy and rereads Items on each pass. Chords come out lowest note first.
        Return Items.Where(Function(W) W.Kind = MidiItemKind.Note) _
            .OrderBy(Function(W) W.Tick).ThenBy(Function(W) W.Number)
    End Function

End Class
