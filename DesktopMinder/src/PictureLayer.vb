''' <summary>
''' One layer of a picture that is put together out of one or more, one atop another.  A layer
''' does not change; a changed layer is a new one made by With_, sharing what did not change.
''' </summary>
Public NotInheritable Class PictureLayer

    Private _Id As Integer
    Public ReadOnly Property Id As Integer
        Get
            Return _Id
        End Get
    End Property

    Private _Name As String
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' The pixels of the layer.
    ''' </summary>
    Public ReadOnly Property Picture As Bitmap
        Get
            Return Bits.Picture
        End Get
    End Property

    ''' <summary>
    ''' How opaque the layer is, from 0 to 1.
    ''' </summary>
    Private _Opacity As Double = 1
    Public ReadOnly Property Opacity As Double
        Get
            Return _Opacity
        End Get
    End Property

    ''' <summary>
    ''' Whether the layer is marked to be left out.
    ''' </summary>
    Private _Exclude As Boolean = False
    Public ReadOnly Property Exclude As Boolean
        Get
            Return _Exclude
        End Get
    End Property

    ''' <summary>
    ''' Whether the layer is marked to be taken in; never together with Exclude.
    ''' </summary>
    Private _Include As Boolean = False
    Public ReadOnly Property Include As Boolean
        Get
            Return _Include
        End Get
    End Property

    ''' <summary>
    ''' The pixels the layer shares.
    ''' </summary>
    Private _Bits As PictureBits
    Friend ReadOnly Property Bits As PictureBits
        Get
            Return _Bits
        End Get
    End Property

    ''' <summary>
    ''' An XML element kept with the layer, to be written back with it.
    ''' </summary>
    Private _Kept As Xml.Linq.XElement
    Friend ReadOnly Property Kept As Xml.Linq.XElement
        Get
            Return _Kept
        End Get
    End Property

    Public Sub New(Id As Integer, Name As String, Picture As Bitmap, Optional Opacity As Double = 1, Optional Exclude As Boolean = False, Optional Include As Boolean = False)
        Me.New(Id, Name, New PictureBits(Picture), Opacity, Exclude, Include, Nothing)
    End Sub

    Friend Sub New(Id As Integer, Name As String, Bits As PictureBits, Opacity As Double, Exclude As Boolean, Include As Boolean, Kept As Xml.Linq.XElement)
        Me._Id = Id
        ' A missing name becomes "".
        Me._Name = If(Name, "")
        Me._Bits = Bits
        ' NaN becomes 1 and the rest is clamped: 1.5 gives 1, -0.2 gives 0.
        Me._Opacity = If(Double.IsNaN(Opacity), 1, Math.Max(0, Math.Min(1, Opacity)))
        Me._Exclude = Exclude
        ' Exclude wins when both are asked for.
        Me._Include = Include AndAlso Not Exclude
        Me._Kept = Kept
    End Sub

    ''' <summary>
    ''' A layer like this one with the name, opacity or marks given changed, sharing its pixels
    ''' and what it keeps.
    ''' </summary>
    Friend Function With_(Optional Name As String = Nothing, Optional Opacity As Double = -1, Optional Marks As (Exclude As Boolean, Include As Boolean)? = Nothing) As PictureLayer
        Dim ToExclude As Boolean = Exclude
        Dim ToInclude As Boolean = Include
        If Marks.HasValue Then
            ToExclude = Marks.Value.Exclude
            ToInclude = Marks.Value.Include
        End If
        ' A negative opacity means keep the old one; NaN is not below 0, so it goes through and
        ' the constructor makes it 1.
        Return New PictureLayer(Id, If(Name, Me.Name), Bits, If(Opacity < 0, Me.Opacity, Opacity), ToExclude, ToInclude, Kept)
    End Function

    ''' <summary>
    ''' A layer like this one with other pixels.
    ''' </summary>
    Friend Function With_(Picture As PictureBits) As PictureLayer
        ' The new layer shares the given bits; no hold is taken on them here.
        Return New PictureLayer(Id, Name, Picture, Opacity, Exclude, Include, Kept)
    End Function

End Class
