' A Windows Forms control that draws a circular gauge: a full ellipse as the track, an arc over it
' whose sweep follows the value's share of the range, and optional text in the centre. Every
' property setter stores its field and calls Invalidate, and OnPaint redraws everything from those
' shared fields. OnPaint works out the ring's box and passes it to Middle, which shows either the
' caption or a percentage, with a faded subcaption beneath. Range and value are never checked
' against each other; clamping happens only when Fraction is read.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

<DesignerCategory("Code"), DefaultProperty(NameOf(RingGauge.Value))>
Public Class RingGauge : Inherits Control
    ''' <summary>
    ''' Value_ is stored unclamped, and Least may be above Most. Fraction copes with both: Least
    ''' 100, Most 0, Value 25 gives (25 - 100) / -100 = 0.75.
    ''' </summary>
    Private Value_ As Double = 0, Least As Double = 0, Most As Double = 100
    Private RingColor_ As Color = Color.FromArgb(0, 120, 215),
            TrackColor_ As Color = Color.FromArgb(222, 222, 222),
            Thickness_ As Integer = 14, StartAngle_ As Single = -90, Clockwise_ As Boolean = True,
            ShowLabel_ As Boolean = True
    Private Caption_ As String = "", SubCaption_ As String = ""

    Public Sub New()
        ' UserPaint with AllPaintingInWmPaint and double buffering keeps repaints from flickering,
        ' and ResizeRedraw is needed because the ring's geometry depends on the client size.
        ' SupportsTransparentBackColor must be set before BackColor is given Color.Transparent on
        ' the next line.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor,
                 True)
        ' Nothing laid down below the arc, so a tint behind the control always shows through the open part of the ring.
        BackColor = Color.Transparent : ForeColor = SystemColors.ControlText : Size = New Size(120, 120)
    End Sub

    <Category("Behavior"), DefaultValue(0.0R),
     Description("The bottom of the range. May be greater than Maximum for a scale that runs backwards.")>
    Public Property Minimum As Double
        Get
            Return Least
        End Get
        Set(v As Double)
            Least = v
            Invalidate()
        End Set
    End Property

    <Category("Behavior"), DefaultValue(100.0R), Description("The top of the range.")>
    Public Property Maximum As Double
        Get
            Return Most
        End Get
        Set(v As Double)
            Most = v
            Invalidate()
        End Set
    End Property

    <Category("Behavior"), DefaultValue(0.0R)>
    Public Property Value As Double
        Get
            Return Value_
        End Get
        Set(v As Double)
            ' Unlike the other setters, this one skips the repaint when the value is unchanged, so
            ' frequent identical updates cost nothing.
            If Value_ <> v Then
                Value_ = v
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The reading as a fraction of the range, clamped between zero and one.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Fraction As Double
        Get
            ' A zero span returns 0 to avoid dividing by zero. With Least 0 and Most 200, a Value
            ' of 50 gives 0.25, and a Value of 250 is clamped to 1.
            Dim span As Double = Most - Least
            If span = 0 Then Return 0
            Return Math.Max(0, Math.Min(1, (Value_ - Least) / span))
        End Get
    End Property

    ''' <summary>
    ''' Hauls in both ends of the range and lands on the filling in one go.
    ''' </summary>
    Public Sub SetRange(ByVal Least As Double, ByVal Most As Double, ByVal Now_ As Double)
        ' The parameters shadow the fields, so Me. is required here. All three fields are written
        ' directly, bypassing the setters, so only one Invalidate is issued.
        Me.Least = Least
        Me.Most = Most
        Me.Value_ = Now_
        Invalidate()
    End Sub

    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
     Description("The color of the filled part of the ring.")>
    Public Property RingColor As Color
        Get
            Return RingColor_
        End Get
        Set(v As Color)
            RingColor_ = v
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
     Description("The color of the unfilled remainder.")>
    Public Property TrackColor As Color
        Get
            Return TrackColor_
        End Get
        Set(v As Color)
            TrackColor_ = v
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DefaultValue(14), Description("How thick the ring is, in pixels.")>
    Public Property Thickness As Integer
        Get
            Return Thickness_
        End Get
        Set(v As Integer)
            ' Zero or negative thickness becomes 1, so the pens always have a positive width.
            Thickness_ = Math.Max(1, v)
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DefaultValue(-90.0F)>
    Public Property StartAngle As Single
        Get
            Return StartAngle_
        End Get
        Set(v As Single)
            StartAngle_ = v
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DefaultValue(True)>
    Public Property Clockwise As Boolean
        Get
            Return Clockwise_
        End Get
        Set(v As Boolean)
            Clockwise_ = v
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DefaultValue(True), Description("Show a reading in the middle of the ring.")>
    Public Property ShowLabel As Boolean
        Get
            Return ShowLabel_
        End Get
        Set(v As Boolean)
            ShowLabel_ = v
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DefaultValue("")>
    Public Property Caption As String
        Get
            Return Caption_
        End Get
        Set(v As String)
            ' Null is stored as an empty string, so Middle's comparisons with "" stay valid.
            Caption_ = If(v, "")
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), DefaultValue("")>
    Public Property SubCaption As String
        Get
            Return SubCaption_
        End Get
        Set(v As String)
            SubCaption_ = If(v, "")
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        With e.Graphics
            ' The ring runs a polygon, so let it melt. The text tucked in the middle keeps to plain bits so it stays
            ' legible at the small size it mostly sees.
            .SmoothingMode = SmoothingMode.AntiAlias : .TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            ' Example: a 120 by 100 client area with thickness 14 gives 100 - 14 - 2 = 84, and the
            ' box starts at (18, 8). Half the stroke (7 px) then lies outside the box, leaving 1
            ' px of margin vertically.
            Dim diameter As Integer = Math.Min(ClientSize.Width, ClientSize.Height) - Thickness_ - 2

            ' A control too small for a ring draws nothing at all, not even the label.
            If diameter > 4 Then
                ' Half the stroke width in from every bank so the centre of the stroke stays on the path.
                Dim box As New Rectangle((ClientSize.Width - diameter) \ 2, (ClientSize.Height - diameter) \ 2,
                                         diameter, diameter)
                Using track As New Pen(TrackColor_, CSng(Thickness_))
                    .DrawEllipse(track, box)
                End Using

                ' A Fraction of 0.25 gives a 90 degree sweep. GDI+ measures angles clockwise from
                ' the positive x axis, so the default -90 starts at the top, and a negative sweep
                ' runs counterclockwise.
                Dim sweep As Single = CSng(Fraction * 360.0)
                If sweep > 0 Then
                    Using ring As New Pen(RingColor_, CSng(Thickness_))
                        ' Blunt the cut end of the arc once it has any bulk, it reads cleaner, but at small sweeps a round
                        ' cap just lays a grain on what is meant to be a sliver.
                        If sweep > 12 Then ring.StartCap = LineCap.Round : ring.EndCap = LineCap.Round
                        .DrawArc(ring, box, StartAngle_, If(Clockwise_, sweep, -sweep))
                    End Using
                End If

                ' The label draws only inside this branch, so it disappears along with the ring on
                ' tiny controls.
                If ShowLabel_ Then Middle(e.Graphics, box)
            End If
        End With
    End Sub

    Private Sub Middle(ByVal Surface As Graphics, ByVal Ring As Rectangle)
        ' Percentage never returns an empty string, so whenever Caption is empty the reading still
        ' shows a number.
        Dim reading As String = If(Caption_ <> "", Caption_, Percentage())
        If reading = "" AndAlso SubCaption = "" Then Return

        ' The font scales with the ring's inner width. For a diameter of 84 and thickness 14, the
        ' reach is 56 and the size is 56 / 4.2 ≈ 13.3 points. The subcaption would then be 13.3 /
        ' 2.4 ≈ 5.6 points, which is raised to 6.5.
        Dim reach As Integer = Ring.Width - Thickness_ * 2
        Dim points As Single = Math.Max(7.0F, reach / 4.2F)
        Using face As New Font(Font.FontFamily, points, FontStyle.Bold)
            Using ink As New SolidBrush(ForeColor)
                Dim extent As SizeF = Surface.MeasureString(reading, face), hint As SizeF = SizeF.Empty
                Dim small As Font = Nothing
                ' The subcaption font exists only conditionally, so a Using block cannot hold it;
                ' Finally disposes it instead.
                Try
                    If SubCaption <> "" Then
                        small = New Font(Font.FontFamily, Math.Max(6.5F, points / 2.4F))
                        hint = Surface.MeasureString(SubCaption, small)
                    End If

                    ' With no subcaption, hint stays empty and the reading alone is centred
                    ' vertically. Otherwise the pair is centred as one stack.
                    Dim total As Single = extent.Height + hint.Height
                    Dim upper As Single = Ring.Top + (Ring.Height - total) / 2
                    Surface.DrawString(reading, face, ink, Ring.Left + (Ring.Width - extent.Width) / 2, upper)
                    If small IsNot Nothing Then
                        ' The subcaption colour is 45% of the way from ForeColor to the background
                        ' behind the control.
                        Using pale As New SolidBrush(Blend(ForeColor, BackColorBehind(), 0.45F))
                            Surface.DrawString(SubCaption, small, pale, Ring.Left + (Ring.Width - hint.Width) / 2,
                                               upper + extent.Height)
                        End Using
                    End If
                Finally
                    If small IsNot Nothing Then small.Dispose()
                End Try
            End Using
        End Using
    End Sub

    Private Function Percentage() As String
        ' A Fraction of 0.25 produces "25%". The "0" format shows no decimals.
        Return (Fraction * 100.0).ToString("0") & "%"
    End Function

    ''' <summary>
    ''' The surface our centre text sits back onto, our own colour when we have one, otherwise the window we are dropped
    ''' upon.
    ''' </summary>
    Private Function BackColorBehind() As Color
        ' Zero alpha or Color.Transparent falls through to the parent's colour, and with no
        ' parent, to the system control colour.
        If BackColor.A > 0 AndAlso BackColor <> Color.Transparent Then Return BackColor
        If Parent IsNot Nothing Then Return Parent.BackColor
        Return SystemColors.Control
    End Function

    Private Shared Function Blend(ByVal Ink As Color, ByVal Ground As Color, ByVal Towards As Single) As Color
        ' Byte minus Byte in VB stays Byte and fails when the result is negative, so Ground is
        ' widened to Integer first. Example: Ink R 0 and Ground R 240 at 0.45 give 108. The
        ' three-argument FromArgb returns an opaque colour.
        Return Color.FromArgb(CInt(Ink.R + (CInt(Ground.R) - Ink.R) * Towards),
                              CInt(Ink.G + (CInt(Ground.G) - Ink.G) * Towards),
                              CInt(Ink.B + (CInt(Ground.B) - Ink.B) * Towards))
    End Function
End Class
