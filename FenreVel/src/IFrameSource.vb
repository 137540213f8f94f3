' Contract for a source that returns a clip's frame image at a given time and height, and raises
' Arrived.
Option Strict On


Public Interface IFrameSource
    Event Arrived()
    Function FrameAt(Clip As ClipVideo, SourceSeconds As Double, Height As Integer) As System.Drawing.Image
End Interface
