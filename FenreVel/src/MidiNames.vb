Option Strict On

''' <summary>
''' The names MIDI numbers go by: notes (middle C, 60, is C4), the General MIDI instruments and
''' drums, the usual controllers, and keys by their sharps or flats; and reading them back.
''' </summary>
Public NotInheritable Class MidiNames

    Private Sub New()
    End Sub

    Private Shared ReadOnly Steps As String() = {"C", "C#", "D", "Eb", "E", "F", "F#", "G", "Ab", "A", "Bb", "B"}

    ''' <summary>The General MIDI instruments, programs 0 to 127.</summary>
    Private Shared ReadOnly Programs As String() = {
        "Acoustic Grand Piano", "Bright Acoustic Piano", "Electric Grand Piano", "Honky-tonk Piano",
        "Electric Piano 1", "Electric Piano 2", "Harpsichord", "Clavinet",
        "Celesta", "Glockenspiel", "Music Box", "Vibraphone", "Marimba", "Xylophone", "Tubular Bells", "Dulcimer",
        "Drawbar Organ", "Percussive Organ", "Rock Organ", "Church Organ", "Reed Organ", "Accordion", "Harmonica", "Tango Accordion",
        "Acoustic Guitar (nylon)", "Acoustic Guitar (steel)", "Electric Guitar (jazz)", "Electric Guitar (clean)",
        "Electric Guitar (muted)", "Overdriven Guitar", "Distortion Guitar", "Guitar Harmonics",
        "Acoustic Bass", "Electric Bass (finger)", "Electric Bass (pick)", "Fretless Bass",
        "Slap Bass 1", "Slap Bass 2", "Synth Bass 1", "Synth Bass 2",
        "Violin", "Viola", "Cello", "Contrabass", "Tremolo Strings", "Pizzicato Strings", "Orchestral Harp", "Timpani",
        "String Ensemble 1", "String Ensemble 2", "Synth Strings 1", "Synth Strings 2",
        "Choir Aahs", "Voice Oohs", "Synth Voice", "Orchestra Hit",
        "Trumpet", "Trombone", "Tuba", "Muted Trumpet", "French Horn", "Brass Section", "Synth Brass 1", "Synth Brass 2",
        "Soprano Sax", "Alto Sax", "Tenor Sax", "Baritone Sax", "Oboe", "English Horn", "Bassoon", "Clarinet",
        "Piccolo", "Flute", "Recorder", "Pan Flute", "Blown Bottle", "Shakuhachi", "Whistle", "Ocarina",
        "Lead 1 (square)", "Lead 2 (sawtooth)", "Lead 3 (calliope)", "Lead 4 (chiff)",
        "Lead 5 (charang)", "Lead 6 (voice)", "Lead 7 (fifths)", "Lead 8 (bass + lead)",
        "Pad 1 (new age)", "Pad 2 (warm)", "Pad 3 (polysynth)", "Pad 4 (choir)",
        "Pad 5 (bowed)", "Pad 6 (metallic)", "Pad 7 (halo)", "Pad 8 (sweep)",
        "FX 1 (rain)", "FX 2 (soundtrack)", "FX 3 (crystal)", "FX 4 (atmosphere)",
        "FX 5 (brightness)", "FX 6 (goblins)", "FX 7 (echoes)", "FX 8 (sci-fi)",
        "Sitar", "Banjo", "Shamisen", "Koto", "Kalimba", "Bagpipe", "Fiddle", "Shanai",
        "Tinkle Bell", "Agogo", "Steel Drums", "Woodblock", "Taiko Drum", "Melodic Tom", "Synth Drum", "Reverse Cymbal",
        "Guitar Fret Noise", "Breath Noise", "Seashore", "Bird Tweet", "Telephone Ring", "Helicopter", "Applause", "Gunshot"}

    ''' <summary>The General MIDI drums on channel 10, keys 35 to 81.</summary>
    Private Shared ReadOnly Drums As String() = {
        "Acoustic Bass Drum", "Bass Drum 1", "Side Stick", "Acoustic Snare", "Hand Clap", "Electric Snare",
        "Low Floor Tom", "Closed Hi-Hat", "High Floor Tom", "Pedal Hi-Hat", "Low Tom", "Open Hi-Hat",
        "Low-Mid Tom", "Hi-Mid Tom", "Crash Cymbal 1", "High Tom", "Ride Cymbal 1", "Chinese Cymbal",
        "Ride Bell", "Tambourine", "Splash Cymbal", "Cowbell", "Crash Cymbal 2", "Vibraslap",
        "Ride Cymbal 2", "Hi Bongo", "Low Bongo", "Mute Hi Conga", "Open Hi Conga", "Low Conga",
        "High Timbale", "Low Timbale", "High Agogo", "Low Agogo", "Cabasa", "Maracas",
        "Short Whistle", "Long Whistle", "Short Guiro", "Long Guiro", "Claves", "Hi Wood Block",
        "Low Wood Block", "Mute Cuica", "Open Cuica", "Mute Triangle", "Open Triangle"}
    Private Const FirstDrum As Integer = 35

    ''' <summary>The controllers that have a name of their own.</summary>
    Private Shared ReadOnly Controllers As New Dictionary(Of Integer, String) From {
        {0, "Bank Select"}, {1, "Modulation"}, {2, "Breath"}, {4, "Foot"}, {5, "Portamento Time"},
        {7, "Volume"}, {8, "Balance"}, {10, "Pan"}, {11, "Expression"}, {32, "Bank Select (fine)"},
        {64, "Sustain Pedal"}, {65, "Portamento"}, {66, "Sostenuto"}, {67, "Soft Pedal"},
        {71, "Resonance"}, {72, "Release Time"}, {73, "Attack Time"}, {74, "Brightness"},
        {91, "Reverb"}, {93, "Chorus"}, {120, "All Sound Off"}, {121, "Reset Controllers"}, {123, "All Notes Off"}}

    ' The major keys by sharps, -7 (seven flats) to 7, and the minor keys likewise.
    Private Shared ReadOnly MajorKeys As String() = {"Cb", "Gb", "Db", "Ab", "Eb", "Bb", "F", "C", "G", "D", "A", "E", "B", "F#", "C#"}
    Private Shared ReadOnly MinorKeys As String() = {"Ab", "Eb", "Bb", "F", "C", "G", "D", "A", "E", "B", "F#", "C#", "G#", "D#", "A#"}

    ''' <summary>The note's name with its octave: 60 is C4, 61 is C#4.</summary>
    Public Shared Function NoteName(Number As Integer) As String
        If Number < 0 OrElse Number > 127 Then Return ""
        Return Steps(Number Mod 12) & (Number \ 12 - 1).ToString()
    End Function

    ''' <summary>The note as a cell shows it, its name and its number: "C4 (60)".</summary>
    Public Shared Function NoteText(Number As Integer) As String
        Return NoteName(Number) & " (" & Number & ")"
    End Function

    ''' <summary>The note written as C4, F#3, Bb5 or a number 0 to 127, else -1. A name may be
    ''' followed by more, as NoteText writes it.</summary>
    Public Shared Function ParseNote(Text As String) As Integer
        Dim Word = FirstWord(Text)
        Dim Number As Integer
        If Integer.TryParse(Word, Number) Then Return If(Number >= 0 AndAlso Number <= 127, Number, -1)
        If Word.Length < 2 Then Return -1
        ' The letter's place in this line is its step above C.
        Dim Letter = "C D EF G A B".IndexOf(Char.ToUpperInvariant(Word(0)))
        If Letter < 0 Then Return -1
        Dim Rest = Word.Substring(1)
        Dim Shift = 0
        Do While Rest.Length > 0 AndAlso (Rest(0) = "#"c OrElse Rest(0) = "b"c)
            Shift += If(Rest(0) = "#"c, 1, -1)
            Rest = Rest.Substring(1)
        Loop
        Dim Octave As Integer
        If Not Integer.TryParse(Rest, Octave) Then Return -1
        Dim Note = (Octave + 1) * 12 + Letter + Shift
        Return If(Note >= 0 AndAlso Note <= 127, Note, -1)
    End Function

    ''' <summary>The drum a key plays on the drum channel, else "".</summary>
    Public Shared Function DrumName(Number As Integer) As String
        If Number < FirstDrum OrElse Number >= FirstDrum + Drums.Length Then Return ""
        Return Drums(Number - FirstDrum)
    End Function

    ''' <summary>The General MIDI instrument of a program, 0 to 127.</summary>
    Public Shared Function ProgramName(Program As Integer) As String
        If Program < 0 OrElse Program > 127 Then Return ""
        Return Programs(Program)
    End Function

    ''' <summary>The program as a cell shows it, counted from 1 as players do: "1 Acoustic Grand Piano".</summary>
    Public Shared Function ProgramText(Program As Integer) As String
        Return (Program + 1).ToString() & " " & ProgramName(Program)
    End Function

    ''' <summary>The program written as a number 1 to 128 (with anything after it) or an
    ''' instrument's name, as 0 to 127; else -1.</summary>
    Public Shared Function ParseProgram(Text As String) As Integer
        Dim Number As Integer
        If Integer.TryParse(FirstWord(Text), Number) Then Return If(Number >= 1 AndAlso Number <= 128, Number - 1, -1)
        Return Array.FindIndex(Programs, Function(Name) String.Equals(Name, If(Text, "").Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The controller as a cell shows it, its number and any name: "7 Volume".</summary>
    Public Shared Function ControllerText(Number As Integer) As String
        Dim Name As String = Nothing
        Return If(Controllers.TryGetValue(Number, Name), Number & " " & Name, Number.ToString())
    End Function

    ''' <summary>The controller written as a number 0 to 127 (with anything after it), else -1.</summary>
    Public Shared Function ParseController(Text As String) As Integer
        Dim Number As Integer
        If Integer.TryParse(FirstWord(Text), Number) AndAlso Number >= 0 AndAlso Number <= 127 Then Return Number
        Return -1
    End Function

    ''' <summary>The key of a key signature: 2 sharps major is "D major", 5 flats minor "Bb minor".</summary>
    Public Shared Function KeyText(Sharps As Integer, Minor As Boolean) As String
        Dim At = Math.Max(-7, Math.Min(7, Sharps)) + 7
        Return If(Minor, MinorKeys(At) & " minor", MajorKeys(At) & " major")
    End Function

    ''' <summary>Reads a key written as "D major" or "Bb minor" (major when neither is said).</summary>
    Public Shared Function ParseKey(Text As String, ByRef Sharps As Integer, ByRef Minor As Boolean) As Boolean
        Dim Words = If(Text, "").Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If Words.Length = 0 OrElse Words.Length > 2 Then Return False
        Dim IsMinor = Words.Length = 2 AndAlso Words(1).Equals("minor", StringComparison.OrdinalIgnoreCase)
        If Words.Length = 2 AndAlso Not IsMinor AndAlso Not Words(1).Equals("major", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim Tonic = Char.ToUpperInvariant(Words(0)(0)) & Words(0).Substring(1)
        Dim At = Array.IndexOf(If(IsMinor, MinorKeys, MajorKeys), Tonic)
        If At < 0 Then Return False
        Sharps = At - 7
        Minor = IsMinor
        Return True
    End Function

    ' The first word of the text, "" for none.
    Private Shared Function FirstWord(Text As String) As String
        Dim Words = If(Text, "").Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Return If(Words.Length = 0, "", Words(0))
    End Function

End Class
