Option Strict On

Imports System.Runtime.CompilerServices

Namespace SuperAudio
    ''' <summary>What an audio file's properties tell of its quality.</summary>
    Public Module Extensions

        ''' <summary>Words in a codec's description that mean nothing was lost.</summary>
        Private ReadOnly LosslessWords As String() = {"flac", "pcm", "alac", "aiff", "wavpack", "monkey", "lossless"}

        ''' <summary>The file's bit rate in kbps: as its properties give it, else measured from its
        ''' size and length; 0 when neither is known.</summary>
        <Extension>
        Public Function BitrateOf(File As IO.FileInfo, Properties As TagLib.Properties) As Integer
            If Properties Is Nothing Then Return 0
            If Properties.AudioBitrate > 0 Then Return Properties.AudioBitrate
            Dim Seconds As Double = Properties.Duration.TotalSeconds
            If Seconds <= 0 OrElse Not File.Exists Then Return 0
            Return CInt(File.Length * 8 / Seconds / 1000)
        End Function

        ''' <summary>True when the file's sound is kept without loss, plain or compressed.</summary>
        <Extension>
        Public Function LosslessKind(File As IO.FileInfo, Properties As TagLib.Properties) As Boolean
            If Properties IsNot Nothing Then
                For Each Codec As TagLib.ICodec In Properties.Codecs
                    If Codec Is Nothing OrElse Codec.MediaTypes = TagLib.MediaTypes.Video Then Continue For
                    Dim Said As String = If(Codec.Description, "").ToLowerInvariant()
                    If LosslessWords.Any(Function(Word) Said.Contains(Word)) Then Return True
                Next
            End If
            Select Case File.Extension.ToLowerInvariant()
                Case ".flac", ".wav", ".aif", ".aiff", ".wv", ".ape" : Return True
                Case Else : Return False
            End Select
        End Function

        ''' <summary>The quality of sound at a bit rate in kbps: XQ for lossless sound finer than
        ''' a CD, HQ for lossless sound, SQ for good lossy sound (192 kbps and up), LQ below.
        ''' Without Lossless, a rate only lossless sound reaches counts as lossless.</summary>
        <Extension>
        Public Function QualityOf(Kbps As Integer, Optional Lossless As Boolean = False,
                                  Optional Hertz As Integer = 0, Optional Bits As Integer = 0) As AudioQuality
            ' A CD is 1411 kbps: 44100 Hz, 16 bits, two channels.
            If Lossless OrElse Kbps >= 700 Then
                If Hertz > 48000 OrElse Bits > 16 OrElse (Hertz = 0 AndAlso Bits = 0 AndAlso Kbps > 1411) Then Return AudioQuality.XQ
                Return AudioQuality.HQ
            End If
            If Kbps >= 192 Then Return AudioQuality.SQ
            Return AudioQuality.LQ
        End Function

    End Module
End Namespace
