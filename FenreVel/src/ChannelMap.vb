Imports NAudio.Wave

''' <summary>
''' Carries sound from one speaker layout to another: each channel goes to the speaker of the
''' same place, and one the target lacks is folded into its nearest neighbours (a centre into
''' left and right, a side or back speaker into the front of its side). The low frequency
''' channel is left out where the target has no place for it.
''' </summary>
Public NotInheritable Class ChannelMap
    Implements ISampleProvider

    Private ReadOnly Source As ISampleProvider
    Private ReadOnly Shape As WaveFormat
    ' Gains(i)(o): how much of source channel i goes to target channel o.
    Private ReadOnly Gains As Single()()
    Private Scratch As Single() = Array.Empty(Of Single)()

    ' The share of a folded centre in each of two speakers, -3 dB.
    Private Const Half As Single = 0.7071F

    Public Sub New(NewSource As ISampleProvider, From As Layout, Target As Layout)
        Source = NewSource
        Shape = WaveFormat.CreateIeeeFloatWaveFormat(NewSource.WaveFormat.SampleRate, Target.Count)
        ReDim Gains(From.Count - 1)
        For i = 0 To From.Count - 1
            Gains(i) = New Single(Target.Count - 1) {}
            Dim Place As Speaker = From(i)
            If Target.Has(Place) Then
                Gains(i)(Target.ChannelOf(Place)) = 1
            ElseIf From.Count = 1 Then
                ' A single channel is heard whole on every speaker.
                For o = 0 To Target.Count - 1
                    Gains(i)(o) = 1
                Next
            Else
                Fold(Place, Target, Gains(i))
            End If
        Next
    End Sub

    ' Where a speaker the target lacks is heard instead.
    Private Shared Sub Fold(Place As Speaker, Target As Layout, Into As Single())
        Select Case Place
            Case Speaker.LowFrequency
                Return
            Case Speaker.FrontLeft, Speaker.FrontLeftOfCenter, Speaker.BackLeft, Speaker.SideLeft, Speaker.TopFrontLeft, Speaker.TopBackLeft
                If Side(Target, Into, {Speaker.FrontLeft, Speaker.SideLeft, Speaker.BackLeft}) Then Return
            Case Speaker.FrontRight, Speaker.FrontRightOfCenter, Speaker.BackRight, Speaker.SideRight, Speaker.TopFrontRight, Speaker.TopBackRight
                If Side(Target, Into, {Speaker.FrontRight, Speaker.SideRight, Speaker.BackRight}) Then Return
        End Select
        ' A centre, or a side the target has nothing of, goes into left and right, else the centre.
        If Target.Has(Speaker.FrontLeft) AndAlso Target.Has(Speaker.FrontRight) Then
            Into(Target.ChannelOf(Speaker.FrontLeft)) = Half
            Into(Target.ChannelOf(Speaker.FrontRight)) = Half
        ElseIf Target.Has(Speaker.FrontCenter) Then
            Into(Target.ChannelOf(Speaker.FrontCenter)) = Half
        End If
    End Sub

    ' The first of the places the target has takes the channel.
    Private Shared Function Side(Target As Layout, Into As Single(), Places As Speaker()) As Boolean
        For Each Place In Places
            If Target.Has(Place) Then
                Into(Target.ChannelOf(Place)) = 1
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>The format an output device is opened with for the layout: floating point, with
    ''' the layout's speakers named when there are more than two.</summary>
    Public Shared Function Format(Rate As Integer, Places As Layout) As WaveFormat
        If Places.Count <= 2 Then Return WaveFormat.CreateIeeeFloatWaveFormat(Rate, Places.Count)
        Dim Named As New WaveFormatExtensible(Rate, 32, Places.Count)
        ' The mask is private in NAudio, as Layout.MaskOf reads it.
        Dim Field = GetType(WaveFormatExtensible).GetField("dwChannelMask", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If Field IsNot Nothing Then Field.SetValue(Named, Places.Mask)
        Return Named
    End Function

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return Shape
        End Get
    End Property

    Public Function Read(Buffer() As Single, Offset As Integer, Count As Integer) As Integer Implements ISampleProvider.Read
        Dim Ins = Gains.Length, Outs = Shape.Channels
        Dim Frames = Count \ Outs
        If Scratch.Length < Frames * Ins Then Scratch = New Single(Frames * Ins - 1) {}
        Dim Got = Source.Read(Scratch, 0, Frames * Ins) \ Ins
        For f = 0 To Got - 1
            For o = 0 To Outs - 1
                Dim Sum As Single = 0
                For i = 0 To Ins - 1
                    Sum += Scratch(f * Ins + i) * Gains(i)(o)
                Next
                Buffer(Offset + f * Outs + o) = Sum
            Next
        Next
        Return Got * Outs
    End Function

End Class
