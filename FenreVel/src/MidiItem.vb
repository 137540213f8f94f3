Imports NAudio.Midi

''' <summary>Something that can be put on a track in a MIDI score.</summary>
Public NotInheritable Class MidiItem

    ''' <summary>A plain text event that has no more specific meaning.</summary>
    Public Const TextPlain As Integer = 1

    ''' <summary>A copyright note.</summary>
    Public Const TextCopyright As Integer = 2

    ''' <summary>The name of a track or sequence.</summary>
    Public Const TextTrackName As Integer = 3

    ''' <summary>The name of an instrument.</summary>
    Public Const TextInstrument As Integer = 4

    ''' <summary>A lyric.</summary>
    Public Const TextLyric As Integer = 5

    ''' <summary>Means that a certain time was reached in a musical work.</summary>
    Public Const TextMarker As Integer = 6

    ''' <summary>A description of what happens in a musical work at this point.</summary>
    Public Const TextCuePoint As Integer = 7

    ''' <summary>The ID number of this item in the score.</summary>
    Public Property Id As Integer

    ''' <summary>The kind of this item.</summary>
    Public Property Kind As MidiItemKind

    ''' <summary>The time of this item in ticks.</summary>
    Public Property Tick As Long

    ''' <summary>The channel on which this item plays, if applicable.</summary>
    Public Property Channel As Integer

    ''' <summary>The number identifying the note, pedal, control, etc. beyond the channel.</summary>
    Public Property Number As Integer

    ''' <summary>The velocity or other value, depending on kind.</summary>
    Public Property Value As Integer

    ''' <summary>The length of the item.</summary>
    Public Property Length As Long

    ''' <summary>The velocity, if any, with which the item turns off.</summary>
    Public Property OffVelocity As Integer

    ''' <summary>A number of microseconds of time in a beat.</summary>
    Public Property MicrosecondsPerBeat As Integer = 500000

    ''' <summary>The number of beats in time signatures.</summary>
    Public Property Numerator As Integer = 4

    ''' <summary>The unit of beat in time signatures.</summary>
    Public Property Denominator As Integer = 4

    ''' <summary>
    ''' MIDI clocks per metronome click, as carried by a time signature event; 24 means one click
    ''' per quarter note.
    ''' </summary>
    Public Property Clocks As Integer = 24

    ''' <summary>
    ''' Notated 32nd notes per MIDI quarter note of 24 clocks; 8 is the normal value.
    ''' </summary>
    Public Property ThirtySeconds As Integer = 8

    ''' <summary>A number greater than 0 for the number of sharps in the key, less than 0 for the number of flats.</summary>
    Public Property Sharps As Integer

    ''' <summary>A value of true means we are minor, a value of false means we are major.</summary>
    Public Property Minor As Boolean

    ''' <summary>The text content of a text item.</summary>
    Public Property Text As String = ""

    ''' <summary>The kind of text this is.</summary>
    Public Property TextType As Integer = TextPlain

    ''' <summary>The raw event this item was created from.</summary>
    Friend Raw As MidiEvent

    ''' <summary>The pitch of this item.</summary>
    Public ReadOnly Property Pitch As Integer
        Get
            ' Only meaningful for notes, since Number means something else in other kinds.
            Return Number
        End Get
    End Property

    ''' <summary>The velocity of this item.</summary>
    Public ReadOnly Property Velocity As Integer
        Get
            Return Value
        End Get
    End Property

    ''' <summary>True if this item infers the channel, false if not.</summary>
    Public ReadOnly Property OnChannel As Boolean
        Get
            ' Only these channel-voice kinds use Channel; every other kind leaves it meaningless.
            Select Case Kind
                Case MidiItemKind.Note, MidiItemKind.ProgramChange, MidiItemKind.PitchBend, MidiItemKind.ControlChange, MidiItemKind.ChannelPressure, MidiItemKind.KeyPressure
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>The number of beats per minute in a Tempo item.</summary>
    Public Property BeatsPerMinute As Double
        Get
            ' A minute holds 60,000,000 microseconds, so 500000 per beat gives 120; a zero or
            ' negative value reads as 120.
            If MicrosecondsPerBeat > 0 Then Return 60000000.0 / CType(MicrosecondsPerBeat, Double)
            Return 120.0
        End Get

        Set(NewValue As Double)
            ' Zero or negative tempos are ignored. CInt rounds, so 90 beats per minute stores
            ' 666667.
            If NewValue > 0 Then MicrosecondsPerBeat = CInt(60000000.0 / NewValue)
        End Set
    End Property

    ''' <summary>Some text to describe what this is for an Other item.</summary>
    Public ReadOnly Property OtherText As String
        Get
            If Raw Is Nothing Then Return ""
            ' System exclusive is tested before meta events, so it gets this fixed name.
            If TypeOf Raw Is SysexEvent Then Return "System Exclusive"

            Dim M As MetaEvent = TryCast(Raw, MetaEvent)

            If M IsNot Nothing Then Return M.MetaEventType.ToString

            ' Any remaining event is named by its command code.
            Return Raw.CommandCode.ToString
        End Get
    End Property

    ''' <summary>Makes a new item the same as this one.</summary>
    Public Function Copy() As MidiItem
        ' The clone is shallow, so the copy shares the same Raw event object.
        Return DirectCast(MemberwiseClone(), MidiItem)
    End Function

End Class
