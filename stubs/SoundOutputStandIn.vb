' Stand-in for a sound output device (NAudio's waveOut output, WaveOutEvent, needs Windows'
' winmm.dll, which is not here): it takes the sound it is given at the pace it would be heard,
' and hears it nowhere. Its position, pausing, stopping and end behave as a device's do.
Imports System.Threading
Imports NAudio.Wave

Public Class SoundOutputStandIn
    Implements IWavePlayer, IWavePosition

    Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped

    Private Source As IWaveProvider
    Private State As PlaybackState = PlaybackState.Stopped
    Private Taker As Thread
    ' Bytes taken from the source since it was given.
    Private Taken As Long
    ' Where the end of play is told, as a device tells it: on the thread that made the output.
    Private ReadOnly Context As SynchronizationContext = SynchronizationContext.Current

    Public Property Volume As Single = 1.0F Implements IWavePlayer.Volume

    Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
        Get
            Return State
        End Get
    End Property

    Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat, IWavePosition.OutputWaveFormat
        Get
            Return Source?.WaveFormat
        End Get
    End Property

    Public Sub Init(WaveProvider As IWaveProvider) Implements IWavePlayer.Init
        Source = WaveProvider
        Interlocked.Exchange(Taken, 0)
    End Sub

    Public Sub Play() Implements IWavePlayer.Play
        If Source Is Nothing Then Throw New InvalidOperationException("Init must be called first.")
        If State = PlaybackState.Stopped Then
            State = PlaybackState.Playing
            Taker = New Thread(AddressOf Take) With {.IsBackground = True, .Name = "Sound output stand-in"}
            Taker.Start()
        Else
            State = PlaybackState.Playing
        End If
    End Sub

    Public Sub Pause() Implements IWavePlayer.Pause
        If State = PlaybackState.Playing Then State = PlaybackState.Paused
    End Sub

    Public Sub [Stop]() Implements IWavePlayer.Stop
        State = PlaybackState.Stopped
    End Sub

    Public Function GetPosition() As Long Implements IWavePosition.GetPosition
        Return Interlocked.Read(Taken)
    End Function

    ' Takes a twentieth of a second at a time, no faster than it would be heard, until the
    ' source runs out or play is stopped.
    Private Sub Take()
        Dim Failed As Exception = Nothing
        Try
            Dim Format = Source.WaveFormat
            Dim Block = Math.Max(Format.BlockAlign, Format.AverageBytesPerSecond \ 20 \ Format.BlockAlign * Format.BlockAlign)
            Dim Buffer(Block - 1) As Byte
            Dim Clock = Diagnostics.Stopwatch.StartNew()
            Dim Heard As Long = 0
            Do While State <> PlaybackState.Stopped
                ' The clock stands still while paused, so play goes on at its pace after.
                If State = PlaybackState.Paused Then
                    Clock.Stop()
                    Thread.Sleep(10)
                    Continue Do
                End If
                Clock.Start()
                Dim Got = Source.Read(Buffer, 0, Block)
                If Got <= 0 Then Exit Do
                Interlocked.Add(Taken, Got)
                ' Waits until the sound taken so far would have been heard.
                Heard += CLng(Got * 1000L / Format.AverageBytesPerSecond)
                Dim Ahead = Heard - Clock.ElapsedMilliseconds
                If Ahead > 0 Then Thread.Sleep(CInt(Ahead))
            Loop
        Catch ex As Exception
            Failed = ex
        End Try
        State = PlaybackState.Stopped
        Dim Told = New StoppedEventArgs(Failed)
        If Context Is Nothing Then
            RaiseEvent PlaybackStopped(Me, Told)
        Else
            Context.Post(Sub(Nothing_) RaiseEvent PlaybackStopped(Me, Told), Nothing)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

End Class
