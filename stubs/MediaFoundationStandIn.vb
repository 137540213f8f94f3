' Stand-in for NAudio's MediaFoundationReader (Windows Media Foundation, mfplat.dll, which is not
' here): ffmpeg, at the path it is given, decodes the file's first sound into a WAV of 32-bit
' float samples in the temp folder, and that is read, so a FLAC, MP3 or M4A is heard, measured
' and drawn as Media Foundation would give it. The decoded file goes when the reader does.
Imports System.IO
Imports NAudio.Wave

Public Class MediaFoundationStandIn
    Inherits WaveStream

    Private ReadOnly Decoded As String
    Private ReadOnly Reader As WaveFileReader
    ' ffmpeg marks the samples as extensible; they are told as the plain float they are.
    Private ReadOnly Format As WaveFormat

    Public Sub New(Tool As String, FullPath As String)
        If String.IsNullOrEmpty(Tool) Then Throw New FileNotFoundException("ffmpeg is needed to read " & Path.GetFileName(FullPath) & ".")
        Decoded = Path.Combine(Path.GetTempPath(), "Decoded " & Guid.NewGuid().ToString("N") & ".wav")
        Dim Run As New Diagnostics.ProcessStartInfo(Tool, "-v error -nostdin -y -i """ & FullPath & """ -map 0:a:0 -c:a pcm_f32le """ & Decoded & """") With {
            .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True}
        Using Decoding = Diagnostics.Process.Start(Run)
            Dim Said = Decoding.StandardError.ReadToEnd()
            Decoding.WaitForExit()
            If Decoding.ExitCode <> 0 OrElse Not File.Exists(Decoded) Then
                Try : File.Delete(Decoded) : Catch : End Try
                Throw New InvalidDataException(Path.GetFileName(FullPath) & " could not be decoded: " & Said.Trim())
            End If
        End Using
        Reader = New WaveFileReader(Decoded)
        Format = WaveFormat.CreateIeeeFloatWaveFormat(Reader.WaveFormat.SampleRate, Reader.WaveFormat.Channels)
    End Sub

    Public Overrides ReadOnly Property WaveFormat As WaveFormat
        Get
            Return Format
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return Reader.Length
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return Reader.Position
        End Get
        Set(value As Long)
            Reader.Position = value
        End Set
    End Property

    Public Overrides Function Read(Buffer() As Byte, Offset As Integer, Count As Integer) As Integer
        Return Reader.Read(Buffer, Offset, Count)
    End Function

    Protected Overrides Sub Dispose(Disposing As Boolean)
        If Disposing Then
            Reader.Dispose()
            Try : File.Delete(Decoded) : Catch : End Try
        End If
        MyBase.Dispose(Disposing)
    End Sub

End Class
