Imports FenreVel

''' <summary> What a MIDI event shows in each cell of the event sheet, with the raw MIDI numbers
''' turned into readable words such as "C#4", and the steps that change a cell, delete events or
''' make new ones. </summary>
Friend NotInheritable Class MidiCells

    ''' <summary> The cell keys a MIDI event is seen by; each is handled in one Select. </summary>
    Public Const Time As String = "Time"
    Public Const Seconds As String = "Seconds"
    Public Const Channel As String = "Channel"
    Public Const EventName As String = "Event"
    Public Const Number As String = "Number"
    Public Const Value As String = "Value"
    Public Const Length As String = "Length"

    ''' <summary> The cell keys a MIDI event is seen by, in their order. </summary>
    Public Shared ReadOnly Keys As String() = {Time, Seconds, Channel, EventName, Number, Value, Length}

    ''' <summary> The events that can be made new, in order: what each is called, its kind and, for
    ''' written text, its text type. </summary>
    Public Shared ReadOnly Offered As (String, MidiItemKind, Integer)() = {
       ("Note", MidiItemKind.Note, 0),
       ("Control Change", MidiItemKind.ControlChange, 0),
       ("Program Change", MidiItemKind.ProgramChange, 0),
       ("Pitch Bend", MidiItemKind.PitchBend, 0),
       ("Channel Pressure", MidiItemKind.ChannelPressure, 0),
       ("Tempo", MidiItemKind.Tempo, 0),
       ("Time Signature", MidiItemKind.TimeSignature, 0),
       ("Key Signature", MidiItemKind.KeySignature, 0),
       ("Text", MidiItemKind.Text, 1),
       ("Lyric", MidiItemKind.Text, 5),
       ("Marker", MidiItemKind.Text, 6),
       ("Track Name", MidiItemKind.Text, 3)}

    ''' <summary>
    ''' Never made; everything here is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary> The title of the column a cell key leads to. </summary>
    Public Shared Function Header(Key As String) As String
        Select Case Key
            Case Time : Return "Bar:Beat:Tick"
            Case Seconds : Return "Seconds"
            Case Channel : Return "Channel"
            Case EventName : Return "Event"
            Case Number : Return "Note / Number"
            Case Value : Return "Value"
            Case Length : Return "Length (ticks)"
            ' An unknown key is used as its own title.
            Case Else : Return Key
        End Select
    End Function

    ''' <summary> How many pixels a key's column is given. </summary>
    Public Shared Function Width(Key As String) As Integer
        Select Case Key
            Case Time : Return 100
            Case Seconds : Return 80
            Case Channel : Return 64
            Case EventName : Return 130
            Case Number : Return 200
            Case Value : Return 260
            Case Length : Return 100
            Case Else : Return 100
        End Select
    End Function

    ''' <summary> What an event is called. </summary>
    Public Shared Function Called(Item As MidiItem) As String
        Select Case Item.Kind
            Case MidiItemKind.Note : Return "Note"
            Case MidiItemKind.ControlChange : Return "Control Change"
            Case MidiItemKind.ProgramChange : Return "Program Change"
            Case MidiItemKind.PitchBend : Return "Pitch Bend"
            Case MidiItemKind.ChannelPressure : Return "Channel Pressure"
            Case MidiItemKind.KeyPressure : Return "Key Pressure"
            Case MidiItemKind.Tempo : Return "Tempo"
            Case MidiItemKind.TimeSignature : Return "Time Signature"
            Case MidiItemKind.KeySignature : Return "Key Signature"
            Case MidiItemKind.Text : Return TextCalled(Item.TextType)
            ' A kind not named here shows its OtherText.
            Case Else : Return Item.OtherText
        End Select
    End Function

    ''' <summary> What written text of each kind is called. </summary>
    Public Shared Function TextCalled(TextType As Integer) As String
        Select Case TextType
            Case MidiItem.TextPlain : Return "Text"
            Case MidiItem.TextCopyright : Return "Copyright"
            Case MidiItem.TextTrackName : Return "Track Name"
            Case MidiItem.TextInstrument : Return "Instrument"
            Case MidiItem.TextLyric : Return "Lyric"
            Case MidiItem.TextMarker : Return "Marker"
            Case MidiItem.TextCuePoint : Return "Cue Point"
            ' An unnamed type shows its number, for example "Text (type 9)".
            Case Else : Return "Text (type " & TextType & ")"
        End Select
    End Function

    ''' <summary> What an event's cell holds, in one column given by its key. Note, controller,
    ''' program and key numbers are turned into names; the rest is shown in its units. </summary>
    Public Shared Function Shown(Score As MidiScore, Item As MidiItem, Key As String) As String
        ' A missing score or event gives an empty cell rather than an exception.
        If Score Is Nothing OrElse Item Is Nothing Then Return ""
        Select Case Key
            Case Time : Return Score.PlaceText(Item.Tick)
            ' Three decimals in the current culture, for example 1.5 seconds shows as "1.500".
            Case Seconds : Return Score.Seconds(Item.Tick).ToString("0.000")
            ' Channel 0 means no channel and shows as a blank cell.
            Case Channel : Return If(Item.Channel > 0, Item.Channel.ToString(), "")
            Case EventName : Return Called(Item)
            Case Number
                Select Case Item.Kind
                    Case MidiItemKind.Note, MidiItemKind.KeyPressure : Return MidiNames.NoteText(Item.Number)
                    Case MidiItemKind.ControlChange : Return MidiNames.ControllerText(Item.Number)
                    Case MidiItemKind.ProgramChange : Return MidiNames.ProgramText(Item.Number)
                    Case Else : Return ""
                End Select
            Case Value
                Select Case Item.Kind
                    Case MidiItemKind.Note, MidiItemKind.ControlChange, MidiItemKind.PitchBend,
                         MidiItemKind.ChannelPressure, MidiItemKind.KeyPressure : Return Item.Value.ToString()
                    Case MidiItemKind.Tempo : Return Bpm(Item.BeatsPerMinute) & " BPM"
                    Case MidiItemKind.TimeSignature : Return Item.Numerator & "/" & Item.Denominator
                    Case MidiItemKind.KeySignature : Return MidiNames.KeyText(Item.Sharps, Item.Minor)
                    Case MidiItemKind.Text : Return Item.Text
                    Case Else : Return ""
                End Select
            Case Length : Return If(Item.Kind = MidiItemKind.Note, Item.Length.ToString(), "")
            Case Else : Return ""
        End Select
    End Function

    Private Shared Function Bpm(Value As Double) As String
        ' Invariant culture matches the tempo parse in Changed, so a shown tempo can be typed
        ' back. For example, 120.0004 shows as "120" and 97.5 as "97.5".
        Return Math.Round(Value, 3).ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary> Whether a cell of an event can be changed: its time always; its channel if it is on
    ''' a channel; its number for notes, key pressure, controllers and programs; its value unless it
    ''' is a program change; its length if it is a note. Unknown events cannot be changed. </summary>
    Public Shared Function Editable(Item As MidiItem, Key As String) As Boolean
        ' An unknown event is refused for every key.
        If Item Is Nothing OrElse Item.Kind = MidiItemKind.Other Then Return False
        Select Case Key
            Case Time : Return True
            Case Channel : Return Item.OnChannel
            Case Number : Return Item.Kind = MidiItemKind.Note OrElse Item.Kind = MidiItemKind.KeyPressure OrElse
                                 Item.Kind = MidiItemKind.ControlChange OrElse Item.Kind = MidiItemKind.ProgramChange
            Case Value : Return Item.Kind <> MidiItemKind.ProgramChange
            Case Length : Return Item.Kind = MidiItemKind.Note
            Case Else : Return False
        End Select
    End Function

    ''' <summary> The step that puts what was Typed into the cell Key of the event called Id. </summary>
    Public Shared Function Setting(Id As Integer, Key As String, Typed As String) As MidiStep
        ' The title is lowercased into the summary, for example "Changed note / number". A Nothing
        ' Typed becomes "", so Trim never sees Nothing.
        Return New MidiStep("Changed " & MidiCells.Header(Key).ToLowerInvariant(),
                            Function(Score As MidiScore) MidiCells.Changed(Score, Id, Key, If(Typed, "")))
    End Function

    ''' <summary> Puts what was Typed into the cell Key of the event called Id in the Score; returns ""
    ''' when it was done, otherwise says why not. </summary>
    Private Shared Function Changed(Score As MidiScore, Id As Integer, Key As String, Typed As String) As String
        ' The event is looked up by Id in the copy being changed, since it may have gone after the
        ' sheet was drawn.
        Dim Item As MidiItem = Score.Find(Id)
        If Item Is Nothing Then Return "That entry is no longer in the score."
        ' The check is repeated here so that a step made from a stale sheet cannot change a locked
        ' cell.
        If Not MidiCells.Editable(Item, Key) Then Return "That cannot be changed here."
        Dim Text As String = Typed.Trim()
        Dim N As Integer
        Select Case Key
            Case Time
                Dim Tick As Long = Score.TickAt(Text)
                ' A negative tick is taken to mean the text could not be read as a place.
                If Tick < 0L Then Return "Write the time as bar:beat:tick, for example 3:1:000."
                Item.Tick = Tick
            Case Channel
                If Not Integer.TryParse(Text, N) OrElse N < 1 OrElse N > 16 Then Return "A channel is 1 to 16."
                Score.Rechannel(Id, N)
            Case Number
                Select Case Item.Kind
                    Case MidiItemKind.Note, MidiItemKind.KeyPressure
                        Dim Note As Integer = MidiNames.ParseNote(Text)
                        If Note < 0 Then Return "Write a note as C4, F#3 or Bb5, or as a number from 0 to 127."
                        Item.Number = Note
                    Case MidiItemKind.ControlChange
                        Dim Controller As Integer = MidiNames.ParseController(Text)
                        If Controller < 0 Then Return "A controller is a number from 0 to 127."
                        Item.Number = Controller
                    Case MidiItemKind.ProgramChange
                        Dim Program As Integer = MidiNames.ParseProgram(Text)
                        If Program < 0 Then Return "A program is a number from 1 to 128, or a General MIDI instrument's name."
                        Item.Number = Program
                End Select
            Case Value
                Select Case Item.Kind
                    Case MidiItemKind.Note
                        ' The lowest velocity is 1, because in MIDI a note-on with velocity 0 acts
                        ' as a note-off.
                        If Not Integer.TryParse(Text, N) OrElse N < 1 OrElse N > 127 Then Return "A note's velocity is 1 to 127."
                        Item.Value = N
                    Case MidiItemKind.ControlChange, MidiItemKind.ChannelPressure, MidiItemKind.KeyPressure
                        If Not Integer.TryParse(Text, N) OrElse N < 0 OrElse N > 127 Then Return "This value is 0 to 127."
                        Item.Value = N
                    Case MidiItemKind.PitchBend
                        ' This is the 14-bit bend range centred on 0, which gives 16384 values.
                        If Not Integer.TryParse(Text, N) OrElse N < -8192 OrElse N > 8191 Then Return "A pitch bend is -8192 to 8191; 0 is none."
                        Item.Value = N
                    Case MidiItemKind.Tempo
                        Dim Bpm As Double
                        ' The shown " BPM" suffix is stripped so the cell text reads back.
                        ' Invariant culture makes "97.5" parse the same everywhere, and "97,5"
                        ' fails.
                        If Not Double.TryParse(System.Text.RegularExpressions.Regex.Replace(Text, "BPM", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Replace("bpm", "").Trim(),
                                System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Bpm) _
                           OrElse Bpm < 4 OrElse Bpm > 1000 Then Return "A tempo is a number of beats a minute, from 4 to 1000."
                        Item.BeatsPerMinute = Bpm
                    Case MidiItemKind.TimeSignature
                        Dim Sides As String() = Text.Split("/"c)
                        Dim Numerator, Denominator As Integer
                        ' Subtraction binds tighter than And, so this is a power-of-two test. For
                        ' example, 8 And 7 is 0 and passes, while 6 And 5 is 4 and is refused.
                        If Sides.Length <> 2 OrElse Not Integer.TryParse(Sides(0).Trim(), Numerator) _
                           OrElse Not Integer.TryParse(Sides(1).Trim(), Denominator) _
                           OrElse Numerator < 1 OrElse Numerator > 255 OrElse Denominator < 1 OrElse Denominator > 64 _
                           OrElse (Denominator And Denominator - 1) <> 0 _
                           Then Return "Write a time signature as 3/4 or 6/8; the lower number is 1, 2, 4, 8, 16, 32 or 64."
                        Item.Numerator = Numerator
                        Item.Denominator = Denominator
                    Case MidiItemKind.KeySignature
                        Dim Sharps As Integer, Minor As Boolean
                        If Not MidiNames.ParseKey(Text, Sharps, Minor) Then Return "Write a key as D major or Bb minor."
                        Item.Sharps = Sharps
                        Item.Minor = Minor
                    Case MidiItemKind.Text
                        ' Written text keeps Typed untrimmed, so its leading and trailing spaces
                        ' stay.
                        Item.Text = Typed
                End Select
            Case Length
                Dim Ticks As Long
                If Not Long.TryParse(Text, Ticks) OrElse Ticks < 1 Then Return "A note's length is a number of ticks, 1 or more."
                Item.Length = Ticks
        End Select
        Return ""
    End Function

    ''' <summary> The step that takes the events called by the Ids out of the score. </summary>
    Public Shared Function Deleting(Ids As IList(Of Integer)) As MidiStep
        ' The Ids are copied when the step is made, so later changes to the caller's list do not
        ' alter it. An empty list removes nothing and succeeds as "Deleted 0 events".
        Dim Chosen As List(Of Integer) = New List(Of Integer)(Ids)
        Return New MidiStep(If(Chosen.Count = 1, "Deleted an event", "Deleted " & Chosen.Count & " events"),
                            Function(Score As MidiScore)
                                For Each Id In Chosen
                                    ' One failed removal refuses the whole step. Because it runs
                                    ' on a copy, the earlier removals in the step are not kept
                                    ' either.
                                    If Not Score.Remove(Id) Then Return "That entry is no longer in the score."
                                Next
                                Return ""
                            End Function)
    End Function

    ''' <summary> The step that makes a new event of a Kind, and for written text of a TextType, at a
    ''' Tick on a Channel. </summary>
    Public Shared Function Making(Kind As MidiItemKind, TextType As Integer, Tick As Long, Channel As Integer) As MidiStep
        ' Any kind other than Text is named by its first match in Offered, so that kind has to
        ' appear there.
        Dim What As String = If(Kind = MidiItemKind.Text, MidiCells.TextCalled(TextType),
                                System.Linq.Enumerable.First(MidiCells.Offered, Function(O) O.Item2 = Kind).Item1)
        Return New MidiStep("New " & What.ToLowerInvariant(),
                                Function(Score As MidiScore) MidiCells.Making(Score, Kind, TextType, Tick, Channel))
    End Function

    ''' <summary> Adds the new event to the Score with working defaults: a note is middle C at velocity
    ''' 100 and a beat long, a control change sets volume to 100, a tempo is the one in force there.
    ''' The tick is kept at 0 or more and the channel within 1 to 16; text other than a track name is
    ''' on no channel. </summary>
    Private Shared Function Making(Score As MidiScore, Kind As MidiItemKind, TextType As Integer,
                                     Tick As Long, Channel As Integer) As String
        ' The tick is clamped up to 0 and the channel into 1 to 16. For example, a channel of 0
        ' becomes 1 and 20 becomes 16.
        Dim Item As MidiItem = New MidiItem() With {.Kind = Kind, .Tick = Math.Max(0L, Tick),
                                                    .Channel = Math.Max(1, Math.Min(16, Channel))}
        Select Case Kind
            Case MidiItemKind.Note
                ' The length is read at the clamped tick, so BeatAt never sees a negative tick.
                Item.Number = 60 : Item.Value = 100 : Item.Length = Score.BeatAt(Item.Tick)
            Case MidiItemKind.ControlChange
                Item.Number = 7 : Item.Value = 100
            Case MidiItemKind.ChannelPressure
                Item.Value = 64
            Case MidiItemKind.Tempo
                ' Math.Round rounds halves to even, so 97.6 becomes 98, 97.5 becomes 98 and 96.5
                ' becomes 96.
                Item.BeatsPerMinute = Math.Round(Score.Timing().BeatsPerMinuteAt(Item.Tick))
            Case MidiItemKind.Text
                ' The new text starts as its kind's name, for example "Lyric".
                Item.TextType = TextType : Item.Text = MidiCells.TextCalled(TextType)
                ' Only a track name keeps the clamped channel. Other text gets 0, which its
                ' Channel cell shows as blank.
                If TextType <> MidiItem.TextTrackName Then Item.Channel = 0
            Case MidiItemKind.ProgramChange, MidiItemKind.PitchBend, MidiItemKind.KeyPressure
                ' These keep their defaults.
        End Select
        ' The event is added only after every field is set.
        Score.Add(Item)
        Return ""
    End Function

End Class
