''' <summary>Photo adjustments of exposure and color. The adjusted values are
''' written back with the mask as their visibility weight. The pixel passes run
''' row by row through Parallel.For.</summary>
Friend NotInheritable Class PictureAdjust

    ''' <summary>The 22 blend modes of the Color Look panel. Eighteen are per
    ''' channel modes, the last four are whole color modes. The name list doubles
    ''' as the combobox contents.</summary>
    Public Shared ReadOnly BlendNames As String() = {
        "Normal", "Darken", "Multiply", "Burn", "Linear burn", "Lighten",
        "Screen", "Dodge", "Linear dodge", "Overlay", "Soft light",
        "Hard light", "Vivid light", "Linear light", "Pinlight", "Difference",
        "Exclusion", "Negative", "Hue", "Saturation", "Color", "Lightness"}

    ''' <summary>
    ''' The constructor is private, so the class is never instantiated; every member is Shared and
    ''' works only on arrays and objects passed in by the caller.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>One settings block of the Exposure Look panel.</summary>
    Friend NotInheritable Class ExposureLook
        ''' <summary>
        ''' Exposure is in stops: ToneCurve multiplies linear light by 2 to this power, so 1 doubles
        ''' the light and -1 halves it.
        ''' </summary>
        Public Exposure As Double
        ''' <summary>
        ''' Contrast is a percent; ToneCurve scales each tone's distance from 0.5 by ((Contrast +
        ''' 100) / 100) squared, so 50 gives 2.25 and -100 gives 0, which flattens every tone to mid
        ''' gray.
        ''' </summary>
        Public Contrast As Double
        ''' <summary>
        ''' Lights and Shadow each add at most 0.2 of full scale at 100, through Bump; Shadow peaks
        ''' at tone 1/3 and Lights at tone 2/3.
        ''' </summary>
        Public Lights As Double
        Public Shadow As Double
        ''' <summary>
        ''' WhitePoint and BlackPoint add at most 0.25 at 100, weighted by the fourth power of the
        ''' tone or of its distance from white, so they act mostly near the ends.
        ''' </summary>
        Public WhitePoint As Double
        Public BlackPoint As Double
        Public Texture As Double
        Public Clarity As Double
        ''' <summary>
        ''' Texture and Clarity are percents of the detail that LocalContrast adds back; a positive
        ''' Dehaze clears haze and a negative one lays it on.
        ''' </summary>
        Public Dehaze As Double
        ''' <summary>
        ''' Exposed never reads Opacity or Mode; they have the same form as the opacity and mode
        ''' arguments of Over.
        ''' </summary>
        Public Opacity As Double = 100
        Public Mode As Integer

        ''' <summary>True while every adjustment sits at its neutral value,
        ''' meaning the settings leave the photo untouched.</summary>
        Public ReadOnly Property IsNeutral As Boolean
            Get
                ' The checks cover exactly the values Exposed acts on, so changing only Opacity or
                ' Mode still counts as neutral.
                Return Exposure = 0 AndAlso Contrast = 0 AndAlso Lights = 0 AndAlso
                       Shadow = 0 AndAlso WhitePoint = 0 AndAlso BlackPoint = 0 AndAlso
                       Texture = 0 AndAlso Clarity = 0 AndAlso Dehaze = 0
            End Get
        End Property
    End Class

    ''' <summary>One settings block of the Color Look panel. The first values
    ''' are multiplied, Hue through Polarization are the HSL controls, the
    ''' rest are the global contrast, gamma and blending settings.</summary>
    Friend NotInheritable Class ColorLook
        ''' <summary>
        ''' Red, Green and Blue scale their channel as percents: 150 multiplies by 1.5 and caps the
        ''' result at full.
        ''' </summary>
        Public Red As Double = 100
        Public Green As Double = 100
        Public Blue As Double = 100
        ''' <summary>
        ''' Hue is in degrees and is added to each pixel's HSL hue, wrapping at 360.
        ''' </summary>
        Public Hue As Double
        ''' <summary>
        ''' Saturation is a percent change of HSL saturation: 50 multiplies it by 1.5 and -100
        ''' removes it.
        ''' </summary>
        Public Saturation As Double
        ''' <summary>
        ''' Vibrance and Lightness are centered on 100 rather than 0; Spun treats only the distance
        ''' from 100 as the change.
        ''' </summary>
        Public Vibrance As Double = 100
        Public Lightness As Double = 100
        Public Polarization As Double
        ''' <summary>
        ''' Brightness and Contrast build the tone part of the per channel curves; AutoContrast puts
        ''' a histogram stretch ahead of them.
        ''' </summary>
        Public Brightness As Double
        Public Contrast As Double
        Public AutoContrast As Boolean
        ''' <summary>
        ''' Gamma is a percent; the exponent used is 100 / Gamma, with Gamma floored at 1, so 200
        ''' gives 0.5 (lighter) and 50 gives 2 (darker).
        ''' </summary>
        Public Gamma As Double = 100
        ''' <summary>
        ''' GammaMode 0 puts gamma on all channels, and 1, 2 and 3 put it on red, green or blue
        ''' alone. KeepColors together with mode 0 moves the gamma onto the light through
        ''' GammaOfLight.
        ''' </summary>
        Public GammaMode As Integer
        Public KeepColors As Boolean
        Public Opacity As Double = 100
        Public Mode As Integer

        ''' <summary>True while every adjustment sits at its neutral value,
        ''' meaning the settings leave the photo untouched.</summary>
        Public ReadOnly Property IsNeutral As Boolean
            Get
                ' GammaMode, KeepColors, Opacity and Mode are not checked; the first two only
                ' change the result while Gamma differs from 100, and that case is already caught.
                Return Red = 100 AndAlso Green = 100 AndAlso Blue = 100 AndAlso
                       Hue = 0 AndAlso Saturation = 0 AndAlso Vibrance = 100 AndAlso
                       Lightness = 100 AndAlso Polarization = 0 AndAlso
                       Brightness = 0 AndAlso Contrast = 0 AndAlso
                       Not AutoContrast AndAlso Gamma = 100
            End Get
        End Property
    End Class

#Region "The Exposure Look"

    ''' <summary>A copy of the values with the tone curve, the local contrast and
    ''' the dehaze of the exposure settings applied.</summary>
    Public Shared Function Exposed(ByVal Source As Integer(), ByVal Width As Integer,
      ByVal Height As Integer, ByVal Look As ExposureLook) As Integer()
        ' Source is cloned so the caller's array stays intact. Each later step edits Made in
        ' place, in the order tone curve, local contrast, dehaze, so every step sees the previous
        ' step's result.
        Dim Made As Integer() = CType(Source.Clone(), Integer())
        ' A Nothing curve lets Exposed skip a whole pixel pass when only texture, clarity or
        ' dehaze are set.
        Dim Curve As Integer() = ToneCurve(Look)
        If Curve IsNot Nothing Then Through(Made, Width, Height, Curve)
        If Look.Texture <> 0 OrElse Look.Clarity <> 0 Then _
            LocalContrast(Made, Width, Height, Look.Texture, Look.Clarity)
        If Look.Dehaze <> 0 Then Dehazed(Made, Width, Height, Look.Dehaze)
        Return Made
    End Function

    ''' <summary>The lookup table of every tone adjustment folded into one curve,
    ''' or nothing when none is set.</summary>
    Friend Shared Function ToneCurve(ByVal Look As ExposureLook) As Integer()
        If Look.Exposure = 0 AndAlso Look.Contrast = 0 AndAlso
           Look.Lights = 0 AndAlso Look.Shadow = 0 AndAlso
           Look.WhitePoint = 0 AndAlso Look.BlackPoint = 0 Then Return Nothing
        ' Example: Exposure 1 gives a factor of 2. Index 128 is about 0.502, linear about 0.216;
        ' doubled it is 0.432, encoded back about 0.688, and the table entry becomes 176.
        Dim ExposeFactor As Double = Math.Pow(2, Look.Exposure)
        Dim ContrastFactor As Double = Math.Pow((Look.Contrast + 100) / 100, 2)
        Dim Table(255) As Integer
        For Index As Integer = 0 To 255
            Dim Channel As Double = Index / 255
            ' Exposure is applied in linear light. Math.Min clips blown highlights at 1 before
            ' encoding, so the power in Encoded never sees a value above 1.
            If Look.Exposure <> 0 Then _
                Channel = Clip(Encoded(Math.Min(1, Linear(Channel) * ExposeFactor)))
            If Look.Contrast <> 0 Then Channel = Clip((Channel - 0.5) * ContrastFactor + 0.5)
            Dim Falls As Double = 1 - Channel
            ' All four slider terms are computed from the same Channel, so they add up rather than
            ' chain. With Shadow 100, a tone of 1/3 gains exactly 0.2, because Bump peaks at 1
            ' there.
            Channel = Clip(Channel + 0.2 * (Look.Shadow / 100) * Bump(Channel) +
                0.2 * (Look.Lights / 100) * Bump(Falls) +
                0.25 * (Look.WhitePoint / 100) * Channel * Channel * Channel * Channel +
                0.25 * (Look.BlackPoint / 100) * Falls * Falls * Falls * Falls)
            ' CInt rounds halves to the nearest even number; a channel of 1 maps to 255 and 0 maps
            ' to 0.
            Table(Index) = CInt(Channel * 255)
        Next
        Return Table
    End Function

    ''' <summary>The bump the shadow and the highlight sliders multiply with their
    ''' setting, low at both ends of the tone range.</summary>
    Private Shared Function Bump(ByVal X As Double) As Double
        Dim Falls As Double = 1 - X
        ' X squared times (1 - X) to the fourth has its maximum 16/729 at X = 1/3; 45.5625 is
        ' 729/16, which raises that peak to exactly 1. The value is 0 at both ends.
        Return 45.5625 * X * X * Falls * Falls * Falls * Falls
    End Function

    ''' <summary>Runs the combined curve through every color channel, rows in
    ''' parallel.</summary>
    Private Shared Sub Through(ByVal Values As Integer(), ByVal Width As Integer,
      ByVal Height As Integer, ByVal Table As Integer())
        Parallel.For(0, Height,
            Sub(Row As Integer)
                ' Each row task reads and writes only the offsets of its own row, so the rows
                ' never touch each other's pixels.
                Dim Stop_ As Integer = Row * Width + Width
                For Offset As Integer = Row * Width To Stop_ - 1
                    Dim Value As Integer = Values(Offset)
                    ' The alpha bits are kept by the mask, and red, green and blue are looked up
                    ' separately from bits 16, 8 and 0. Shifts bind tighter than And and Or, so
                    ' each channel is extracted before masking.
                    Values(Offset) = (Value And &HFF000000) Or Table(Value >> 16 And &HFF) << 16 Or
                        Table(Value >> 8 And &HFF) << 8 Or Table(Value And &HFF)
                Next
            End Sub)
    End Sub

    ''' <summary>Adds the light texture and the wide clarity of the image,
    ''' each a difference from soft versions.</summary>
    Private Shared Sub LocalContrast(ByVal Values As Integer(), ByVal Width As Integer,
      ByVal Height As Integer, ByVal Texture As Double, ByVal Clarity As Double)
        Dim Length As Integer = Values.Length
        Dim Dimension As Integer = Math.Max(Width, Height)
        ' Both passes take their differences from this one lightness plane, computed after the
        ' tone curve. Their order therefore does not change the sum gathered in Lift.
        Dim Light As Single() = Lightness(Values, Width, Height)
        ' Lift starts at zero and collects the clarity and texture amounts per pixel, in 0 to 1
        ' units, before a single write pass.
        Dim Lift As Single() = New Single(Length - 1) {}
        If Clarity <> 0 Then
            ' The clarity radius is 2% of the longer side, at least 2: a 4000 pixel side gives 80.
            Dim Soft As Single() = Blurred(Light, Width, Height, Math.Max(2, CInt(Dimension * 0.02)))
            Dim Gain As Single = CSng(Clarity / 100)
            Parallel.For(0, Height,
                Sub(Row As Integer)
                    Dim RowAt As Integer = Row * Width
                    For Offset As Integer = RowAt To RowAt + Width - 1
                        ' The weight is 1.0 at mid lightness and falls to 0.3 at black and white,
                        ' so clarity works mostly on midtones.
                        Dim Contrast As Single = 0.3F + 2.8F * Light(Offset) * (1 - Light(Offset))
                        Lift(Offset) += (Light(Offset) - Soft(Offset)) * Gain * Contrast
                    Next
                End Sub)
        End If
        If Texture <> 0 Then
            ' The texture radius is 0.08% of the longer side, at least 1: 4000 pixels gives
            ' CInt(3.2) = 3.
            Dim Soft As Single() = Blurred(Light, Width, Height, Math.Max(1, CInt(Dimension * 0.0008)))
            ' Positive texture is boosted by 1.5, so 100 gives a gain of 1.5 while -100 gives -1.
            Dim Gain As Single = CSng(Texture / 100 * If(Texture > 0, 1.5, 1))
            Parallel.For(0, Height,
                Sub(Row As Integer)
                    Dim RowAt As Integer = Row * Width
                    For Offset As Integer = RowAt To RowAt + Width - 1
                        Lift(Offset) += (Light(Offset) - Soft(Offset)) * Gain
                    Next
                End Sub)
        End If
        Parallel.For(0, Height,
            Sub(Row As Integer)
                Dim RowAt As Integer = Row * Width
                For Offset As Integer = RowAt To RowAt + Width - 1
                    ' The same amount is added to red, green and blue, which shifts the light
                    ' without changing the channel differences. A lift of 0.01 gives CInt(2.55) =
                    ' 3.
                    Dim Amount As Integer = CInt(Lift(Offset) * 255)
                    ' Pixels whose lift rounds to zero are left untouched.
                    If Amount = 0 Then Continue For
                    Dim Value As Integer = Values(Offset)
                    Values(Offset) = Pixels.Argb(Pixels.A(Value), Pixels.R(Value) + Amount,
                        Pixels.G(Value) + Amount, Pixels.B(Value) + Amount)
                Next
            End Sub)
    End Sub

    ''' <summary>The light of the image, the full signal the two local contrast
    ''' passes base their differences on.</summary>
    Private Shared Function Lightness(ByVal Values As Integer(), ByVal Width As Integer,
      ByVal Height As Integer) As Single()
        Dim Light As Single() = New Single(Values.Length - 1) {}
        Parallel.For(0, Height,
            Sub(Row As Integer)
                Dim Stop_ As Integer = Row * Width + Width
                For Offset As Integer = Row * Width To Stop_ - 1
                    Dim Value As Integer = Values(Offset)
                    ' The common luma weights, 0.299, 0.587 and 0.114, sum to 1, so dividing by
                    ' 255 keeps the plane between 0 and 1.
                    Light(Offset) = (Pixels.R(Value) * 0.299F + Pixels.G(Value) * 0.587F +
                        Pixels.B(Value) * 0.114F) / 255
                Next
            End Sub)
        Return Light
    End Function

    ''' <summary>Dehaze by the dark channel: a plus clears the hazy base of the
    ''' image, a minus lays a veil of haze over it.</summary>
    Private Shared Sub Dehazed(ByVal Values As Integer(), ByVal Width As Integer,
      ByVal Height As Integer, ByVal Amount As Double)
        ' A negative amount only veils each channel; it needs no haze estimate and returns before
        ' the dark channel is built.
        If Amount < 0 Then
            ' Amount -100 gives a veil of 0.5, which Veiled uses to mix each channel halfway
            ' toward 0.9.
            Dim Reveal As Single = CSng(-Amount / 100 * 0.5)
            Parallel.For(0, Height,
                Sub(Row As Integer)
                    Dim Stop_ As Integer = Row * Width + Width
                    For Offset As Integer = Row * Width To Stop_ - 1
                        Dim Value As Integer = Values(Offset)
                        Values(Offset) = Pixels.Argb(Pixels.A(Value), Veiled(Pixels.R(Value), Reveal),
                            Veiled(Pixels.G(Value), Reveal), Veiled(Pixels.B(Value), Reveal))
                    Next
                End Sub)
            Return
        End If
        Dim Haze As Single() = New Single(Values.Length - 1) {}
        Parallel.For(0, Height,
            Sub(Row As Integer)
                Dim Stop_ As Integer = Row * Width + Width
                For Offset As Integer = Row * Width To Stop_ - 1
                    Dim Value As Integer = Values(Offset)
                    ' The dark channel is the smallest of the three channels of each pixel, scaled
                    ' to 0 to 1.
                    Haze(Offset) = Math.Min(Pixels.R(Value),
                        Math.Min(Pixels.G(Value), Pixels.B(Value))) / 255.0F
                Next
            End Sub)
        ' Blurring the dark channel with a radius of 2% of the longer side, at least 3, turns it
        ' into a smooth estimate of haze thickness.
        Dim Light As Single() = Blurred(Haze, Width, Height, Math.Max(3, CInt(Math.Max(Width, Height) * 0.02)))
        ' Amount 100 gives 0.9, so pixels with the thickest haze are corrected the most.
        Dim Reduce As Single = CSng(Amount / 100 * 0.9)
        Parallel.For(0, Height,
            Sub(Row As Integer)
                Dim Stop_ As Integer = Row * Width + Width
                For Offset As Integer = Row * Width To Stop_ - 1
                    ' T is the share of the scene that shows through. A blurred dark channel of
                    ' 0.5 at amount 100 gives T = 0.55. The 0.1 floor limits the division in
                    ' Cleared to ten times.
                    Dim T As Single = Math.Max(0.1F, 1 - Reduce * Light(Offset))
                    Dim Value As Integer = Values(Offset)
                    Values(Offset) = Pixels.Argb(Pixels.A(Value), Cleared(Pixels.R(Value), T),
                        Cleared(Pixels.G(Value), T), Cleared(Pixels.B(Value), T))
                Next
            End Sub)
    End Sub

    ''' <summary>The channel with the veil of the haze taken away.</summary>
    Private Shared Function Cleared(ByVal Channel As Integer, ByVal T As Single) As Integer
        ' This undoes a veil toward white. A channel of 204 (0.8) with T 0.55 becomes 1 - 0.2 /
        ' 0.55, about 0.636, which is 162.
        Return CInt((1 - (1 - Channel / 255.0F) / T) * 255)
    End Function

    ''' <summary>The channel pulled back by the veil of the haze.</summary>
    Private Shared Function Veiled(ByVal Channel As Integer, ByVal Veil As Single) As Integer
        ' The channel is mixed toward 0.9 by the veil weight. With a veil of 0.5, 0 becomes 115
        ' and 255 becomes 242.
        Return CInt((Channel / 255.0F * (1 - Veil) + 0.9F * Veil) * 255)
    End Function

    ''' <summary>The soft version of a float plane, three box passes of each kind
    ''' approximating a Gaussian, shared by the local contrast
    ''' passes and the haze estimate.</summary>
    Friend Shared Function Blurred(ByVal Source As Single(), ByVal Width As Integer,
      ByVal Height As Integer, ByVal Radius As Integer) As Single()
        ' Source is cloned so the caller's plane is kept. First and Other act as a ping-pong pair
        ' of buffers.
        Dim First As Single() = CType(Source.Clone(), Single())
        Dim Other As Single() = New Single(First.Length - 1) {}
        ' Each loop runs across into Other, then down back into First, so after three rounds the
        ' result sits in First.
        For Pass As Integer = 1 To 3
            BoxAcross(First, Other, Width, Height, Radius)
            BoxDown(Other, First, Width, Height, Radius)
        Next
        Return First
    End Function

    ''' <summary>
    ''' A horizontal box filter of width 2 * Radius + 1 kept as a running sum, with edge pixels
    ''' repeated. For Radius 1 and row a, b, c, the first output is (2a + b) / 3 and the second is
    ''' (a + b + c) / 3.
    ''' </summary>
    Private Shared Sub BoxAcross(ByVal Source As Single(), ByVal Dest As Single(),
      ByVal Width As Integer, ByVal Height As Integer, ByVal Radius As Integer)
        Dim Length As Integer = 2 * Radius + 1
        Parallel.For(0, Height,
            Sub(Y As Integer)
                Dim Row As Integer = Y * Width
                ' The sum is a Double so that the running adds and subtracts do not drift.
                Dim Sum As Double
                For X As Integer = -Radius To Radius
                    Sum += Source(Row + Math.Max(0, Math.Min(Width - 1, X)))
                Next
                For X As Integer = 0 To Width - 1
                    Dest(Row + X) = CSng(Sum / Length)
                    Sum += Source(Row + Math.Min(Width - 1, X + Radius + 1)) -
                           Source(Row + Math.Max(0, X - Radius))
                Next
            End Sub)
    End Sub

    ''' <summary>
    ''' A vertical box filter run in strips of 16 columns per task, walking down the rows so that
    ''' reads stay close together within each row.
    ''' </summary>
    Private Shared Sub BoxDown(ByVal Source As Single(), ByVal Dest As Single(),
      ByVal Width As Integer, ByVal Height As Integer, ByVal Radius As Integer)
        Dim Length As Integer = 2 * Radius + 1
        Const Block As Integer = 16
        ' This rounds up: a width of 100 gives 7 strips, and the last one covers columns 96 to 99.
        Dim Parts As Integer = (Width + Block - 1) \ Block
        Parallel.For(0, Parts,
            Sub(Part As Integer)
                Dim Start As Integer = Part * Block
                Dim Stop_ As Integer = Math.Min(Width, Start + Block)
                ' Each task has its own sum for every column of its strip, so tasks never share
                ' state.
                Dim Sum(Block - 1) As Double
                For Y As Integer = -Radius To Radius
                    ' Row indices are clamped, so the top and bottom rows are repeated for the
                    ' window parts that fall outside the image.
                    Dim Row As Integer = Math.Max(0, Math.Min(Height - 1, Y)) * Width
                    For X As Integer = Start To Stop_ - 1
                        Sum(X - Start) += Source(Row + X)
                    Next
                Next
                For Y As Integer = 0 To Height - 1
                    Dim At As Integer = Y * Width
                    ' Far is the row that enters the window for the next Y and Near the row that
                    ' leaves it, both clamped at the edges.
                    Dim Far As Integer = Math.Min(Height - 1, Y + Radius + 1) * Width
                    Dim Near As Integer = Math.Max(0, Y - Radius) * Width
                    For X As Integer = Start To Stop_ - 1
                        Dest(At + X) = CSng(Sum(X - Start) / Length)
                        Sum(X - Start) += Source(Far + X) - Source(Near + X)
                    Next
                Next
            End Sub)
    End Sub

#End Region

#Region "The Color Look"

    ''' <summary>A copy of the values with the color settings applied; the mask
    ''' only limits the histogram of the auto contrast.</summary>
    Public Shared Function Colored(ByVal Source As Integer(), ByVal Width As Integer,
      ByVal Height As Integer, ByVal Look As ColorLook, ByVal Region As Mask) As Integer()
        ' Every pixel is read from Source and written into Made, so each pixel's steps depend on
        ' its own original value only.
        Dim Made As Integer() = CType(Source.Clone(), Integer())
        Dim CurveOn As Boolean = Look.Red <> 100 OrElse Look.Green <> 100 OrElse Look.Blue <> 100
        Dim HueOn As Boolean = Look.Hue <> 0 OrElse Look.Saturation <> 0 OrElse Look.Vibrance <> 100 OrElse
            Look.Polarization <> 0 OrElse Look.Lightness <> 100
        Dim GammaOn As Boolean = Weighs(Look)
        Dim Low As Double = 0
        Dim High As Double = 1
        ' Stretched changes Low and High only when the mask leaves pixels and the gates are at
        ' least 8 tones apart; otherwise they stay at 0 and 1.
        If Look.AutoContrast Then Stretched(Source, Region, Low, High)
        Dim Curves As Single()() = ColorCurves(Look, Low, High)
        Dim ScaleR As Single = CSng(Look.Red / 100)
        Dim ScaleG As Single = CSng(Look.Green / 100)
        Dim ScaleB As Single = CSng(Look.Blue / 100)
        ' This is the same exponent ColorCurves derives, here used for the luma gamma.
        Dim Divider As Double = 1 / (Math.Max(1, Look.Gamma) / 100)
        ' When no step applies, the untouched clone comes back without a pixel pass.
        If Curves Is Nothing AndAlso Not CurveOn AndAlso Not HueOn AndAlso Not GammaOn Then Return Made
        ' The three planes can be the same table, since ColorCurves may return the same array for
        ' several channels.
        Dim PlaneR As Single() = If(Curves Is Nothing, Nothing, Curves(0))
        Dim PlaneG As Single() = If(Curves Is Nothing, Nothing, Curves(1))
        Dim PlaneB As Single() = If(Curves Is Nothing, Nothing, Curves(2))
        Parallel.For(0, Height,
            Sub(Row As Integer)
                Dim Stop_ As Integer = Row * Width + Width
                For Offset As Integer = Row * Width To Stop_ - 1
                    Dim Value As Integer = Source(Offset)
                    Dim R As Double = Pixels.R(Value) / 255
                    Dim G As Double = Pixels.G(Value) / 255
                    Dim B As Double = Pixels.B(Value) / 255
                    ' The curve tables replace the plain channel values; the three planes are
                    ' either all set or all Nothing.
                    If PlaneR IsNot Nothing Then
                        R = PlaneR(Pixels.R(Value))
                        G = PlaneG(Pixels.G(Value))
                        B = PlaneB(Pixels.B(Value))
                    End If
                    ' The order is curves, then channel scales, then luma gamma, then the HSL
                    ' shifts; each step works on the result of the one before.
                    If CurveOn Then
                        R = Math.Min(1, R * ScaleR)
                        G = Math.Min(1, G * ScaleG)
                        B = Math.Min(1, B * ScaleB)
                    End If
                    If GammaOn Then GammaOfLight(R, G, B, Divider)
                    If HueOn Then Spun(R, G, B, Look)
                    ' The original alpha is kept.
                    Made(Offset) = Pixels.Argb(Pixels.A(Value), CInt(R * 255), CInt(G * 255), CInt(B * 255))
                Next
            End Sub)
        Return Made
    End Function

    ''' <summary>True when the gamma works on the light with the colors kept,
    ''' instead of through the curves, and changes the image then.</summary>
    Private Shared Function Weighs(ByVal Look As ColorLook) As Boolean
        ' KeepColors matters only with GammaMode 0, and only when Gamma is away from 100.
        Return Look.KeepColors AndAlso Look.GammaMode = 0 AndAlso Look.Gamma <> 100
    End Function

    ''' <summary>The three per channel curves of the color tones with every
    ''' adjustment as lookup tables, or nothing when none of them apply.</summary>
    Friend Shared Function ColorCurves(ByVal Look As ColorLook, ByVal Low As Double, ByVal High As Double) As Single()()
        ' A stretch counts only when the gates actually narrowed; Stretched leaves them at 0 and 1
        ' otherwise.
        Dim StretchOn As Boolean = Look.AutoContrast AndAlso (Low > 0 OrElse High < 1)
        Dim ToneOn As Boolean = Look.Brightness <> 0 OrElse Look.Contrast <> 0
        ' When Weighs routes the gamma to GammaOfLight, the tables leave it out so that it is not
        ' applied twice.
        Dim GammaOn As Boolean = Look.Gamma <> 100 AndAlso Not Weighs(Look)
        If Not StretchOn AndAlso Not ToneOn AndAlso Not GammaOn Then Return Nothing
        Dim ContrastFactor As Double = Math.Pow((Look.Contrast + 100) / 100, 2)
        ' Brightness 100 adds 128/255, about 0.502, to every tone.
        Dim BrightnessOffset As Double = Look.Brightness / 100 * 128 / 255
        Dim Divider As Double = 1 / (Math.Max(1, Look.Gamma) / 100)
        Dim Toned(255) As Single
        Dim Gamma(255) As Single
        For Index As Integer = 0 To 255
            Dim Channel As Double = Index / 255
            ' Example: with gates 0.1 and 0.9, tones 0.1, 0.5 and 0.9 map to 0, 0.5 and 1. The
            ' 0.0001 floor guards against gates that are equal.
            If StretchOn Then Channel = Clip((Channel - Low) / Math.Max(0.0001, High - Low))
            If ToneOn Then Channel = Clip((Channel - 0.5) * ContrastFactor + 0.5 + BrightnessOffset)
            Toned(Index) = CSng(Channel)
            ' The gamma table is built from the toned value, so gamma follows the stretch and the
            ' tone change.
            Gamma(Index) = CSng(If(GammaOn, Clip(Math.Pow(Channel, Divider)), Channel))
        Next
        ' A channel gets the Gamma table when GammaMode is 0 or names that channel, and the Toned
        ' table otherwise. Any GammaMode above 3 leaves all three channels on Toned.
        Return New Single()() {
            If(Look.GammaMode = 0 OrElse Look.GammaMode = 1, Gamma, Toned),
            If(Look.GammaMode = 0 OrElse Look.GammaMode = 2, Gamma, Toned),
            If(Look.GammaMode = 0 OrElse Look.GammaMode = 3, Gamma, Toned)}
    End Function

    ''' <summary>The low and high gates of a contrast stretch taken as a
    ''' cumulative 0.5 percent of the light histogram, narrowing only what leaves
    ''' at least 8 steps.</summary>
    Private Shared Sub Stretched(ByVal Source As Integer(), ByVal Region As Mask,
      ByRef Low As Double, ByRef High As Double)
        Dim Histogram(255) As Integer
        Dim Total As Integer
        For Offset As Integer = 0 To Source.Length - 1
            ' A mask value of zero keeps the pixel out of the histogram.
            If Region IsNot Nothing AndAlso Region.At(Offset) = 0 Then Continue For
            Dim Value As Integer = Source(Offset)
            ' The integer weights add up to 1000, so a white pixel lands exactly in bin 255.
            Histogram((Pixels.R(Value) * 299 + Pixels.G(Value) * 587 + Pixels.B(Value) * 114) \ 1000) += 1
            Total += 1
        Next
        If Total = 0 Then Return
        ' For 10000 pixels, Counted is 50, and the low gate is the first tone where the running
        ' count passes 50. Under 200 pixels Counted is 0, so the gates are the first and last
        ' tones that are used.
        Dim Counted As Integer = CInt(Total * 0.005)
        Dim Passed As Integer
        Dim LowFrom As Integer = 0
        Dim HighFrom As Integer = 255
        For Tone As Integer = 0 To 255
            Passed += Histogram(Tone)
            If Passed > Counted Then
                LowFrom = Tone
                Exit For
            End If
        Next
        Passed = 0
        For Tone As Integer = 255 To 0 Step -1
            Passed += Histogram(Tone)
            If Passed > Counted Then
                HighFrom = Tone
                Exit For
            End If
        Next
        ' When the gates are less than 8 tones apart, Low and High keep their incoming values, 0
        ' and 1 from Colored.
        If HighFrom - LowFrom < 8 Then Return
        Low = LowFrom / 255
        High = HighFrom / 255
    End Sub

    ''' <summary>Lifts or dips the gamma of the light of the three channels by one
    ''' divider, scaled back when a channel passes the top.</summary>
    Private Shared Sub GammaOfLight(ByRef R As Double, ByRef G As Double, ByRef B As Double, ByVal Power As Double)
        Dim Value As Double = 0.299 * R + 0.587 * G + 0.114 * B
        ' Near-black pixels are skipped, which avoids dividing by almost zero in the factor below.
        If Value < 0.000001 Then Return
        ' Every channel is scaled by the same factor, which keeps their ratios. A luma of 0.25
        ' with power 0.5 becomes 0.5, a factor of 2.
        Dim Factor As Double = Math.Pow(Value, Power) / Value
        R = R * Factor
        G = G * Factor
        B = B * Factor
        Dim Top As Double = Math.Max(R, Math.Max(G, B))
        ' When a channel passes 1, all three are divided by the largest, which keeps the hue and
        ' ratios but leaves the luma below its target.
        If Top > 1 Then
            R = R / Top
            G = G / Top
            B = B / Top
        End If
    End Sub

    ''' <summary>Applies the hue, saturation, vibrance, polarization and lightness
    ''' shifts and rebuilds the color by the hue hexagon.</summary>
    Private Shared Sub Spun(ByRef R As Double, ByRef G As Double, ByRef B As Double, ByVal Look As ColorLook)
        ' This converts RGB to HSL, with Light as the midpoint of the largest and smallest
        ' channels and Range as the chroma.
        Dim Top As Double = Math.Max(R, Math.Max(G, B))
        Dim Low As Double = Math.Min(R, Math.Min(G, B))
        Dim Light As Double = (Top + Low) / 2
        Dim Range As Double = Top - Low
        Dim Saturation As Double = 0
        Dim Hue As Double = 0
        ' Colors with almost no range count as gray: they keep hue 0 and saturation 0, and skip
        ' all hue and saturation changes.
        If Range > 0.000000001 Then
            Saturation = Range / (1 - Math.Abs(2 * Light - 1))
            If Top = R Then
                ' Mod 6 wraps the red sector; a negative result is corrected to positive degrees
                ' below.
                Hue = ((G - B) / Range) Mod 6
            ElseIf Top = G Then
                Hue = (B - R) / Range + 2
            Else
                Hue = (R - G) / Range + 4
            End If
            Hue = Hue * 60
            If Hue < 0 Then Hue = Hue + 360
        End If
        If Range > 0.000000001 Then
            If Look.Hue <> 0 Then
                Hue = (Hue + Look.Hue) Mod 360
                If Hue < 0 Then Hue = Hue + 360
            End If
            ' Saturation 50 turns 0.4 into 0.6, clipped at 1.
            If Look.Saturation <> 0 Then Saturation = Clip(Saturation * (1 + Look.Saturation / 100))
            ' Low saturation is raised more than high: Vibrance 200 turns 0.2 into 0.36 but 0.8
            ' only into 0.96.
            If Look.Vibrance <> 100 Then Saturation = Clip(Saturation * (1 + (Look.Vibrance - 100) / 100 * (1 - Saturation)))
            ' Polarization 100 uses the power 0.6, so 0.25 becomes about 0.435; -100 uses 1.4,
            ' giving about 0.144.
            If Look.Polarization <> 0 Then Saturation = Math.Pow(Saturation, 1 - 0.4 * Look.Polarization / 100)
        End If
        If Look.Polarization <> 0 Then _
            Light = Light * (1 - 0.25 * (Look.Polarization / 100) * (1 - Saturation) * Light * Light)
        If Look.Lightness <> 100 Then
            Dim Factor As Double = Look.Lightness / 100
            ' Values below 100 scale the light toward black; above 100 they move it toward white,
            ' so 150 turns 0.4 into 0.7.
            Light = If(Factor <= 1, Light * Factor, Light + (1 - Light) * (Factor - 1))
        End If
        If Range <= 0.000000001 Then
            ' Gray pixels come back with all three channels set to the new lightness.
            R = Light : G = Light : B = Light
            Return
        End If
        ' C is the chroma for the new lightness and saturation, X is the middle channel within the
        ' hue sector, and Lifted is the amount added to every channel.
        Dim C As Double = (1 - Math.Abs(2 * Light - 1)) * Saturation
        Dim X As Double = C * (1 - Math.Abs(((Hue / 60) Mod 2) - 1))
        Dim Lifted As Double = Light - C / 2
        ' The hue is below 360 here, so the floor picks one of six 60 degree sectors.
        Select Case CInt(Math.Floor(Hue / 60)) Mod 6
            Case 0 : R = C + Lifted : G = X + Lifted : B = Lifted
            Case 1 : R = X + Lifted : G = C + Lifted : B = Lifted
            Case 2 : R = Lifted : G = C + Lifted : B = X + Lifted
            Case 3 : R = Lifted : G = X + Lifted : B = C + Lifted
            Case 4 : R = X + Lifted : G = Lifted : B = C + Lifted
            Case Else : R = C + Lifted : G = Lifted : B = X + Lifted
        End Select
        R = Clip(R) : G = Clip(G) : B = Clip(B)
    End Sub

