Imports FenreVel

'## types - the veneer's ClipVideo; fields - the meeting-point ids of this time
'## model (MomentId the moment it mirrors, AssetId its resolved asset; both ""
'## when free)
Public NotInheritable Class VideoEditClip
    Inherits ClipVideo

    ''' <summary>
    ''' Both ids start empty, so a new clip is free until it is bound to a moment and an asset.
    ''' </summary>
    Public MomentId As String = ""

    Public AssetId As String = ""

    Sub New(NewStart As Double, NewFinish As Double, NewText As String, NewCarries As ChannelSet)
        MyBase.New(NewStart, NewFinish, NewText, NewCarries)
    End Sub

End Class
