Imports FenreVel

''' <summary>
''' Static table of shortcuts per editor kind. Each kind's own rows are searched before the common
''' ones, so a kind can take over a common chord.
''' </summary>
Public NotInheritable Class KeyMap

    Private Const Ctrl As Keys = Keys.Control
    Private Const Shift As Keys = Keys.Shift

    ''' <summary>A verb and the chords that fire it. The first chord is also the label's.</summary>
    Private Structure Row
        Friend Verb As KeyVerb
        Friend Chords As Keys()
    End Structure

    ''' <summary>The shortcuts shared by every editor.</summary>
    Private Shared ReadOnly Common() As Row = {
        R(KeyVerb.Undo, Keys.Control Or Keys.Z), R(KeyVerb.Redo, Keys.Control Or Keys.Y, Keys.Control Or Keys.Shift Or Keys.Z),
        R(KeyVerb.Delete, Keys.Delete, Keys.Shift Or Keys.Delete), R(KeyVerb.Play, Keys.Space), R(KeyVerb.SelectAll, Keys.Control Or Keys.A), R(KeyVerb.Deselect, Keys.Escape),
        R(KeyVerb.Copy, Keys.Control Or Keys.C), R(KeyVerb.Cut, Keys.Control Or Keys.X), R(KeyVerb.Paste, Keys.Control Or Keys.V),
        R(KeyVerb.ZoomIn, Keys.Oemplus, Keys.Add, Keys.Shift Or Keys.Oemplus, Keys.Control Or Keys.Oemplus, Keys.Control Or Keys.Shift Or Keys.Oemplus),
        R(KeyVerb.ZoomOut, Keys.OemMinus, Keys.Subtract, Keys.Control Or Keys.OemMinus),
        R(KeyVerb.ZoomFit, Keys.Control Or Keys.D0),
        R(KeyVerb.StepBack, Keys.Left), R(KeyVerb.StepForward, Keys.Right), R(KeyVerb.Home, Keys.Home), R(KeyVerb.[End], Keys.[End])
    }

    Private Shared ReadOnly AudioRows() As Row = {
        R(KeyVerb.Record, Keys.R), R(KeyVerb.Monitor, Keys.M),
        R(KeyVerb.Silence, Keys.Control Or Keys.L),
        R(KeyVerb.SecondBack, Keys.Control Or Keys.Left), R(KeyVerb.SecondForward, Keys.Control Or Keys.Right),
        R(KeyVerb.ExtendBack, Keys.Shift Or Keys.Left), R(KeyVerb.ExtendForward, Keys.Shift Or Keys.Right),
        R(KeyVerb.ExtendHome, Keys.Shift Or Keys.Home), R(KeyVerb.ExtendEnd, Keys.Shift Or Keys.[End]),
        R(KeyVerb.LayerUp, Keys.Up), R(KeyVerb.LayerDown, Keys.Down)
    }
    ''' <summary>
    ''' Video binds SecondBack and SecondForward to Shift+arrows, while audio binds them to
    ''' Ctrl+arrows.
    ''' </summary>
    Private Shared ReadOnly VideoRows() As Row = {R(KeyVerb.SecondBack, Keys.Shift Or Keys.Left), R(KeyVerb.SecondForward, Keys.Shift Or Keys.Right)}
    ''' <summary>
    ''' Plain Left and Right here shadow the common StepBack and StepForward, so arrow keys move
    ''' notes in MIDI. Home and End still scroll.
    ''' </summary>
    Private Shared ReadOnly MidiRows() As Row = {
        R(KeyVerb.NudgeLeft, Keys.Left), R(KeyVerb.NudgeRight, Keys.Right), R(KeyVerb.NudgeUp, Keys.Up), R(KeyVerb.NudgeDown, Keys.Down),
        R(KeyVerb.OctaveUp, Keys.Shift Or Keys.Up), R(KeyVerb.OctaveDown, Keys.Shift Or Keys.Down)
    }
    ''' <summary>
    ''' Deselect is listed again here so that Ctrl+D also deselects in an image. Because this row wins,
    ''' KeysOf returns both chords for an image and the label reads "Esc".
    ''' </summary>
    Private Shared ReadOnly ImageRows() As Row = {
        R(KeyVerb.PanLeft, Keys.Left), R(KeyVerb.PanRight, Keys.Right), R(KeyVerb.PanUp, Keys.Up), R(KeyVerb.PanDown, Keys.Down),
        R(KeyVerb.Deselect, Keys.Escape, Keys.Control Or Keys.D),
        R(KeyVerb.ZoomActual, Keys.Control Or Keys.D1),
        R(KeyVerb.BrushSmaller, Keys.Oem4),
        R(KeyVerb.BrushLarger, Keys.Oem6)
    }
    Private Shared ReadOnly FolderRows() As Row = {
        R(KeyVerb.Refresh, Keys.F5),
        R(KeyVerb.Rename, Keys.F2), R(KeyVerb.Open, Keys.Enter), R(KeyVerb.GoUp, Keys.Back, Keys.Alt Or Keys.Up),
        R(KeyVerb.MoveLeft, Keys.Left), R(KeyVerb.MoveRight, Keys.Right), R(KeyVerb.MoveUp, Keys.Up), R(KeyVerb.MoveDown, Keys.Down),
        R(KeyVerb.ExtendBack, Keys.Shift Or Keys.Left), R(KeyVerb.ExtendForward, Keys.Shift Or Keys.Right),
        R(KeyVerb.ExtendUp, Keys.Shift Or Keys.Up), R(KeyVerb.ExtendDown, Keys.Shift Or Keys.Down)
    }

    ''' <summary>
    ''' Shared members only; never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' ParamArray keeps the chords in written order, so the first one written is the one a label
    ''' shows.
    ''' </summary>
    Private Shared Function R(Verb As KeyVerb, ParamArray Chords() As Keys) As Row
        Return New Row With {.Verb = Verb, .Chords = Chords}
    End Function

    Private Shared Function RowsOf(Kind As EditorKind) As Row()
        Select Case Kind
            Case EditorKind.Folder : Return FolderRows
            Case EditorKind.Audio : Return AudioRows
            Case EditorKind.Video : Return VideoRows
            Case EditorKind.Midi : Return MidiRows
            Case EditorKind.Image : Return ImageRows
            Case Else
                ' An unknown kind has no rows of its own and gets only the common ones.
                Return Array.Empty(Of Row)
        End Select
    End Function

    ''' <summary>The verb a chord fires inside kind, falling back on the common rows.</summary>
    Public Shared Function VerbOf(Kind As EditorKind, Key As Keys) As KeyVerb
        ' None fires nothing, not even the common rows.
        If Kind = EditorKind.None Then Return KeyVerb.None
        ' The kind's rows come first. For example, Left in MIDI gives NudgeLeft, not
        ' StepBack.
        For Each Rows In {RowsOf(Kind), Common}
            For Each One In Rows
                ' Matching is exact, modifiers included, and the first row holding the chord wins.
                If Array.IndexOf(One.Chords, Key) >= 0 Then Return One.Verb
            Next
        Next
        Return KeyVerb.None
    End Function

    ''' <summary>Every chord that fires verb inside kind, falling back on the common rows.</summary>
    Public Shared Function KeysOf(Kind As EditorKind, Verb As KeyVerb) As Keys()
        ' None has no chords, not even common ones.
        If Kind = EditorKind.None Then Return Array.Empty(Of Keys)
        For Each Rows In {RowsOf(Kind), Common}
            For Each One In Rows
                ' The chords of the first matching row are returned as they are, not merged with
                ' common ones. This is the table's own array, so writing into it changes the map.
                If One.Verb = Verb Then Return One.Chords
            Next
        Next
        Return Array.Empty(Of Keys)
    End Function

    ''' <summary>
    ''' Every verb this kind fires, in menu order - its own rows first, then the
    ''' common ones not already named.
    ''' </summary>
    Public Shared Function VerbsOf(Kind As EditorKind) As List(Of KeyVerb)
        Dim Out As New List(Of KeyVerb)
        If Kind = EditorKind.None Then Return Out
        For Each Rows In {RowsOf(Kind), Common}
            For Each One In Rows
                ' The kind's order is kept, and a verb already named is skipped. This is a linear
                ' scan, which is fine for tables this small.
                If Not Out.Contains(One.Verb) Then Out.Add(One.Verb)
            Next
        Next
        Return Out
    End Function

    ''' <summary>The text Label writes for verb - its first chord, or blank.</summary>
    Public Shared Function TextOf(Kind As EditorKind, Verb As KeyVerb) As String
        Dim Chords() As Keys = KeysOf(Kind, Verb)
        ' An unbound verb gives an empty string.
        Return If(Chords.Length > 0, Named(Chords(0)), "")
    End Function

    ''' <summary>The kind-bound, verb-keyed text lookup.</summary>
    Public Shared Function TextFor(Kind As EditorKind) As Func(Of KeyVerb, String)
        ' The returned function holds on to Kind for every later lookup.
        Return Function(Verb As KeyVerb) TextOf(Kind, Verb)
    End Function

    ''' <summary>A key read for a label, such as "Ctrl+R".</summary>
    Public Shared Function Named(Key As Keys) As String
        Dim Out As String = ""
        ' Modifiers are always written Ctrl, Shift, Alt in that order. For example, Control Or
        ' Shift Or Z reads "Ctrl+Shift+Z".
        If (Key And Keys.Control) = Keys.Control Then Out &= "Ctrl+"
        If (Key And Keys.Shift) = Keys.Shift Then Out &= "Shift+"
        If (Key And Keys.Alt) = Keys.Alt Then Out &= "Alt+"
        ' KeyCode strips the modifier bits before naming the key.
        Select Case Key And Keys.KeyCode
            Case Keys.Escape : Return Out & "Esc"
            Case Keys.Oemplus, Keys.Add : Return Out & "+"
            Case Keys.OemMinus, Keys.Subtract : Return Out & "-"
            Case Keys.Oem4 : Return Out & "["
            Case Keys.Oem6 : Return Out & "]"
            ' D0..D9 become their digit. For example, Control Or D1 gives "0" plus 1, so "Ctrl+1".
            Case Keys.D0 To Keys.D9 : Return Out & ChrW(AscW("0"c) + CInt(Key And Keys.KeyCode) - Keys.D0).ToString()
            ' Any other key uses its enum name, for example "F5", "Delete" or "Space".
            Case Else : Return Out & (Key And Keys.KeyCode).ToString()
        End Select
    End Function

    ''' <summary>
    ''' What a wheel turn does with no modifier in this kind. Zooms in an
    ''' image; pans every other editor.
    ''' </summary>
    Public Shared Function PlainWheel(Kind As EditorKind) As WheelUse
        Return If(Kind = EditorKind.Image, WheelUse.Zoom, WheelUse.PanTime)
    End Function

    ''' <summary>
    ''' Whether Focused keeps Key to itself - a typed-into, scrolled or
    ''' value-stepped control, unless the chord carries Ctrl.
    ''' </summary>
    Public Shared Function Leaves(Focused As Control, Key As Keys) As Boolean
        ' With nothing focused, every key goes to the map.
        If Focused Is Nothing Then Return False
        ' Text and browser controls keep every key, Ctrl chords included.
        If TypeOf Focused Is TextBoxBase OrElse TypeOf Focused Is WebBrowserBase OrElse TypeOf Focused Is Microsoft.Web.WebView2.WinForms.WebView2 Then Return True
        Dim Box As ComboBox = TryCast(Focused, ComboBox)
        ' An editable combo keeps every key. A drop-down list gives up only Ctrl chords.
        If Box IsNot Nothing Then Return Box.DropDownStyle <> ComboBoxStyle.DropDownList OrElse (Key And Keys.Control) <> Keys.Control
        If TypeOf Focused Is TrackBar Then
            ' A track bar gives up Ctrl chords, keeps its stepping keys, and gives up all others.
            If (Key And Keys.Control) = Keys.Control Then Return False
            Select Case Key And Keys.KeyCode
                Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.[Home], Keys.[End], Keys.PageUp, Keys.PageDown
                    Return True
            End Select
        End If
        Return False
    End Function

End Class