#End Region

    ''' <summary>The top values blended over the base values with the mode and the
    ''' opacity, rows in parallel. A normal blend at full opacity returns the top
    ''' itself, otherwise the result is a fresh array.</summary>
    Public Shared Function Over(ByVal Base As Integer(), ByVal Top As Integer(),
      ByVal Width As Integer, ByVal Height As Integer, ByVal Mode As Integer,
      ByVal Opacity As Double) As Integer()
        ' A normal blend at full opacity returns the Top array itself, so the caller then holds
        ' the same array as Top.
        If Opacity >= 100 AndAlso Mode = 0 Then Return Top
        ' Zero opacity returns a fresh copy of Base.
        If Opacity <= 0 Then Return CType(Base.Clone(), Integer())
        Dim Count As Integer = Top.Length
        Dim Made(Count - 1) As Integer
        Dim Factor As Double = Opacity / 100
        Parallel.For(0, Height,
            Sub(Row As Integer)
                Dim Stop_ As Integer = Row * Width + Width
                For Offset As Integer = Row * Width To Stop_ - 1
                    Dim B As Integer = Base(Offset)
                    Dim T As Integer = Top(Offset)
                    Dim Br As Double = Pixels.R(B) / 255
                    Dim Bg As Double = Pixels.G(B) / 255
                    Dim Bb As Double = Pixels.B(B) / 255
                    Dim Tr As Double = Pixels.R(T) / 255
                    Dim Tg As Double = Pixels.G(T) / 255
                    Dim Tb As Double = Pixels.B(T) / 255
                    Dim Rr As Double
                    Dim Rg As Double
                    Dim Rb As Double
                    ' Mode indices 18 to 21 are the whole color modes, Hue, Saturation, Color and
                    ' Lightness in BlendNames, and start from the top color.
                    If Mode >= 18 Then
                        Rr = Tr : Rg = Tg : Rb = Tb
                        Whole(Mode, Br, Bg, Bb, Rr, Rg, Rb)
                    Else
                        Rr = Channel(Mode, Br, Tr)
                        Rg = Channel(Mode, Bg, Tg)
                        Rb = Channel(Mode, Bb, Tb)
                    End If
                    ' Alpha comes from the base. The blended color is mixed with the base by
                    ' opacity: multiply at 50% with base 0.8 and top 0.5 gives 0.4, then 0.6,
                    ' which is 153.
                    Made(Offset) = Pixels.Argb(Pixels.A(B),
                        CInt((Br + (Clip(Rr) - Br) * Factor) * 255),
                        CInt((Bg + (Clip(Rg) - Bg) * Factor) * 255),
                        CInt((Bb + (Clip(Rb) - Bb) * Factor) * 255))
                Next
            End Sub)
        Return Made
    End Function

    ''' <summary>The resulting color of a per channel blend mode, the top color
    ''' after the separable blend functions with the base.</summary>
    Private Shared Function Channel(ByVal Mode As Integer, ByVal A As Double, ByVal B As Double) As Double
        ' A is the base and B the top. The cases follow the BlendNames order: Darken, Multiply,
        ' Burn and so on through Negative at 17.
        Select Case Mode
            Case 1 : Return Math.Min(A, B)
            Case 2 : Return A * B
            Case 3 : Return Burned(A, B)
            Case 4 : Return A + B - 1
            Case 5 : Return Math.Max(A, B)
            Case 6 : Return A + B - A * B
            Case 7 : Return Dodged(A, B)
            Case 8 : Return A + B
            ' Overlay is hard light with the base and top swapped, so the base decides between
            ' multiply and screen.
            Case 9 : Return Hard(B, A)
            Case 10 : Return Soft(A, B)
            Case 11 : Return Hard(A, B)
            ' Vivid light burns with twice the top below 0.5 and dodges with the excess above it.
            Case 12 : Return If(B < 0.5, Burned(A, 2 * B), Dodged(A, 2 * (B - 0.5)))
            Case 13 : Return A + 2 * B - 1
            Case 14 : Return If(B < 0.5, Math.Min(A, 2 * B), Math.Max(A, 2 * B - 1))
            Case 15 : Return Math.Abs(A - B)
            Case 16 : Return A + B - 2 * A * B
            Case 17 : Return 1 - Math.Abs(1 - A - B)
            ' Normal, and any mode without a case, return the top.
            Case Else : Return B
        End Select
    End Function

    Private Shared Function Burned(ByVal A As Double, ByVal B As Double) As Double
        ' Color burn: a white base stays white and a black top gives black. Base 0.5 with top 0.8
        ' gives 1 - 0.625 = 0.375.
        If A >= 1 Then Return 1
        If B <= 0 Then Return 0
        Return 1 - Math.Min(1, (1 - A) / B)
    End Function

    Private Shared Function Dodged(ByVal A As Double, ByVal B As Double) As Double
        ' Color dodge: a black base stays black and a white top gives white. Base 0.5 with top 0.5
        ' gives 1.
        If A <= 0 Then Return 0
        If B >= 1 Then Return 1
        Return Math.Min(1, A / (1 - B))
    End Function

    Private Shared Function Hard(ByVal A As Double, ByVal B As Double) As Double
        ' Hard light multiplies by twice B up to 0.5 and screens with 2 * B - 1 above it.
        If B <= 0.5 Then Return A * 2 * B
        Dim Lift As Double = 2 * B - 1
        Return A + Lift - A * Lift
    End Function

    Private Shared Function Soft(ByVal A As Double, ByVal B As Double) As Double
        ' Soft light darkens for a top up to 0.5. Above that it moves toward a curve that is a
        ' cubic for base values up to 0.25 and a square root beyond.
        If B <= 0.5 Then Return A - (1 - 2 * B) * A * (1 - A)
        Dim Curve As Double = If(A <= 0.25, ((16 * A - 12) * A + 4) * A, Math.Sqrt(A))
        Return A + (2 * B - 1) * (Curve - A)
    End Function

    ''' <summary>The resulting color of a whole color mode, the mixed version of
    ''' the base and the blend kept in place of the result.</summary>
    Private Shared Sub Whole(ByVal Mode As Integer, ByVal Ar As Double, ByVal Ag As Double,
      ByVal Ab As Double, ByRef Rr As Double, ByRef Rg As Double, ByRef Rb As Double)
        ' Case 18 keeps the top hue with the base saturation and luma. Case 19 takes the base with
        ' the top saturation. Case 20 keeps the top hue and saturation with the base luma.
        ' Lightness gives the base the top's luma.
        Select Case Mode
            Case 18
                SetSat(Rr, Rg, Rb, Sat(Ar, Ag, Ab))
                SetLum(Rr, Rg, Rb, Lum(Ar, Ag, Ab))
            Case 19
                Dim Keep As Double = Sat(Rr, Rg, Rb)
                Rr = Ar : Rg = Ag : Rb = Ab
                SetSat(Rr, Rg, Rb, Keep)
                SetLum(Rr, Rg, Rb, Lum(Ar, Ag, Ab))
            Case 20
                SetLum(Rr, Rg, Rb, Lum(Ar, Ag, Ab))
            Case Else
                Dim Keep As Double = Lum(Rr, Rg, Rb)
                Rr = Ar : Rg = Ag : Rb = Ab
                SetLum(Rr, Rg, Rb, Keep)
        End Select
    End Sub

    Private Shared Function Lum(ByVal R As Double, ByVal G As Double, ByVal B As Double) As Double
        ' These are the same luma weights as Lightness and GammaOfLight, so all the whole color
        ' modes measure light alike.
        Return R * 0.299 + G * 0.587 + B * 0.114
    End Function

    Private Shared Function Sat(ByVal R As Double, ByVal G As Double, ByVal B As Double) As Double
        ' Saturation here is the channel range, max minus min, not the HSL ratio.
        Return Math.Max(R, Math.Max(G, B)) - Math.Min(R, Math.Min(G, B))
    End Function

    Private Shared Sub SetSat(ByRef R As Double, ByRef G As Double, ByRef B As Double, ByVal S As Double)
        Dim Max As Double = Math.Max(R, Math.Max(G, B))
        Dim Min As Double = Math.Min(R, Math.Min(G, B))
        ' A gray color has no hue to stretch, so it becomes black and SetLum then raises it to the
        ' requested luma.
        If Max - Min < 0.0000001 Then
            R = 0 : G = 0 : B = 0
            Return
        End If
        ' Each channel is shifted down by the minimum and scaled, so the minimum becomes 0 and the
        ' maximum becomes S.
        Dim K As Double = S / (Max - Min)
        R = (R - Min) * K
        G = (G - Min) * K
        B = (B - Min) * K
    End Sub

    ''' <summary>The lightness with a clip back into the gamut keeping its own
    ''' lightness.</summary>
    Private Shared Sub SetLum(ByRef R As Double, ByRef G As Double, ByRef B As Double, ByVal L As Double)
        ' All channels shift by the luma difference first. A channel that then falls out of 0 to 1
        ' is pulled toward the new luma, which keeps that luma while bringing the color back into
        ' range.
        Dim D As Double = L - Lum(R, G, B)
        R = R + D : G = G + D : B = B + D
        Dim Lu As Double = Lum(R, G, B)
        Dim Min As Double = Math.Min(R, Math.Min(G, B))
        Dim Max As Double = Math.Max(R, Math.Max(G, B))
        If Min < 0 Then
            Dim K As Double = Lu / (Lu - Min)
            R = Lu + (R - Lu) * K
            G = Lu + (G - Lu) * K
            B = Lu + (B - Lu) * K
        End If
        If Max > 1 Then
            Dim K As Double = (1 - Lu) / (Max - Lu)
            R = Lu + (R - Lu) * K
            G = Lu + (G - Lu) * K
            B = Lu + (B - Lu) * K
        End If
    End Sub

    ''' <summary>Writes the made values back into the picture and returns it.
    ''' Where the mask is empty the source comes back exactly, a partial mask
    ''' mixes the made values over the source with the gray value.</summary>
    Public Shared Function Finished(ByVal Picture As Bitmap, ByVal Source As Integer(),
      ByVal Made As Integer(), ByVal Region As Mask) As Bitmap
        ' The mask edits Made in place: 0 restores the source, 255 keeps the made value, and
        ' values between are mixed by PixelWork.Mixed with that weight. Without a mask every made
        ' value is written.
        If Region IsNot Nothing Then
            For Offset As Integer = 0 To Made.Length - 1
                Dim C As Integer = Region.At(Offset)
                If C = 0 Then
                    Made(Offset) = Source(Offset)
                ElseIf C < 255 Then
                    Made(Offset) = PixelWork.Mixed(Source(Offset), Made(Offset), C)
                End If
            Next
        End If
        Pixels.Write(Picture, Made)
        Return Picture
    End Function

    ''' <summary>The value narrowed to the working range.</summary>
    Private Shared Function Clip(ByVal X As Double) As Double
        ' Every adjustment works with channels between 0 and 1; Clip keeps intermediate results in
        ' that range.
        If X < 0 Then Return 0
        If X > 1 Then Return 1
        Return X
    End Function

    ''' <summary>The linear light value decoded from the sRGB companding.</summary>
    Private Shared Function Linear(ByVal X As Double) As Double
        ' Below the 0.04045 breakpoint the sRGB curve is linear; above it a power of 2.4 decodes
        ' the value, and Encoded is the inverse.
        If X <= 0.04045 Then Return X / 12.92
        Return ((X + 0.055) / 1.055) ^ 2.4
    End Function

    ''' <summary>The linear light value encoded back through the sRGB companding.</summary>
    Private Shared Function Encoded(ByVal X As Double) As Double
        If X <= 0.0031308 Then Return X * 12.92
        Return 1.055 * X ^ (1 / 2.4) - 0.055
    End Function

End Class
