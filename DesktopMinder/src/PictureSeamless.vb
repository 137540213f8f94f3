Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Globalization
Imports System.Threading.Tasks

''' <summary>
''' Shared helpers only; the private constructor keeps it from being made. Every routine gives
''' back a new pixel array and never writes into Source.
''' </summary>
Friend NotInheritable Class PictureSeamless
    ''' <summary>Least blend share.</summary>
    Public Const LeastShare As Double = 2

    ''' <summary>Most blend share.</summary>
    Public Const MostShare As Double = 100

    ''' <summary>Default blend share.</summary>
    Public Const UsualShare As Double = 30

    ''' <summary>The display name of each way a picture can be made
    ''' seamless, indexed by <see cref="Ways"/>.</summary>
    Public Shared ReadOnly WayNames As String() = {
        "Both",
        "Across only",
        "Down only"}

    Private Sub New()
    End Sub

    ''' <summary>Makes the Source pixels seamless. Share is the percent
    ''' of the picture across or down that is blended, and Way says
    ''' which directions to blend. Each pixel is mixed with the pixel
    ''' half the picture away, by a smooth weight that is one at the
    ''' centre. Source must be Wide by Tall pixels long.</summary>
    Public Shared Function Made(Source As Integer(), Wide As Integer, Tall As Integer,
            Share As Double, Way As Ways) As Integer()
        ' Without this check the row loops would read past the end of Source or leave pixels
        ' unread.
        If Source.Length <> Wide * Tall Then _
            Throw New ArgumentException(
            "The pixels are not this picture's size.")

        ' Each step returns a new array, so Source is never written. Down blends the result of
        ' Across, so with Both the corners are blended in both directions.
        Dim Result As Integer() = Source
        ' A line under two pixels has no other half to blend with, so that direction is
        ' skipped.
        If Way <> Ways.Down AndAlso Wide >= 2 Then _
            Result = Across(Result, Wide, Tall, Share)
        If Way <> Ways.Across AndAlso Tall >= 2 Then _
            Result = Down(Result, Wide, Tall, Share)

        ' When nothing blended, give back a new set of pixels.
        If ReferenceEquals(Result, Source) Then _
            Result = DirectCast(Source.Clone, Integer())

        Return Result
    End Function

    ''' <summary>Gives the blend weight of index I in a line N pixels
    ''' long. Share is the percent of the line that is blended. One at
    ''' the centre, falling smoothly to zero at the edge of the blend.</summary>
    Public Shared Function Weight(I As Integer, N As Integer, Share As Double) As Double
        ' Example: N = 10, Share = 30 gives Centre 5, Far 4.5 and Reach 1.5. Pixel 4 is 0.5
        ' from Far, so t = 2/3 and the weight is about 0.74. Pixel 3 is 1.5 away and gets 0.
        Dim Centre As Integer = N \ 2
        Dim Far As Double = (N - Centre) - 0.5
        ' Share is held to 2 to 100 here too, the same range as LeastShare and MostShare.
        Dim Reach As Double = Math.Min(Math.Max(Share, 2), 100) _
                                / 100 * N / 2
        ' The cap keeps the outermost pixels at weight zero.
        Reach = Math.Min(Reach, Centre - 0.5)
        ' Only when N is under two, since Centre is then zero.
        If Reach <= 0 Then Return 0

        Dim Distance As Double = Math.Abs(I - Far)
        If Distance >= Reach Then Return 0

        ' Smoothstep: the weight and its slope both meet the flat parts without a crease.
        Dim t As Double = 1 - Distance / Reach
        Return t * t * (3 - 2 * t)
    End Function

    ''' <summary>Blends each row with itself shifted by half its width,
    ''' and returns the new pixels.</summary>
    Private Shared Function Across(Source As Integer(), Wide As Integer, Tall As Integer, Share As Double) As Integer()
        Dim Result(0 To Source.Length - 1) As Integer
        Dim Half As Integer = Wide \ 2
        Dim Weights(0 To Wide - 1) As Single
        ' The weight depends only on the column, so it is worked out once, not once for every
        ' row.
        For x As Integer = 0 To Wide - 1 : Weights(x) = CSng(Weight(x, Wide, Share)) : Next

        ' Each row writes only its own part of Result and reads only Source, so rows can run
        ' in any order.
        Parallel.For(0, Tall,
            Sub(Y As Integer)
                Dim Row As Integer = Y * Wide
                For x As Integer = 0 To Wide - 1
                    ' Column 0 takes column Half and the last column takes Half - 1. These two
                    ' were neighbours, so the wrapped edge now joins up.
                    Dim ThereAt As Integer = x + Half
                    If ThereAt >= Wide Then ThereAt -= Wide

                    Result(Row + x) = Mixed(Source(Row + x),
                        Source(Row + ThereAt), Weights(x))
                Next
            End Sub)

        Return Result
    End Function

    ''' <summary>Blends each row with the row half the height away,
    ''' and returns the new pixels.</summary>
    Private Shared Function Down(Source As Integer(), Wide As Integer, Tall As Integer, Share As Double) As Integer()
        Dim Result(0 To Source.Length - 1) As Integer
        Dim Half As Integer = Tall \ 2

        Parallel.For(0, Tall,
            Sub(Y As Integer)
                ' Rows are read from Source, never from Result, so no row sees another row's
                ' blended pixels.
                Dim ThereAt As Integer = Y + Half
                If ThereAt >= Tall Then ThereAt -= Tall
                Dim WeightDown As Single = CSng(Weight(Y, Tall, Share))
                Dim Row As Integer = Y * Wide, Over As Integer = ThereAt * Wide
                For x As Integer = 0 To Wide - 1
                    Result(Row + x) = Mixed(Source(Row + x),
                        Source(Over + x), WeightDown)
                Next
            End Sub)

        Return Result
    End Function

    ''' <summary>Mixes a pixel with another by Weight, and gives that pixel.</summary>
    ''' <returns>The mixed pixel.</returns>
    Private Shared Function Mixed(Whole As Integer, Other As Integer, Weight_ As Single) As Integer
        ' Weight 1 keeps this pixel and 0 takes the other one, so at the edges the picture is
        ' fully replaced by its shifted copy.
        If Weight_ >= 1 OrElse Whole = Other Then Return Whole
        If Weight_ <= 0 Then Return Other

        Dim AlphaWhole As Integer = (Whole >> 24) And &HFF,
            AlphaOther As Integer = (Other >> 24) And &HFF,
            Rest As Single = 1 - Weight_
        ' The result alpha is 255, so the mask can be ORed on without any clipping.
        If AlphaWhole = 255 AndAlso AlphaOther = 255 Then
            ' Both fully opaque: each channel is mixed on its own.
            Return &HFF000000 Or
                Lerp((Whole >> 16) And &HFF, (Other >> 16) And &HFF, Weight_, Rest) << 16 Or
                Lerp((Whole >> 8) And &HFF, (Other >> 8) And &HFF, Weight_, Rest) << 8 Or
                Lerp(Whole And &HFF, Other And &HFF, Weight_, Rest)
        End If

        ' With transparency, each colour is weighted by its alpha.
        Dim WoA As Single = Weight_ * AlphaWhole, OtA As Single = Rest * AlphaOther, Sum As Single = WoA + OtA
        ' Both pixels are fully transparent, so the colour cannot be weighted.
        If Sum <= 0 Then Return Other
        Dim Red As Integer = Clip((WoA * ((Whole >> 16) And &HFF) + OtA * ((Other >> 16) And &HFF)) / Sum),
            Green As Integer = Clip((WoA * ((Whole >> 8) And &HFF) + OtA * ((Other >> 8) And &HFF)) / Sum),
            Blue As Integer = Clip((WoA * (Whole And &HFF) + OtA * (Other And &HFF)) / Sum)
        ' Sum is the new alpha. Example: weight 0.5, alphas 255 and 0 give alpha 128, and the
        ' colour stays Whole's own.
        Return Clip(Sum) << 24 Or Red << 16 Or Green << 8 Or Blue
    End Function

    ''' <summary>Mixes two channel values by Weight_ and Rest.</summary>
    Private Shared Function Lerp(One As Integer, Two As Integer, Weight_ As Single, Rest As Single) As Integer
        Return Clip(One * Weight_ + Two * Rest)
    End Function

    ''' <summary>Rounds and clips a channel value to a whole number.</summary>
    Private Shared Function Clip(Value As Single) As Integer
        ' Rounds halves up, so 127.5 becomes 128.
        Dim n As Integer = CInt(Math.Floor(Value + 0.5F))
        Return If(n < 0, 0, If(n > 255, 255, n))
    End Function

    ''' <summary>
    ''' Lays Source again across Over times, and under Under times,
    ''' and gives the pixels of that set of pictures.
    ''' </summary>
    ''' <param name="Source">The pixels of a Wide by Tall picture.</param>
    ''' <returns>The pixels of the new picture.</returns>
    Public Shared Function Tiled(Source As Integer(), Wide As Integer, Tall As Integer, Over As Integer, Under As Integer) As Integer()
        ' Example: a 3 by 2 picture with Over 2 and Under 3 gives 6 by 6. Output row 5 copies
        ' source row 1 twice. Over or Under zero gives an empty array.
        Dim Pack As Integer = Wide * Over, Rows As Integer = Tall * Under
        Dim Result(0 To Pack * Tall * Under - 1) As Integer

        Parallel.For(0, Rows,
            Sub(Y As Integer)
                Dim From As Integer = (Y Mod Tall) * Wide,
                    Onto As Integer = Y * Pack
                For Index As Integer = 0 To Over - 1
                    Array.Copy(Source, From, Result, Onto + Index * Wide, Wide)
                Next
            End Sub)

        Return Result
    End Function

    ''' <summary>
    ''' Lays the Picture again across Over times, and under Under
    ''' times.
    ''' </summary>
    ''' <returns>The new pattern.</returns>
    Public Shared Function Tiled(Picture As Bitmap, Over As Integer, Under As Integer) As Bitmap
        Dim Source As Integer() = Pixels.Read(Picture)
        Return Pixels.Made((Picture.Width) * Over,
            (Picture.Height) * Under,
            Tiled(Source, Picture.Width, Picture.Height,
                Over, Under), Picture)
    End Function

    ''' <summary>The ways a picture is made seamless.</summary>
    Public Enum Ways
        Both ' Left to right, and top to bottom too
        Across ' Left to right only
        Down ' Top to bottom only
    End Enum
End Class

Partial Public NotInheritable Class Operation_Seamless
    Inherits Operation_Adjusting

    ''' <summary>Makes the picture seamless, so it has no edge.</summary>
    Public Sub New()
        ' Direction is an index into WayNames, whose order must match Ways.
        Settings.Add(Setting.Numbered("Blend width",
            PictureSeamless.UsualShare, PictureSeamless.LeastShare, PictureSeamless.MostShare, "%", False))
        Settings.Add(Setting.Numbered("Direction", 0,
            0, PictureSeamless.WayNames.Length - 1, "", False))
    End Sub

    Public Overrides ReadOnly Property Caption As String
        Get
            Return "Make Seamless"
        End Get
    End Property

    Public Overrides ReadOnly Property Summary As String
        Get
            ' A stored value out of range is held to a listed way. The numbers 1 and 2 follow
            ' the order of Ways.
            Dim Way As Integer = Math.Max(0,
                Math.Min(PictureSeamless.WayNames.Length - 1, Whole("Direction")))
            Dim WayText As String = If(Way = 2, ", down only",
                If(Way = 1, ", across only", ""))
            Return "Made seamless (blend " &
                Math.Round(Number("Blend width")).ToString(CultureInfo.InvariantCulture) &
                "%" & WayText & ")"
        End Get
    End Property

    Public Overrides ReadOnly Property IsNeutral As Boolean
        Get
            ' Always blends the edges.
            Return False
        End Get
    End Property

    Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
        ' The 2 is Ways.Down, the last way. The blended pixels are written back into Picture,
        ' and the same bitmap is returned.
        Dim Result As Integer() = PictureSeamless.Made(
            Pixels.Read(Picture), Picture.Width, Picture.Height,
            Number("Blend width"),
            CType(Math.Max(0,
                Math.Min(2, Whole("Direction"))), PictureSeamless.Ways))
        Pixels.Write(Picture, Result)
        Return Picture
    End Function
End Class
