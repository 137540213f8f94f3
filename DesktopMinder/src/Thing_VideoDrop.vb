Partial Public Class Document_Video
    Inherits Document_Media

End Class

''' <summary>
''' <para>Describes a dropped file on the video editor canvas.</para>
''' </summary>
Public NotInheritable Class Thing_VideoDrop
    Inherits Thing_OfVideo

    ''' <summary>
    ''' <para>The layer targeted by the drop.</para>
    ''' </summary>
    ReadOnly Property Layer As Integer

    ''' <summary>
    ''' <para>The frame targeted by the drop.</para>
    ''' </summary>
    ReadOnly Property Frame As Long

    ''' <summary>
    ''' <para>Initializes a new video-drop takeable.</para>
    ''' </summary>
    ''' <param name="Editor">The editor.</param>
    ''' <param name="Layer">The layer of the drop.</param>
    ''' <param name="Frame">The frame of the drop.</param>
    Friend Sub New(Editor As Document_Video, Layer As Integer, Frame As Long)
        MyBase.New(Editor)

        ' Layer and frame are fixed at creation and say where dropped files land.
        _Layer = Layer
        _Frame = Frame

    End Sub

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "the video"
        End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides Function Takes(Load As Handover, Held As Keys) As Landing
        ' The editor decides for this layer and frame alone; held keys do not affect the
        ' answer.
        Return Editor.WouldDrop(Load, Layer, Me.Frame)
    End Function

    ''' <inheritdoc/>
    Public Overrides Sub Take(Load As Handover, Held As Keys, Context As MenuContext)
        ' Takes is re-checked at drop time, so a load that is no longer allowed is silently
        ' ignored.
        If Takes(Load, Held).Allowed Then Editor.DropFiles(Load.Files(), Layer, Me.Frame)
    End Sub
End Class
