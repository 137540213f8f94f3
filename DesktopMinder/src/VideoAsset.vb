Imports System.Xml.Linq

''' <summary>
''' One imported movie: an immutable fact. Identity, display name, length,
''' its geometry (time base, frame rate, size) and its sound's shape
''' (sample rate, channels - zero until the waveform reports what the file
''' really holds; a silent movie stays zero-zero) are read at import from
''' the container itself; <see cref="Kept"/> is the source document round-trip
''' remainder. Invariant: the values never change; the picture inside
''' <c>Source<i>Id</i></c> never changes - only the name may follow the file
''' (Relink), and a reconcile swaps name, size and length when the file has
''' changed. The moments carve the film the asset supplies; the asset itself
''' is the source.
''' </summary>
Public NotInheritable Class VideoAsset

    Public ReadOnly Property Id As String = ""

    Public ReadOnly Property Name As String = ""

    Public ReadOnly Property Size As Long

    Public ReadOnly Property Length As Instant

    '## the clock ticks of this file: one tick = TimeBase seconds (e.g. 1/60th),
    '## so an Instant reads as whole number of frames. TimeBase.Value is presumed
    '## positive - the reader never supplies anything else.
    Public ReadOnly Property TimeBase As Instant

    '## the frame rate as a ratio (numerator/denominator fps, e.g. 60000/1001):
    '## periods are whole multiples of rates. Rate.Value is presumed positive.
    Public ReadOnly Property Rate As Instant

    Public ReadOnly Property Width As Integer

    Public ReadOnly Property Height As Integer

    '## hertz, 0 before the waveform told the truth
    Public ReadOnly Property SampleRate As Integer

    '## number of sound channels, 0 before the waveform told the truth
    Public ReadOnly Property Channels As Integer

    '## invariant: kept by identity, never interpreted - like Layer.Kept and
    '## Moment.Kept (never null: TargetDocument.Defaulted)
    Friend ReadOnly Property Kept As XElement

    Public Sub New(Id As String, Name As String, Size As Long,
                   Length As Instant, TimeBase As Instant, Rate As Instant,
                   Width As Integer, Height As Integer, Optional Kept As XElement = Nothing)
        ' Null Id and Name become empty strings, so comparisons never meet Nothing.
        Me.Id = If(Id, "")
        Me.Name = If(Name, "")
        Me.Size = Size
        Me.Length = Length
        Me.TimeBase = TimeBase
        Me.Rate = Rate
        Me.Width = Width
        Me.Height = Height
        ' Stored as passed; when the argument is left out this is Nothing.
        Me.Kept = Kept
    End Sub

    ' The copy behind WithSound, WithName and WithFile: geometry and Kept come from Source.
    Private Sub New(Source As VideoAsset, Name As String, Size As Long, Length As Instant,
                    SampleRate As Integer, Channels As Integer)
        Me.New(Source.Id, Name, Size, Length, Source.TimeBase, Source.Rate,
               Source.Width, Source.Height, Source.Kept)
        Me.SampleRate = SampleRate
        Me.Channels = Channels
    End Sub

    '## the asset learned its sound's shape (store: AssetPool.Sounded)
    Public Function WithSound(NewSampleRate As Integer, NewChannels As Integer) As VideoAsset
        ' The copy is shallow: it shares Kept and every other field, and the original
        ' is never altered. The ReadOnly backing fields can only be written in a
        ' constructor.
        ' A negative report floors to zero, e.g. -2 channels become 0, which reads the same as
        ' "not yet reported".
        Dim Renewed As New VideoAsset(Me, Name, Size, Length,
                                      Math.Max(0, NewSampleRate), Math.Max(0, NewChannels))
        Return Renewed
    End Function

    '## only the name follows the file (store: AssetPool.Renamed); the fact
    '## itself - size, length, geometry - stays
    Public Function WithName(NewName As String) As VideoAsset
        ' A null name becomes empty; size, length, geometry and sound shape carry over unchanged.
        Dim Renewed As New VideoAsset(Me, If(NewName, ""), Size, Length, SampleRate, Channels)
        Return Renewed
    End Function

    '## the file itself changed under the same Id (store: AssetPool.Reconciled);
    '## name, size and length are its fact
    Public Function WithFile(NewName As String, NewSize As Long,
                             NewLength As Instant) As VideoAsset
        ' Size is taken as given, unchecked. TimeBase, Rate, Width, Height, SampleRate and
        ' Channels stay those of the original.
        Dim Renewed As New VideoAsset(Me, If(NewName, ""), NewSize, NewLength, SampleRate, Channels)
        Return Renewed
    End Function

End Class
