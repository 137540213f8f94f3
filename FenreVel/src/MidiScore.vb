Imports System.IO
Imports System.Text
Imports NAudio.Midi

''' <summary>One piece of music: tracks of <see cref="MidiItem"/>s —
'''   notes, control changes, program changes, tempo and so on — over a shared
'''   timeline in pulses (ticks) per quarter note. Channel messages are
'''   addressed by their Channel, items by Id.</summary>
Public NotInheritable Class MidiScore

    ''' <summary>Pulses per quarter note, written by <see cref="Save"/> and
    '''   read back from the file by <see cref="Read"/>.</summary>
    Public Property Ppq As Integer = 480

    ''' <summary>The standard MIDI file format read from the file header
    '''   (0, 1 or 2), and 1 for a new piece.</summary>
    Public Property FormatRead As Integer = 1

    ''' <summary>The number of tracks the file physically stored when
    '''   loaded; <see cref="FormatRead"/> says how the tracks must be
    '''   interpreted. Zero for a composed piece.</summary>
    Public Property TracksRead As Integer = 0

    Private ReadOnly Tracks_ As New List(Of MidiTrack) From {New MidiTrack(0)}
    Private NextId As Integer = 1

    ''' <summary>Every track: the conductor (channel zero, tempo and
    '''   the meters) first, then one track per channel in ascending order.
    '''   Each track holds only items played on its own channel.</summary>
    Public ReadOnly Property Tracks As IReadOnlyList(Of MidiTrack)
        Get
            Return Tracks_
        End Get
    End Property

    ''' <summary>The conductor track: tempo and the meters.</summary>
    Public ReadOnly Property Conductor As MidiTrack
        Get
            Return Tracks_(0)
        End Get
    End Property

    ''' <summary>Every channel whose track holds items, in ascending order.</summary>
    Public Function Channels() As List(Of Integer)
        Return (From T In Tracks_ Where T.Channel > 0 AndAlso T.Items.Count > 0 Select T.Channel).ToList
    End Function

    ''' <summary>The track for <paramref name="Channel"/>: the conductor
    '''   track for channel zero, that channel's track when it exists.
    '''   Otherwise a new, empty track is added at the position keeping the
    '''   tracks ascending - or Nothing when not <paramref name="Make"/>.</summary>
    Public Function TrackFor(Channel As Integer, Optional Make As Boolean = True) As MidiTrack
        If Channel <= 0 Then Return Conductor
        Dim Existing = Tracks_.FirstOrDefault(Function(T) T.Channel = Channel)
        ' With Make false an absent channel gives Nothing and no track is added.
        If Existing IsNot Nothing OrElse Not Make Then Return Existing
        Dim Added As New MidiTrack(Channel)
        ' Inserting before the first higher channel keeps the tracks ascending, with the conductor
        ' at the head.
        Dim Index = Tracks_.FindIndex(Function(T) T.Channel > Channel)
        If Index < 0 Then Tracks_.Add(Added) Else Tracks_.Insert(Index, Added)
        Return Added
    End Function

    ''' <summary>Every item of the piece in one list, ordered by tick, then
    '''   channel, then <see cref="Rank"/>, then Id.</summary>
    Public Function Listing() As List(Of MidiItem)
        ' The listing is cached until Touched. Changes made to items or tracks without Add, Remove
        ' or Rechannel must call Touched, or the listing, tempo map and meters go stale.
        If Listing_ Is Nothing Then
            Listing_ = (From T In Tracks_ From I In T.Items Order By I.Tick, I.Channel, Rank(I), I.Id Select I).ToList
        End If
        Return Listing_
    End Function
    Private Listing_ As List(Of MidiItem) = Nothing

    ''' <summary>Ordering of equal ticks: track names before tempo and the
    '''   meters before program changes before every other controller before
    '''   other text before the notes, and everything else last.</summary>
    Private Shared Function Rank(Item As MidiItem) As Integer
        Select Case Item.Kind
            Case MidiItemKind.Note : Return 5
            Case MidiItemKind.ProgramChange : Return 2
            Case MidiItemKind.ControlChange, MidiItemKind.PitchBend,
                 MidiItemKind.ChannelPressure : Return 3
            Case MidiItemKind.Tempo, MidiItemKind.TimeSignature,
                 MidiItemKind.KeySignature : Return 1
            ' Text type 3 is the track name, which comes before everything else at its tick.
            Case MidiItemKind.Text : Return If(Item.TextType = MidiItem.TextTrackName, 0, 4)
            Case Else : Return 6
        End Select
    End Function

    ''' <summary>The identified item, or Nothing when no longer present.</summary>
    Public Function Find(Id As Integer) As MidiItem
        For Each T In Tracks_
            For Each I In T.Items
                If I.Id = Id Then Return I
            Next I
        Next T
        Return Nothing
    End Function

    ''' <summary>The notes of the piece by onset - the sounding items.</summary>
    Public Function Notes() As List(Of MidiItem)
        Return (From I In Listing() Where I.Kind = MidiItemKind.Note).ToList
    End Function

    ''' <summary>Adds an item, given a fresh Id when lacking one and placed
    '''   on the track its Channel names. Tempo and the meters lie on channel
    '''   zero - the conductor track - and the channel is kept within 0 to 16.
    '''   Returns the item.</summary>
    Public Function Add(Item As MidiItem) As MidiItem
        ' NextId always stays above every Id seen. Adding an item with Id 40 makes the next fresh
        ' Id at least 41, so fresh Ids never meet kept ones.
        If Item.Id <= 0 Then Item.Id = NextId
        NextId = Math.Max(NextId, Item.Id + 1)
        ' Tempo and the meters are forced to channel zero before the clamp, whatever Channel they
        ' came with.
        If Item.Kind = MidiItemKind.Tempo OrElse
                Item.Kind = MidiItemKind.TimeSignature OrElse
                Item.Kind = MidiItemKind.KeySignature Then Item.Channel = 0
        Item.Channel = Math.Max(0, Math.Min(16, Item.Channel))
        TrackFor(Item.Channel, True).Items.Add(Item)
        Touched()
        Return Item
    End Function

    ''' <summary>The Id that the next item added will be given.</summary>
    Public ReadOnly Property NextIdToGive As Integer
        Get
            Return NextId
        End Get
    End Property

    ''' <summary>Removes an item, wherever it lies. Returns whether it
    '''   existed.</summary>
    Public Function Remove(Id As Integer) As Boolean
        For Each T In Tracks_
            Dim Which = T.Items.FindIndex(Function(I) I.Id = Id)
            If Which >= 0 Then
                T.Items.RemoveAt(Which)
                Touched()
                Return True
            End If
        Next T
        Return False
    End Function

    ''' <summary>Moves an item to another channel, placing it on that
    '''   channel's track. Returns whether it was moved; one not on a
    '''   channel is not moved.</summary>
    Public Function Rechannel(Id As Integer, Channel As Integer) As Boolean
        If Channel < 1 OrElse Channel > 16 Then Return False
        Dim Item = Find(Id)
        ' Items that are not on a channel are refused.
        If Item Is Nothing OrElse Not Item.OnChannel Then Return False
        ' Already on that channel counts as moved and changes nothing.
        If Item.Channel = Channel Then Return True
        TrackFor(Item.Channel, True).Items.Remove(Item)
        Item.Channel = Channel
        TrackFor(Channel, True).Items.Add(Item)
        Touched()
        Return True
    End Function

    ''' <summary>Called whenever the items change; clears the cached tempo
    '''   map, meters, and listing so they are recomputed.</summary>
    Public Sub Touched()
        Timing_ = Nothing
        Meters_ = Nothing
        Listing_ = Nothing
    End Sub
    Private Timing_ As TempoMap = Nothing
    Private Meters_ As List(Of MidiMeter) = Nothing

    ''' <summary>A detached deep copy of the whole piece - items, fonts,
    '''   numbering, and the standard MIDI format and track count it was read
    '''   with.</summary>
    Public Function Copy() As MidiScore
        Dim Made As New MidiScore With {
            .Ppq = Ppq, .FormatRead = FormatRead, .TracksRead = TracksRead}
        ' The copy keeps the numbering, so Ids given later match those the original would give.
        Made.NextId = NextId
        For Each Kept In Fonts_
            Made.Fonts_(Kept.Key) = Kept.Value
        Next Kept
        For Each T In Tracks_
            Dim To_ = Made.TrackFor(T.Channel, True)
            For Each I In T.Items
                ' Items go straight onto the tracks, not through Add, so their Ids are kept.
                To_.Items.Add(I.Copy)
            Next I
        Next T
        Return Made
    End Function

    ''' <summary>A copy of the piece with every track not played on one of
    '''   the <paramref name="Keep"/> tones emptied - the conductor's timeline
    '''   untouched - so that one tone may speak alone.</summary>
    Public Function OnlyChannels(Keep As IEnumerable(Of Integer)) As MidiScore
        ' Nothing keeps no channel, leaving only the conductor.
        Dim Kept As New HashSet(Of Integer)(If(Keep, Enumerable.Empty(Of Integer)))
        Dim Made = Copy()
        For Each T In Made.Tracks_
            ' Emptied tracks stay in the list, but Channels omits them and Save skips them.
            If T.Channel > 0 AndAlso Not Kept.Contains(T.Channel) Then T.Items.Clear()
        Next T
        Made.Touched()
        Return Made
    End Function

    ''' <summary>The instrument file chosen per tone, by file name. Saved
    '''   with the piece in a sequencer-specific event.</summary>
    Private ReadOnly Fonts_ As New Dictionary(Of Integer, String)

    ''' <summary>The instrument tied to the <paramref name="Channel"/>, by
    '''   name - the file name of an instrument file - or an empty string when
    '''   none has been chosen.</summary>
    Public Function FontFor(Channel As Integer) As String
        Dim Font As String = Nothing
        ' Channels outside 0 to 16 are clamped, as in ChooseFont.
        Return If(Fonts_.TryGetValue(Math.Max(0, Math.Min(16, Channel)), Font), Font, "")
    End Function

    ''' <summary>Ties the <paramref name="Channel"/> to the instrument in 
    '''   the named file, or to the factory default when it is empty.</summary>
    Public Sub ChooseFont(Channel As Integer, FileName As String)
        Dim ToneNumber = Math.Max(0, Math.Min(16, Channel))
        Dim Choice = (If(FileName, "")).Trim
        ' Only the file name is kept; any folder part is dropped.
        If Choice <> "" Then Choice = Path.GetFileName(Choice)
        If Choice = "" Then
            Fonts_.Remove(ToneNumber)
        Else
            Fonts_(ToneNumber) = Choice
        End If
    End Sub

    ''' <summary>The instrument chosen for each tone.</summary>
    Public ReadOnly Property FontChoices As IReadOnlyDictionary(Of Integer, String)
        Get
            Return Fonts_
        End Get
    End Property

    ''' <summary>The program - the preset - first set on the
    '''   <paramref name="Channel"/>: zero, the Piano, when none is set.</summary>
    Public Function ProgramOf(Channel As Integer) As Integer
        ' The query never adds a track for a channel that has none.
        Dim On_ = TrackFor(Channel, False)
        If On_ Is Nothing Then Return 0
        ' The earliest program change counts, by tick and then Id.
        Dim Setting = (From I In On_.Items Where I.Kind = MidiItemKind.ProgramChange
                       Order By I.Tick, I.Id).FirstOrDefault
        Return If(Setting Is Nothing, 0, Setting.Number)
    End Function

    ''' <summary>The name of the instrument playing on the
    '''   <paramref name="Channel"/>.</summary>
    Public Function Instrument(Channel As Integer) As String
        ' Channel 10 is the General MIDI drum channel, whatever program it holds.
        If Channel = 10 Then Return "Drums"
        Return MidiNames.ProgramName(ProgramOf(Channel))
    End Function

    ''' <summary>The tag that opens the sequencer-specific events of Norbenia;
    '''   its seventh byte is the zero that ends the name.</summary>
    Public Shared ReadOnly NorbeniaTag() As Byte =
        {125, 67, 105, 108, 119, 97, 0}

    ''' <summary>The sequencer-specific event that records a tone's chosen
    '''   font and, when given, the instrument's name.</summary>
    Private Shared Function NorbeniaMeta(Channel As Integer, Font As String,
            Named As String) As SequencerSpecificEvent
        ' The body is lines of name=value joined by line feeds.
        Dim Words As New List(Of String) From {"channel=" & Channel, "font=" & Font}
        If Named <> "" Then Words.Add("instrument=" & Named)
        Dim Body = Text.Encoding.UTF8.GetBytes(String.Join(vbLf, Words))
        Return New SequencerSpecificEvent(NorbeniaTag.Concat(Body).ToArray, 0)
    End Function

    ''' <summary>The words of a Norbenia meta, Nothing when not one - the
    '''   name tag followed by the zero.</summary>
    Private Shared Function NorbeniaWords(Meta As MidiEvent) As Dictionary(Of String, String)
        Dim MIDI = TryCast(Meta, SequencerSpecificEvent)
        If MIDI?.Data Is Nothing OrElse MIDI.Data.Length < 6 Then Return Nothing
        Dim Data = MIDI.Data
        For I = 0 To 5
            If Data(I) <> NorbeniaTag(I) Then Return Nothing
        Next I
        ' The tag is accepted with or without its closing zero; the words begin after it.
        Dim Start = If(Data.Length > 6 AndAlso Data(6) = 0, 7, 6)
        Dim Words As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Word In Text.Encoding.UTF8.GetString(Data, Start, Data.Length - Start).Split(ControlChars.Lf)
            Dim Part = Word.IndexOf("="c)
            ' Keys ignore case, lines with no name before "=" are skipped, and a later key
            ' replaces an earlier one.
            If Part > 0 Then Words(Word.Substring(0, Part).Trim) = Word.Substring(Part + 1).Trim
        Next Word
        Return Words
    End Function

    ''' <summary>The tempo map of the piece, rebuilt after every change.</summary>
    Public Function Timing() As TempoMap
        If Timing_ Is Nothing Then
            ' Only conductor tempo items count, ordered by tick and then Id.
            Timing_ = New TempoMap(Ppq,
                (From I In Conductor.Items
                 Where I.Kind = MidiItemKind.Tempo
                 Order By I.Tick, I.Id
                 Select New KeyValuePair(Of Long, Integer)(I.Tick, I.MicrosecondsPerBeat)))
        End If
        Return Timing_
    End Function

    ''' <summary>Seconds from the start that is <paramref name="Tick"/>.</summary>
    Public Function Seconds(Tick As Long) As Double
        Return Timing.TickToSeconds(Tick)
    End Function

    ''' <summary>The meters in force, from the start on: at least 4/4
    '''   from tick 0.</summary>
    Public Function Meters() As List(Of MidiMeter)
        If Meters_ Is Nothing Then
            Meters_ = New List(Of MidiMeter) From {New MidiMeter(0, 4, 4)}
            For Each I In (From A In Conductor.Items
                           Where A.Kind = MidiItemKind.TimeSignature
                           Order By A.Tick, A.Id)
                ' A signature at or before the tick of the last meter replaces it. One at tick 0
                ' replaces the default 4/4, and of two at one tick the later Id wins.
                If I.Tick <= Meters_(Meters_.Count - 1).Tick Then
                    Meters_.RemoveAt(Meters_.Count - 1)
                End If
                Meters_.Add(New MidiMeter(I.Tick, I.Numerator, I.Denominator))
            Next I
            ' The first meter always starts at tick 0, so Place and TickAt cover every tick from
            ' the start.
            If Meters_.Count = 0 OrElse Meters_(0).Tick > 0 Then
                Meters_.Insert(0, New MidiMeter(0, 4, 4))
            End If
        End If
        Return Meters_
    End Function

    Private Function BeatTicks(Meter As MidiMeter) As Long
        ' A beat is a quarter note scaled by the denominator; 480 Ppq in 6/8 gives 240 ticks. It
        ' is at least 1, so the divisions in Place never divide by zero.
        Return Math.Max(1, Ppq * 4L \ Meter.Denominator)
    End Function
    Private Function BarTicks(Meter As MidiMeter) As Long
        Return BeatTicks(Meter) * Meter.Numerator
    End Function

    ''' <summary>Bar and beat, one based, and the tick within the beat,
    '''   zero based, for <paramref name="Tick"/>, honoring every meter
    '''   change. Returns whether they could be worked out.</summary>
    Public Function Place(Tick As Long, ByRef Bar As Integer,
            ByRef Beat As Integer, ByRef Within As Integer) As Boolean
        Dim Beds = Meters()
        Dim BarBefore As Long = 0
        For I = 0 To Beds.Count - 1
            Dim Meter = Beds(I)
            Dim Upto = If(I + 1 < Beds.Count, Beds(I + 1).Tick, Long.MaxValue)
            If Tick < Upto Then
                Dim SinceThen = Tick - Meter.Tick
                ' A bar cut short by a meter change still counts as a whole bar. With 4/4 at 480
                ' Ppq a bar is 1920 ticks, so a change at tick 2400 follows two bars and tick 2400
                ' is 3:1:000.
                Bar = BarBefore + SinceThen \ BarTicks(Meter) + 1
                Dim SinceBar = SinceThen Mod BarTicks(Meter)
                Beat = SinceBar \ BeatTicks(Meter) + 1
                Within = SinceBar Mod BeatTicks(Meter)
                Return True
            End If
            ' Ceiling, not floor, so the broken bar before a change is counted.
            BarBefore += CLng(Math.Ceiling((Upto - Meter.Tick) / BarTicks(Meter)))
        Next I
        Return False
    End Function

    ''' <summary>Bar:beat:tick for <paramref name="Tick"/> - the raw
    '''   pulses when it cannot be worked out.</summary>
    Public Function PlaceText(Tick As Long) As String
        Dim Bar As Integer = 0, Beat As Integer = 0, Within As Integer = 0
        Return If(Place(Tick, Bar, Beat, Within),
             Bar & ":" & Beat & ":" & Within.ToString("000"), Tick.ToString)
    End Function

    ''' <summary>The tick said as bar, bar:beat or bar:beat:tick, honoring
    '''   every meter change. Negative when not a place.</summary>
    Public Function TickAt(Said As String) As Long
        Dim Parts = (If(Said, "")).Trim.Split(":"c)
        If Parts.Length < 1 OrElse Parts.Length > 3 Then Return -1
        Dim Number(2) As Long
        ' Beat defaults to 1 and tick to 0, so "5" means 5:1:000. Beat and tick are not bounded by
        ' the meter; in 4/4, beat 5 runs into the next bar.
        Number(1) = 1
        For I = 0 To Parts.Length - 1
            If Not Long.TryParse(Parts(I).Trim, Number(I)) Then Return -1
        Next I
        If Number(0) < 1 OrElse Number(1) < 1 OrElse Number(2) < 0 Then Return -1
        Dim Beds = Meters()
        Dim BarBefore As Long = 0
        For I = 0 To Beds.Count - 1
            Dim Meter = Beds(I)
            Dim Upto = If(I + 1 < Beds.Count, Beds(I + 1).Tick, Long.MaxValue)
            Dim Bars = If(Upto = Long.MaxValue, Long.MaxValue,
                CLng(Math.Ceiling((Upto - Meter.Tick) / BarTicks(Meter))))
            If Bars = Long.MaxValue OrElse Number(0) - 1 < BarBefore + Bars Then
                ' Example, 4/4 at 480 Ppq: "3:2:120" is 2 * 1920 + 480 + 120 = 4440.
                Return Meter.Tick + (Number(0) - 1 - BarBefore) * BarTicks(Meter) +
                       (Number(1) - 1) * BeatTicks(Meter) + Number(2)
            End If
            BarBefore += Bars
        Next I
        Return -1
    End Function

    ''' <summary>The length of the beat at <paramref name="Tick"/>, in
    '''   pulses.</summary>
    Public Function BeatAt(Tick As Long) As Long
        Dim Was = Meters().LastOrDefault(Function(M) M.Tick <= Tick)
        ' A tick before every meter falls back to 4/4.
        Return BeatTicks(If(Was, New MidiMeter(0, 4, 4)))
    End Function

    ''' <summary>The named file read into a new piece. Throws when there
    '''   is no standard MIDI file there.</summary>
    Public Shared Function Load(FullPath As String) As MidiScore
        Return Read(IO.File.ReadAllBytes(FullPath))
    End Function

    ''' <summary>The standard MIDI file read from its bytes. Throws when the
    '''   bytes hold no standard MIDI file.</summary>
    Public Shared Function Read(Bytes() As Byte) As MidiScore
        Dim Data = Unwrapped(Bytes)
        Dim Midi_ As MidiFile
        Try
            Using S As New MemoryStream(Data, False)
                Midi_ = New MidiFile(S, False)
            End Using
        Catch E As Exception
            ' Any failure of the reader is reported as InvalidDataException, with the reader's
            ' error inside.
            Throw New InvalidDataException("This is not a MIDI file that can be read: " & E.Message, E)
        End Try
        Dim Made As New MidiScore With {.Ppq = Midi_.DeltaTicksPerQuarterNote,
            .FormatRead = Midi_.FileFormat, .TracksRead = Midi_.Tracks}
        ' Add sorts every event onto its channel's track, so format 0 and format 1 files end up
        ' alike.
        For Track = 0 To Midi_.Tracks - 1
            Made.Take(Midi_.Events(Track))
        Next Track
        Made.Touched()
        Return Made
    End Function

    ''' <summary>The bytes of the standard MIDI file inside RIFF data, or
    '''   the bytes themselves when they are not such data.</summary>
    Private Shared Function Unwrapped(Bytes() As Byte) As Byte()
        If Bytes Is Nothing OrElse Bytes.Length < 20 OrElse
                Text.Encoding.ASCII.GetString(Bytes, 0, 4) <> "RIFF" OrElse
                Text.Encoding.ASCII.GetString(Bytes, 8, 4) <> "RMID" Then
            Return Bytes                   ' not RIFF data at all - let NAudio rule
        End If
        ' RIFF data is a 12-byte header of "RIFF", a size and "RMID", then chunks of a 4-byte
        ' name, a 4-byte length and the body.
        Dim At = 12
        Do While At + 8 <= Bytes.Length
            Dim Identity = Text.Encoding.ASCII.GetString(Bytes, At, 4)
            Dim Length = BitConverter.ToInt32(Bytes, At + 4)
            If Length < 0 OrElse CLng(At) + 8 + Length > Bytes.Length Then Exit Do
            ' Only the first "data" chunk lying wholly inside the bytes is taken.
            If Identity = "data" AndAlso Length > 0 AndAlso At + 8 + Length <= Bytes.Length Then
                Dim MIDI(Length - 1) As Byte
                Array.Copy(Bytes, At + 8, MIDI, 0, Length)
                Return MIDI
            End If
            At += 8 + Length + (Length And 1)   ' chunks are word aligned
        Loop
        Return Bytes                       ' no standard MIDI file - let NAudio rule
    End Function

    ''' <summary>Whether the named file is a standard MIDI file wrapped in
    '''   RIFF data rather than the standard MIDI file itself.</summary>
    Public Shared Function IsWrapped(FullPath As String) As Boolean
        Try
            Using From As New FileStream(FullPath, FileMode.Open,
                    FileAccess.Read, FileShare.ReadWrite)
                Dim Head(11) As Byte
                ' Files shorter than the 12-byte header are not wrapped.
                If From.Read(Head, 0, 12) <> 12 Then Return False
                Return Encoding.ASCII.GetString(Head, 0, 4) = "RIFF" AndAlso
                    Encoding.ASCII.GetString(Head, 8, 4) = "RMID"
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Reads the events of one track as items - one for each
    '''   recorded action of a standard MIDI file. Notes carry their true
    '''   durations.</summary>
    Private Sub Take(Events As IList(Of MidiEvent))
        Dim Tones As New HashSet(Of Integer)
        For Each One In Events
            If IsChannelMessage(One) Then Tones.Add(One.Channel)
        Next One
        ' A track whose channel messages all use one channel lends that channel to its text and
        ' meta events. A mixed track or a track without channel messages gives channel zero, the
        ' conductor.
        Dim Conduct = If(Tones.Count = 1,
            Enumerable.First(Tones), 0)
        Dim Sounding As New Dictionary(Of Integer, Queue(Of MidiItem))
        Dim At As Long = 0
        For Each One In Events
            ' The latest event time of the track, for notes still sounding at its end.
            At = Math.Max(At, One.AbsoluteTime)
            Dim [When] As Long = One.AbsoluteTime
            If TypeOf One Is NoteEvent Then
                Dim NoteMessage = DirectCast(One, NoteEvent)
                ' The key is unique for each channel and note, since note numbers run 0 to 127;
                ' channel 2, note 60 gives 316.
                Dim Key As Integer = One.Channel * 128 + NoteMessage.NoteNumber
                If One.CommandCode = MidiCommandCode.NoteOn AndAlso NoteMessage.Velocity > 0 Then
                    Dim Note = Add(New MidiItem With {.Kind = MidiItemKind.Note,
                        .Tick = [When], .Channel = One.Channel, .Number = NoteMessage.NoteNumber,
                        .Value = NoteMessage.Velocity, .Length = -1})
                    Dim Queued As Queue(Of MidiItem) = Nothing
                    If Not Sounding.TryGetValue(Key, Queued) Then
                        Queued = New Queue(Of MidiItem)
                        Sounding(Key) = Queued
                    End If
                    ' Each channel and note keeps a first-in, first-out queue, so overlapping
                    ' notes of one pitch end in the order they began.
                    Queued.Enqueue(Note)
                ElseIf One.CommandCode = MidiCommandCode.NoteOff OrElse
                        One.CommandCode = MidiCommandCode.NoteOn Then
                    Dim Queued As Queue(Of MidiItem) = Nothing
                    If Sounding.TryGetValue(Key, Queued) AndAlso Queued.Count > 0 Then
                        Dim Began = Queued.Dequeue
                        Began.Length = [When] - Began.Tick   ' a zero length is a chord
                        Began.OffVelocity = If(One.CommandCode = MidiCommandCode.NoteOff,
                            NoteMessage.Velocity, 0)
                    End If
                ElseIf One.CommandCode = MidiCommandCode.KeyAfterTouch Then
                    Add(New MidiItem With {.Kind = MidiItemKind.KeyPressure,
                        .Tick = [When], .Channel = One.Channel, .Number = NoteMessage.NoteNumber,
                        .Value = NoteMessage.Velocity})
                Else              ' unknown channel messages survive whole
                    Add(New MidiItem With {.Kind = MidiItemKind.Other,
                        .Tick = [When], .Channel = One.Channel, .Raw = One})
                End If
            ElseIf TypeOf One Is ControlChangeEvent Then
                Dim Control = DirectCast(One, ControlChangeEvent)
                Add(New MidiItem With {.Kind = MidiItemKind.ControlChange,
                    .Tick = [When], .Channel = One.Channel,
                    .Number = Control.Controller, .Value = Control.ControllerValue})
            ElseIf TypeOf One Is PatchChangeEvent Then
                Dim Patch = DirectCast(One, PatchChangeEvent)
                Add(New MidiItem With {.Kind = MidiItemKind.ProgramChange,
                    .Tick = [When], .Channel = One.Channel, .Number = Patch.Patch})
            ElseIf TypeOf One Is PitchWheelChangeEvent Then
                Dim Bend = DirectCast(One, PitchWheelChangeEvent)
                Add(New MidiItem With {.Kind = MidiItemKind.PitchBend,
                    .Tick = [When], .Channel = One.Channel, .Value = Bend.Pitch - 8192})
            ElseIf TypeOf One Is ChannelAfterTouchEvent Then
                Dim AfterTouch = DirectCast(One, ChannelAfterTouchEvent)
                Add(New MidiItem With {.Kind = MidiItemKind.ChannelPressure,
                    .Tick = [When], .Channel = One.Channel, .Value = AfterTouch.AfterTouchPressure})
            ElseIf TypeOf One Is TempoEvent Then
                Add(New MidiItem With {.Kind = MidiItemKind.Tempo, .Tick = [When],
                    .MicrosecondsPerBeat = DirectCast(One, TempoEvent).MicrosecondsPerQuarterNote})
            ElseIf TypeOf One Is TimeSignatureEvent Then
                Dim Subdivision = DirectCast(One, TimeSignatureEvent)
                Add(New MidiItem With {.Kind = MidiItemKind.TimeSignature, .Tick = [When],
                    .Numerator = Subdivision.Numerator,
                    .Denominator = CInt(Math.Pow(2, Subdivision.Denominator)),
                    .Clocks = Subdivision.TicksInMetronomeClick,
                    .ThirtySeconds = Subdivision.No32ndNotesInQuarterNote})
            ElseIf TypeOf One Is KeySignatureEvent Then
                Dim Key = DirectCast(One, KeySignatureEvent)
                Dim Flats = Key.SharpsFlats   ' flats arrive as 256 - flats
                ' A byte above 127 counts flats: 253 becomes -3, three flats.
                If Flats > 127 Then Flats -= 256
                Add(New MidiItem With {.Kind = MidiItemKind.KeySignature, .Tick = [When],
                    .Sharps = Flats, .Minor = Key.MajorMinor = 1})
            ElseIf TypeOf One Is TextEvent Then
                Add(New MidiItem With {.Kind = MidiItemKind.Text, .Tick = [When],
                    .Channel = Conduct, .Text = If(DirectCast(One, TextEvent).Text, ""),
                    .TextType = DirectCast(One, MetaEvent).MetaEventType})
            ElseIf Not (TypeOf One Is MetaEvent AndAlso
                    DirectCast(One, MetaEvent).MetaEventType = MetaEventType.EndTrack) Then
                Dim Words = NorbeniaWords(One)
                If Words IsNot Nothing Then
                    Dim Tone = Conduct
                    Dim Found As String = Nothing
                    Dim By As Integer
                    If Words.TryGetValue("channel", Found) AndAlso
                            Integer.TryParse(Found, By) AndAlso By >= 0 AndAlso By <= 16 Then Tone = By
                    Dim Font As String = Nothing
                    If Words.TryGetValue("font", Font) AndAlso Font <> "" Then ChooseFont(Tone, Font)
                    Dim Was As String = Nothing
                    ' Only channels 1 to 16 keep a name; the conductor keeps its font alone.
                    If Tone > 0 AndAlso Words.TryGetValue("instrument", Was) AndAlso Was <> "" Then OurNames(Tone) = Was
                Else              ' sysex and the rest of it
                    Add(New MidiItem With {.Kind = MidiItemKind.Other, .Tick = [When],
                        .Channel = If(IsChannelMessage(One), One.Channel, Conduct),
                        .Raw = One})
                End If
            End If
        Next One
        For Each Began In Sounding.Values
            For Each Note In Began
                ' Notes never ended get the length up to the latest event time of the track, and
                ' at least one tick.
                Note.Length = Math.Max(1, At - Note.Tick)   ' still sounding at the end
            Next Note
        Next Began
        ' Save writes the instrument name twice, in the Norbenia meta and as an instrument-name text
        ' at tick 0. Dropping that text here keeps re-saving from piling up copies.
        For Each Kept In OurNames      ' the instrument name written beside a Norbenia meta is not kept twice
            Dim T = TrackFor(Kept.Key, False)
            If T Is Nothing Then Continue For
            Dim Was = T.Items.FirstOrDefault(Function(I) I.Kind = MidiItemKind.Text AndAlso
                I.TextType = MidiItem.TextInstrument AndAlso I.Tick = 0 AndAlso I.Text = Kept.Value)
            If Was IsNot Nothing Then T.Items.Remove(Was)
        Next Kept
        ' Names are matched only against the track just read, so they are cleared before the next
        ' one.
        OurNames.Clear()
    End Sub
    Private ReadOnly OurNames As New Dictionary(Of Integer, String)

    ''' <summary>Whether the event is a channel message - a command code
    '''   below system exclusive - rather than a meta or system event.</summary>
    Private Shared Function IsChannelMessage(One As MidiEvent) As Boolean
        ' Command codes below system exclusive are the channel voice messages.
        Return One.CommandCode < MidiCommandCode.Sysex 
    End Function

    ''' <summary>Saves the score as a standard MIDI file of format 1: the
    '''   conductor first, then one track per channel that holds items, each
    '''   with the Norbenia events for its chosen font and instrument name.</summary>
    Public Sub Save(FullPath As String)
        Dim File As New MidiEventCollection(1, Ppq)
        For Each Track In Tracks_
            ' Tracks emptied by OnlyChannels or by removals are not written.
            If Track.Channel > 0 AndAlso Track.Items.Count = 0 Then Continue For ' a silent tone gets no track
            Dim Words = Written(Track)
            ' A conductor with no events still gets a tempo of 500000 microseconds per quarter,
            ' which is 120 beats a minute.
            If Track.Channel = 0 AndAlso Words.Count = 0 Then
                Words.Add(New KeyValuePair(Of Integer, MidiEvent) _
                    (0, New TempoEvent(500000, 0)))  ' the Default tempo
            End If
            If Track.Channel = 0 Then
                If FontFor(0) <> "" Then
                    Words.Add(New KeyValuePair(Of Integer, MidiEvent)(0, NorbeniaMeta(0, FontFor(0), "")))
                End If
            Else
                ' No instrument name is written when the track already has an instrument-name text
                ' at tick 0.
                Dim Was = If(Track.Items.Any(Function(I) I.Kind = MidiItemKind.Text AndAlso
                    I.TextType = MidiItem.TextInstrument AndAlso I.Tick = 0), "", Instrument(Track.Channel))
                If Was <> "" OrElse FontFor(Track.Channel) <> "" Then
                    Words.Add(New KeyValuePair(Of Integer, MidiEvent)(0, NorbeniaMeta(Track.Channel, FontFor(Track.Channel), Was)))
                End If
                If Was <> "" Then Words.Add(New KeyValuePair(Of Integer, MidiEvent)(0, New TextEvent(Was, MetaEventType.TrackInstrumentName, 0)))
            End If
            File.AddTrack()
            Dim There = File.GetTrackEvents(File.Tracks - 1)
            ' Sorted by tick, then order key, then position in the list, so events of equal rank
            ' keep the order that Written gave them.
            For Each Blurb In Words.Select(Function(L, I) New With {L, I}) _
                    .OrderBy(Function(X) X.L.Value.AbsoluteTime) _
                    .ThenBy(Function(X) X.L.Key) _
                    .ThenBy(Function(X) X.I) _
                    .Select(Function(X) X.L)
                There.Add(Blurb.Value)
            Next Blurb
        Next Track
        File.PrepareForExport()
        MidiFile.Export(FullPath, File)
    End Sub

    ''' <summary>The events written from one track - the note of departure
    '''   after the note of arrival - each with its own channel and its
    '''   order among events at the same tick.</summary>
    Private Function Written(Track As MidiTrack) As List(Of KeyValuePair(Of Integer, MidiEvent))
        Dim Words As New List(Of KeyValuePair(Of Integer, MidiEvent))
        Dim Add_ = Sub(Order As Integer, One As MidiEvent) Words.Add(New KeyValuePair(Of Integer, MidiEvent)(Order, One))
        For Each I In (From A In Track.Items Order By A.Tick, Rank(A), A.Id)
            ' Conductor items that are channel messages go out on channel 1.
            Dim Tone = Math.Min(16, Math.Max(1, I.Channel))   ' channel events need one of the 16 tones
            Select Case I.Kind
                Case MidiItemKind.Note
                    ' A negative length, as a note still open while reading, is written as zero.
                    Dim Length = Math.Max(0, I.Length)
                    ' Velocity is at least 1, because a note-on with velocity zero would be read
                    ' back as a note-off.
                    Add_(3, New NoteEvent(I.Tick, Tone, MidiCommandCode.NoteOn,
                        Clamp(I.Number, 0, 127), Clamp(I.Value, 1, 127)))
                    ' Order keys within a tick: 0 meta, 1 note-off of a sounding note, 2 other
                    ' channel events, 3 note-on, 4 note-off of a zero-length note. A note ending
                    ' where the same pitch starts again is switched off first, and a zero-length
                    ' note is switched off after its own note-on.
                    Add_(If(Length = 0, 4, 1), New NoteEvent(I.Tick + Length, Tone,
                        MidiCommandCode.NoteOff, Clamp(I.Number, 0, 127), Clamp(I.OffVelocity, 0, 127)))
                Case MidiItemKind.ControlChange
                    Add_(2, New ControlChangeEvent(I.Tick, Tone, CType(Clamp(I.Number, 0, 127), MidiController),
                        Clamp(I.Value, 0, 127)))
                Case MidiItemKind.ProgramChange
                    Add_(2, New PatchChangeEvent(I.Tick, Tone, Clamp(I.Number, 0, 127)))
                Case MidiItemKind.PitchBend
                    Add_(2, New PitchWheelChangeEvent(I.Tick, Tone, Clamp(I.Value + 8192, 0, 16383)))
                Case MidiItemKind.ChannelPressure
                    Add_(2, New ChannelAfterTouchEvent(I.Tick, Tone, Clamp(I.Value, 0, 127)))
                Case MidiItemKind.KeyPressure
                    Add_(2, New NoteEvent(I.Tick, Tone, MidiCommandCode.KeyAfterTouch,
                        Clamp(I.Number, 0, 127), Clamp(I.Value, 0, 127)))
                Case MidiItemKind.Tempo
                    Add_(0, New TempoEvent(Math.Max(1, I.MicrosecondsPerBeat), I.Tick))
                Case MidiItemKind.TimeSignature
                    Add_(0, New TimeSignatureEvent(I.Tick, Clamp(I.Numerator, 1, 255),
                        PowerOfTwo(I.Denominator), Clamp(I.Clocks, 1, 255),
                        Clamp(I.ThirtySeconds, 1, 255)))
                Case MidiItemKind.KeySignature
                    Add_(0, New KeySignatureEvent(Clamp(I.Sharps, -7, 7),
                        If(I.Minor, 1, 0), I.Tick))
                Case MidiItemKind.Text
                    Add_(0, New TextEvent(If(I.Text, ""),
                        CType(Clamp(I.TextType, 1, 127), MetaEventType), I.Tick))
                Case MidiItemKind.Other
                    If I.Raw IsNot Nothing Then
                        ' A clone carries the item's tick, so the stored event is left unchanged.
                        Dim Put = I.Raw.Clone
                        Put.AbsoluteTime = I.Tick
                        Add_(If(TypeOf Put Is MetaEvent, 0, 2), Put)
                    End If
            End Select
        Next I
        Return Words
    End Function
    Private Shared Function Clamp(Value As Integer, Low As Integer, High As Integer) As Integer
        Return Math.Max(Low, Math.Min(High, Value))
    End Function
    Private Shared Function PowerOfTwo(Denominator As Integer) As Integer
        Dim Power = 0
        ' The exponent of the largest power of two not above the denominator, at most 7: 8 gives
        ' 3, 6 gives 2, zero or less gives 0.
        Do While 1 << (Power + 1) <= Math.Max(1, Denominator) AndAlso Power < 7
            Power += 1
        Loop
        Return Power
    End Function
End Class
