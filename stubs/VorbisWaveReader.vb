' Stand-in for NAudio.Vorbis' VorbisWaveReader (the package NAudio.Vorbis is not served here):
' a NAudio WaveStream that reads an Ogg Vorbis file as 32-bit float samples, handing the decoding
' on to the served NVorbis.
Imports NAudio.Wave

Namespace NAudio.Vorbis

    Public Class VorbisWaveReader
        Inherits WaveStream
        Implements ISampleProvider

        Private ReadOnly Decoder As Global.NVorbis.VorbisReader
        Private ReadOnly Format As WaveFormat
        ' Floats read for a byte read, kept between reads.
        Private Floats As Single() = Array.Empty(Of Single)()

        Public Sub New(FileName As String)
            Me.New(New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read), True)
        End Sub

        Public Sub New(SourceStream As IO.Stream, Optional CloseOnDispose As Boolean = False)
            Decoder = New Global.NVorbis.VorbisReader(SourceStream, CloseOnDispose)
            Format = WaveFormat.CreateIeeeFloatWaveFormat(Decoder.SampleRate, Decoder.Channels)
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return Format
            End Get
        End Property

        ' One frame of samples, in bytes.
        Private ReadOnly Property FrameBytes As Integer
            Get
                Return Format.Channels * 4
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return Decoder.TotalSamples * FrameBytes
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return Decoder.SamplePosition * FrameBytes
            End Get
            Set(value As Long)
                Decoder.SamplePosition = Math.Max(0, Math.Min(Decoder.TotalSamples, value \ FrameBytes))
            End Set
        End Property

        Public Overrides Function Read(Buffer As Byte(), Offset As Integer, Count As Integer) As Integer
            ' Whole frames only, so a sample is never split between reads.
            Dim Wanted As Integer = (Count \ FrameBytes) * Format.Channels
            If Floats.Length < Wanted Then Floats = New Single(Wanted - 1) {}
            Dim Got As Integer = Read(Floats, 0, Wanted)
            System.Buffer.BlockCopy(Floats, 0, Buffer, Offset, Got * 4)
            Return Got * 4
        End Function

        Public Overloads Function Read(Buffer As Single(), Offset As Integer, Count As Integer) As Integer Implements ISampleProvider.Read
            Return Decoder.ReadSamples(Buffer, Offset, Count)
        End Function

        Protected Overrides Sub Dispose(Disposing As Boolean)
            If Disposing Then Decoder.Dispose()
            MyBase.Dispose(Disposing)
        End Sub

    End Class

End Namespace
