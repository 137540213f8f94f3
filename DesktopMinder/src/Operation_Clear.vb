Imports System.Drawing.Imaging

''' <summary>Makes the picked area see-through.</summary>
<Applies(GetType(Thing_Selection), Order:=20)>
Public NotInheritable Class Operation_Clear
    Inherits Operation_Change
    Public Overrides Function Fits(Subject As Thing_Base) As Boolean
        ' This shares the SeeThrough checks with Operation_ClearLike, so the two are offered or
        ' refused for the same subjects.
        Return SeeThrough.Kept(Subject)
    End Function
    Public Overrides Function WhyNot(Subject As Thing_Base) As String
        Return SeeThrough.Why(Subject)
    End Function
    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Make See-Through"
        End Get
    End Property
    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Made the selection see-through"
        End Get
    End Property
    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        ' Running it twice changes nothing further, since the color bytes are kept.
        Return PixelWork.Through(Picture, Region, Function(Was As Integer) As Integer
            'Sets every pixel's alpha to zero, keeping the color in the other bytes
            'so no black edge shows around the rest of the picture.
            Return Was And &HFFFFFF
        End Function)
    End Function
End Class
