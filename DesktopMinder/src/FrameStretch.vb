Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>One run of frames of one film within one moment's look,
'''    consecutive and equally far apart. Every frame in the run is held here
'''    until the stretch is released.</summary>
Public NotInheritable Class FrameStretch

    Friend Sub New(ByVal Film As String, ByVal Box As Size,
                   ByVal TimeBase As Instant,
                   ByVal Ticks As List(Of Long),
                   ByVal Pictures As List(Of Bitmap),
                   ByVal FirstDecoded As Instant,
                   ByVal From As Instant, ByVal Till As Instant,
                   ByVal FromStart As Boolean, ByVal ReachesEnd As Boolean)
        _Film = Film : _Box = Box
        Me.TimeBase = TimeBase
        ' Ticks and Pictures are kept as given, one tick per picture; IndexAt relies on the ticks
        ' ascending.
        Me.Ticks = Ticks
        Me.Pictures = Pictures
        Me.FirstDecoded = FirstDecoded
        Me.From = From
        Me.Till = Till
        Me.FromStart = FromStart
        Me.ReachesEnd = ReachesEnd
        For Each One In Pictures
            ' CLng before multiplying keeps large frames from overflowing Integer; at 4 bytes a
            ' pixel a 640x360 frame costs 921,600. Bytes keeps this figure even after Release.
            Cost += CLng(One.Width) * One.Height * 4L
        Next
    End Sub

    Public ReadOnly Property Film As String
    Public ReadOnly Property Box As Size
    Public ReadOnly Property TimeBase As Instant
    ''' <summary>The first instant the reading decoded.</summary>
    Public ReadOnly Property FirstDecoded As Instant
    ''' <summary>What the reading believed first.</summary>
    Public ReadOnly Property From As Instant
    ''' <summary>What the reading believed last.</summary>
    Public ReadOnly Property Till As Instant

    ''' <summary>Whether the work started where the moment says it should.</summary>
    Public ReadOnly Property FromStart As Boolean

    ''' <summary>Whether this run went on until the film had nothing more to say.</summary>
    Public ReadOnly Property ReachesEnd As Boolean

    Private ReadOnly Ticks As List(Of Long)
    Private ReadOnly Pictures As List(Of Bitmap)
    Private ReadOnly Cost As Long
    Private Released As Boolean = False

    Public ReadOnly Property Count As Integer
        Get
            ' Zero after Release, so Covers is false and IndexAt gives -1.
            Return If(Released, 0, Ticks.Count)
        End Get
    End Property

    ''' <summary>The presentation tick of the Index frame.</summary>
    Public Function TickOf(ByVal Index As Integer) As Long
        Return Ticks(Index)
    End Function

    ''' <summary>The Index frame's instant on the clock of the file.</summary>
    Public Function TimeOf(ByVal Index As Integer) As Instant
        ' Ticks survive Release, so TickOf and TimeOf still answer afterwards.
        Return Instant.FromTicks(Ticks(Index), TimeBase)
    End Function

    ''' <summary>The Index frame's picture, still held by this stretch;
    '''    Nothing once the stretch is released.</summary>
    Public Function Picture(ByVal Index As Integer) As Bitmap
        Return If(Released, Nothing, Pictures(Index))
    End Function

    Public ReadOnly Property Bytes As Long
        Get
            Return Cost
        End Get
    End Property

    ''' <summary>Whether At lies from the first frame's instant up to,
    '''    but not including, Till.</summary>
    Public Function Covers(ByVal At As Instant) As Boolean
        ' Half-open: from frame 0's instant, not From, up to Till exclusive; the last frame covers
        ' everything until Till.
        Return Count > 0 AndAlso At >= TimeOf(0) AndAlso At < Till
    End Function

    ''' <summary>The index of the latest frame whose instant is not after At,
    '''    or -1 where At is not covered; a binary search through the frames.</summary>
    Public Function IndexAt(ByVal At As Instant) As Integer
        If Not Covers(At) Then Return -1
        Dim Lo As Integer = 0, Hi As Integer = Count - 1
        While Lo < Hi
            ' The upper middle is taken so Lo = Mid always moves on; with Lo 3 and Hi 4, Mid is 4,
            ' where a lower middle would loop forever.
            Dim Mid = (Lo + Hi + 1) \ 2
            If TimeOf(Mid) <= At Then
                Lo = Mid
            Else
                Hi = Mid - 1
            End If
        End While
        ' Covers guarantees frame 0 is not after At, so Lo is always a valid answer.
        Return Lo
    End Function

    Public ReadOnly Property IsReleased As Boolean
        Get
            Return Released
        End Get
    End Property

    Friend Sub Release()
        ' A second call does nothing.
        If Released Then Return
        Released = True
        For Each One In Pictures
            ' A failing Dispose is ignored so every remaining picture is still disposed.
            Try
                One.Dispose()
            Catch
            End Try
        Next
        Pictures.Clear()
    End Sub

End Class
