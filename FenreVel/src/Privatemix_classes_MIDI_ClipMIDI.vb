Imports System.Collections.Generic

Public Structure MidiClipNote
    Public Start As Double
    Public Finish As Double
    Public Pitch As Integer
    Public Velocity As Integer
    Public Sub New(NewStart As Double, NewFinish As Double, NewPitch As Integer, NewVelocity As Integer)
        Start = NewStart
        ' A Finish before Start is raised to Start, so a note never has negative length: (2.0,
        ' 1.5) becomes 2.0 to 2.0.
        Finish = Math.Max(NewStart, NewFinish)
        Pitch = NewPitch
        Velocity = NewVelocity
    End Sub
End Structure

''' <summary> A MIDI part: one <see cref="StretchItem"/> whose <see cref="Notes"/> are notes
''' (carried by Start / Finish / Pitch / <see cref="MidiClipNote.Velocity"/>). </summary>
Public Class ClipMIDI : Inherits ClipBasic
    ' One MIDI part: a ClipBasic whose Notes are notes (Start / Finish / Pitch /
    ' MidiClipNote.Velocity).
    Public Sub New(NewStart As Double, NewFinish As Double, Optional NewText As String = "")
        MyBase.New(NewStart, NewFinish, NewText, 0)
        ' The part is fixed in place: it can be neither moved nor stretched at either end.
        CanMove = False : CanStretchStart = False : CanStretchFinish = False
    End Sub
    Private _Channel As Integer
    Public Property Channel As Integer
        Get
            Return _Channel
        End Get
        Set(Value As Integer)
            _Channel = Value
        End Set
    End Property
    Private _Notes As New List(Of MidiClipNote)

    Public Property Notes As List(Of MidiClipNote)
        Get
            Return _Notes
        End Get
        Set(Value As List(Of MidiClipNote))
            ' Nothing becomes an empty list, so Notes is never Nothing.
            _Notes = If(Value, New List(Of MidiClipNote))
        End Set
    End Property

    Public Overrides Function Copy() As StretchItem
        Dim ClipCopy As ClipMIDI = CType(MyBase.Copy(), ClipMIDI)
        ' The copy gets its own list, so changing one part's notes leaves the other's alone.
        ' MidiClipNote is a structure, so the notes themselves are copied by value.
        ClipCopy._Notes = New List(Of MidiClipNote)(_Notes)
        Return ClipCopy
    End Function

End Class
