' Label that paints its own text twice: first in the shadow colour, shifted right and down by the
' offset, then in the fore colour at the origin. Each appearance property invalidates when it
' changes, so the next paint picks it up. Paired ShouldSerialize and Reset methods tell the
' designer which values differ from the defaults: white text, centred alignment, a dark gray
' shadow and an offset of 3. TextAlign is turned into horizontal and vertical string alignments
' shared by both draw calls.
Imports System.ComponentModel

<DesignerCategory("Code")>
Public Class ShadowLabel
	Inherits Label

	Private _shadowColor As Color = Color.DarkGray
	Private _shadowOffset As Integer = 3

	Public Sub New()
		InitializeComponent()

		' Default the ForeColor to White
		If ForeColor.IsEmpty OrElse ForeColor = SystemColors.ControlText Then
			ForeColor = Color.White
		End If
		' Assigned through MyBase, which bypasses the override's change check and its Invalidate.
		MyBase.TextAlign = ContentAlignment.MiddleCenter
		' UserPaint hands all drawing to OnPaint below, and double buffering lets the two
		' DrawString passes reach the screen as one image.
		SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
		UpdateStyles()
	End Sub

	<Category("Appearance")>
	<Description("The color of the text.")>
	<DefaultValue(GetType(Color), "White")>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
	Public Overrides Property ForeColor As Color
		Get
			Return MyBase.ForeColor
		End Get
		Set(value As Color)
			MyBase.ForeColor = value
			' Unlike the other setters, this one invalidates without first checking for a change.
			Invalidate()
		End Set
	End Property

	<Category("Appearance")>
	<Description("The alignment of the text.")>
	<DefaultValue(GetType(ContentAlignment), "MiddleCenter")>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
	Public Overrides Property TextAlign As ContentAlignment
		Get
			Return MyBase.TextAlign
		End Get
		Set(value As ContentAlignment)
			If MyBase.TextAlign <> value Then
				MyBase.TextAlign = value
				Invalidate()
			End If
		End Set
	End Property

	<Category("Appearance")>
	<Description("The color of the shadow behind the text.")>
	<DefaultValue(GetType(Color), "DarkGray")>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
	Public Property ShadowColor As Color
		Get
			Return _shadowColor
		End Get
		Set(value As Color)
			If _shadowColor <> value Then
				_shadowColor = value
				Invalidate()
			End If
		End Set
	End Property

	<Category("Appearance")>
	<Description("The offset distance of the shadow behind the text.")>
	<DefaultValue(3)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
	Public Property ShadowOffset As Integer
		Get
			Return _shadowOffset
		End Get
		Set(value As Integer)
			' Negative offsets are clamped, so setting -5 stores 0 and the shadow sits directly
			' under the text.
			If value < 0 Then value = 0
			If _shadowOffset <> value Then
				_shadowOffset = value
				Invalidate()
			End If
		End Set
	End Property

	''' <summary>
	''' Works with ResetForeColor so the designer writes only non-white colours into generated code.
	''' </summary>
	Private Function ShouldSerializeForeColor() As Boolean
		Return ForeColor <> Color.White
	End Function

	Public Overrides Sub ResetForeColor()
		ForeColor = Color.White
	End Sub

	''' <summary>
	''' The remaining properties follow the same pattern: each reports whether it differs from its
	''' default and resets to that default.
	''' </summary>
	Private Function ShouldSerializeTextAlign() As Boolean
		Return TextAlign <> ContentAlignment.MiddleCenter
	End Function

	Private Sub ResetTextAlign()
		TextAlign = ContentAlignment.MiddleCenter
	End Sub

	Private Function ShouldSerializeShadowColor() As Boolean
		Return ShadowColor <> Color.DarkGray
	End Function

	Private Sub ResetShadowColor()
		ShadowColor = Color.DarkGray
	End Sub

	Private Function ShouldSerializeShadowOffset() As Boolean
		Return ShadowOffset <> 3
	End Function

	Private Sub ResetShadowOffset()
		ShadowOffset = 3
	End Sub

	Protected Overrides Sub OnPaint(e As PaintEventArgs)
		' The background is painted first so both text passes draw over it.
		OnPaintBackground(e)
		' One StringFormat serves both passes, so shadow and text are placed by identical rules;
		' NoClip lets glyphs run past the layout rectangle.
		Using sf As New StringFormat() With {
			.Alignment = ContentAlignmentToStringAlignment(TextAlign),
			.LineAlignment = ContentAlignmentToLineAlignment(TextAlign),
			.FormatFlags = StringFormatFlags.NoClip
		}

		' With offset 3 and a 100×40 label this gives (3, 3, 100, 40), so centred shadow text
		' lands 3 pixels right of and below the main text.
		Dim shadowRect As New Rectangle(_shadowOffset, _shadowOffset, Width, Height)

		' Draw Shadow
		Using shadowBrush As New SolidBrush(_shadowColor)
			e.Graphics.DrawString(Text, Font, shadowBrush, shadowRect, sf)
		End Using

		Dim textRect As New Rectangle(0, 0, Width, Height)
		' Drawn after the shadow so the text lies on top of it.
		Using textBrush As New SolidBrush(ForeColor)
			e.Graphics.DrawString(Text, Font, textBrush, textRect, sf)
		End Using
		End Using
	End Sub

	''' <summary>
	''' Maps the column of a ContentAlignment: Left values give Near, Center values give Center, and
	''' everything else, the Right values, gives Far.
	''' </summary>
	Private Shared Function ContentAlignmentToStringAlignment(align As ContentAlignment) As StringAlignment
		Select Case align
			Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
				Return StringAlignment.Near
			Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
				Return StringAlignment.Center
			Case Else
				Return StringAlignment.Far
		End Select
	End Function

	''' <summary>
	''' Maps the row in the same way; for example, BottomRight falls to Case Else and gives Far,
	''' which puts the text at the bottom.
	''' </summary>
	Private Shared Function ContentAlignmentToLineAlignment(align As ContentAlignment) As StringAlignment
		Select Case align
			Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
				Return StringAlignment.Near
			Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
				Return StringAlignment.Center
			Case Else
				Return StringAlignment.Far
		End Select
	End Function
End Class
