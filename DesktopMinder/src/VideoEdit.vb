''' <summary>
''' A span of frames in one layer, in its picture or in its sound.
''' </summary>
Public NotInheritable Class GapSpan
    Public ReadOnly Property Layer As Integer
    Public ReadOnly Property IsPicture As Boolean
    Public ReadOnly Property From As Long
    Public ReadOnly Property Till As Long

    ''' <summary>
    ''' Layer and IsPicture say where the span is, and From and Till say when.
    ''' </summary>
    Public Sub New(Layer As Integer, IsPicture As Boolean, From As Long, Till As Long)
        Me.Layer = Layer
        Me.IsPicture = IsPicture
        Me.From = From
        Me.Till = Till
    End Sub
    ''' <summary>
    ''' Till is not counted: a span from 10 till 25 holds 15 frames.
    ''' </summary>
    Public ReadOnly Property Frames As Long
        Get
            Return Till - From
        End Get
    End Property
End Class

''' <summary>
''' A span of a source, from one instant till another.
''' </summary>
Public Structure SourceSpan
    Public From As Instant
    Public Till As Instant

    Public Sub New(From As Instant, Till As Instant)
        Me.From = From
        Me.Till = Till
    End Sub
End Structure
