Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>The accent colors in a picture, found fast by color math.</summary>
''' <remarks>
''' A picture is shrunk, then each usable pixel votes into five degree hue bins.
''' The strongest bins become the peaks, each remembering the typical color of
''' the pixels that chose it. Pixels that are mostly gray or near black or near
''' white vote for nothing, so gray and dark travel photos do not register false
''' accents. Pictures whose pixels are all neutral fall back to a tone
''' spread. Nothing here touches the screen, so this is safe to run on plain
''' in-memory bitmaps on a worker thread.
''' </remarks>
Public NotInheritable Class ImageColors
	''' <summary>The longest side a picture is shrunk to before reading it.</summary>
	Private Const LongSide As Integer = 120
	''' <summary>The hue width, in whole degrees, of one bin.</summary>
	Private Const BinDegrees As Integer = 5
	''' <summary>The number of hue bins the color wheel is cut into.</summary>
	Private Const Bins As Integer = 360 \ BinDegrees
	''' <summary>The least distance, in hue degrees, that two colors stand apart.</summary>
	Private Const MinimumApart As Double = 25.0
	''' <summary>The least average saturation for a pixel to hold a true color.</summary>
	Private Const GrayBelow As Double = 0.15
	''' <summary>The lightness at or under which a pixel is treated as near black.</summary>
	Private Const BlackBelow As Double = 0.1
	''' <summary>The lightness at or over which a pixel is treated as near white.</summary>
	Private Const WhiteAbove As Double = 0.92
	''' <summary>The share of all colorful pixels a whole peak must weigh to be kept.</summary>
	Private Const WeakShare As Double = 0.02
	''' <summary>The least lightness a place on a map may sink to.</summary>
	Private Const LeastLightness As Double = 0.3
	''' <summary>The most lightness a place on a map may rise to.</summary>
	Private Const MostLightness As Double = 0.6

       ''' <summary>Never called, blank objects are wrong</summary>
       Private Sub New()
	End Sub

	''' <summary>Reads a picture for its strongest colors.</summary>
	''' <param name="Picture">The picture to read.</param>
	''' <param name="Count">The most colors to return.</param>
	''' <returns>The accent colors, strongest first, each summed to a single tone.</returns>
	Public Shared Function Dominant(Picture As Bitmap, Optional Count As Integer = 6) As List(Of Color)
		Dim Result As New List(Of Color)
		For Each One In Analyze(Picture, Count)
			Result.Add(SuperColors.FromHSL(One))
		Next
		Return Result
	End Function

	''' <summary>Reads a picture for its strongest colors, ready to drive a paper map.</summary>
	''' <param name="Picture">The picture to read.</param>
	''' <param name="Count">The most colors to return.</param>
	''' <returns>The colors the map can lift its roads and spots from.</returns>
	Public Shared Function Peaks(Picture As Bitmap, Count As Integer) As List(Of Color)
		Dim Tones As New List(Of Color)
		For Each Picked In Dominant(Picture, Count)
			Tones.Add(ForScheme(Picked))
		Next
		Return Tones
	End Function

	''' <summary>Moves a picked color into a lightness a paper map can carry a road in.</summary>
	''' <param name="Picked">The strong tone a place was given.</param>
	''' <returns>The same hue and saturation, but a lightness a paper map can carry.</returns>
	''' <remarks>
	''' A tone too dark or too bright turns muddy or faint on a map, so its
	''' lightness is held inside the band a paper map can carry. The hue and the
	''' saturation stay.
	''' </remarks>
	Public Shared Function ForScheme(Picked As Color) As Color
		Dim Tone As HslColor = SuperColors.ToHSL(Picked)
		' Only lightness is clamped: 0.85 becomes 0.6 and 0.2 becomes 0.3.
		Return SuperColors.FromHSL(New HslColor(Tone.H, Tone.S, Math.Max(LeastLightness, Math.Min(MostLightness, Tone.L))))
	End Function

	''' <summary>A pixels worth, pulled from a picture to keep.</summary>
	Private Class Sample
		Public Hue As Double
		Public Saturation As Double
		Public Lightness As Double
	End Class

	''' <summary>Reads a picture and finds its strongest colors.</summary>
	''' <param name="Picture">The picture to read.</param>
	''' <param name="Count">The most colors to find, at least one.</param>
	''' <returns>The peaks as color standing, heaviest peak first.</returns>
	Private Shared Function Analyze(Picture As Bitmap, Count As Integer) As List(Of HslColor)
		If Picture Is Nothing Then Throw New ArgumentNullException(NameOf(Picture))
		Dim Colorful As New List(Of Sample)
		Dim Neutral As New List(Of Sample)
		Gather(Picture, Colorful, Neutral)
		Dim Result As New List(Of HslColor)
		' A count under one returns an empty list, though the pixels have already been read.
		If Count < 1 Then Return Result
		If Colorful.Count > 0 Then
			Result = ColorPeaks(Colorful, Count)
		ElseIf Neutral.Count > 0 Then
			Result = NeutralPeaks(Neutral, Count)
		End If
		Return Result
	End Function

	''' <summary>Shrinks a picture and sorts each usable pixel into a color or a neutral list.</summary>
	''' <param name="Picture">The picture to read.</param>
	''' <param name="Colorful">The pixels with a real color needed to vote.</param>
	''' <param name="Neutral">The gray, dark, and near white pixels reserved for a fallback.</param>
	Private Shared Sub Gather(Picture As Bitmap, Colorful As List(Of Sample), Neutral As List(Of Sample))
		' Both sides are held to at least one so an empty picture still gives a nonzero size
		' to divide by. For example, a 4000 by 3000 photo gives a ratio of 120/4000 = 0.03 and
		' is read at 120 by 90. A picture already within 120 keeps a ratio of 1 and is read as
		' it stands.
		Dim Wide As Integer = Math.Max(1, Picture.Width)
		Dim Tall As Integer = Math.Max(1, Picture.Height)
		Dim Ratio As Double = Math.Min(1.0, LongSide / Math.Max(Wide, Tall))
		Dim ReadWide As Integer = Math.Max(1, CInt(Wide * Ratio))
		Dim ReadTall As Integer = Math.Max(1, CInt(Tall * Ratio))
		Dim Shrunk As Bitmap = Nothing
		Dim From As Bitmap = Picture
		Try
			' The picture is copied only when it must shrink. Smaller pictures are read in
			' place, so the caller's bitmap is never redrawn.
			If Ratio < 1.0 Then
				Shrunk = New Bitmap(ReadWide, ReadTall, PixelFormat.Format32bppArgb)
				Using Drawer As Graphics = Graphics.FromImage(Shrunk)
					Drawer.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
					Drawer.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
					Drawer.DrawImage(Picture, New Rectangle(0, 0, ReadWide, ReadTall))
				End Using
				From = Shrunk
			End If
			For Down As Integer = 0 To From.Height - 1
				For Across As Integer = 0 To From.Width - 1
					Dim Found As Color = From.GetPixel(Across, Down)
					' Mostly transparent pixels go into neither list, so a cut-out picture
					' votes only with what shows.
					If Found.A < 128 Then Continue For
					Dim Tone As HslColor = SuperColors.ToHSL(Found)
					Dim One As New Sample With {.Hue = Tone.H, .Saturation = Tone.S, .Lightness = Tone.L}
					If Tone.S < GrayBelow OrElse Tone.L < BlackBelow OrElse Tone.L > WhiteAbove Then
						Neutral.Add(One)
					Else
						Colorful.Add(One)
					End If
				Next
			Next
		Finally
			' Only the shrunk copy is disposed. The caller keeps ownership of the picture
			' passed in.
			If Shrunk IsNot Nothing Then Shrunk.Dispose()
		End Try
	End Sub

	''' <summary>Finds the colors in a list of pixels through their hue bins.</summary>
	''' <param name="Pixels">The colorful pixels to vote.</param>
	''' <param name="Count">The most colors to return.</param>
	''' <returns>The color standing left after the vote.</returns>
	Private Shared Function ColorPeaks(Pixels As List(Of Sample), Count As Integer) As List(Of HslColor)
		Dim Votes As Double() = New Double(Bins - 1) {}
		Dim Total As Double = 0.0
		For Each One As Sample In Pixels
			' The Mod folds a hue of exactly 360 back into bin 0, so the index stays within 0
			' to 71. A hue of 357.4 lands in bin 71. Each vote weighs its saturation, so vivid
			' pixels outweigh dull ones.
			Dim Bin As Integer = CInt(Math.Floor(One.Hue / BinDegrees)) Mod Bins
			Votes(Bin) += One.Saturation
			Total += One.Saturation
		Next
		Dim Smooth As Double() = New Double(Bins - 1) {}
		Dim Weights As Double() = {1.0, 2.0, 3.0, 2.0, 1.0}
		For Bin As Integer = 0 To Bins - 1
			For Offset As Integer = -2 To 2
				' VB Mod keeps the sign of the left side, so -1 Mod 72 is -1, and adding Bins
				' before the second Mod wraps it to 71. Bin 0 therefore draws from bins 70,
				' 71, 0, 1 and 2 with weights 1, 2, 3, 2, 1.
				Smooth(Bin) += Votes(((Bin + Offset) Mod Bins + Bins) Mod Bins) * Weights(Offset + 2)
			Next
		Next
		Dim Crests As New List(Of Integer)
		For Bin As Integer = 0 To Bins - 1
			Dim Before As Double = Smooth((Bin + Bins - 1) Mod Bins)
			Dim After As Double = Smooth((Bin + 1) Mod Bins)
			' A crest must beat its left neighbor and at least tie its right one. Two equal
			' bins side by side give one crest, the lower one. A perfectly even ring gives
			' none.
			If Smooth(Bin) > 0 AndAlso Smooth(Bin) > Before AndAlso Smooth(Bin) >= After Then Crests.Add(Bin)
		Next
		Crests.Sort(Function(A As Integer, B As Integer) As Integer
						Return Smooth(B).CompareTo(Smooth(A))
					End Function)
		Dim Hues As New List(Of Double)
		For Each Bin As Integer In Crests
			If Hues.Count >= Count Then Exit For
			' The hue is taken at the bin center, so bin 12 covers 60 to 65 degrees and stands
			' at 62.5.
			Dim Hue As Double = Bin * CDbl(BinDegrees) + BinDegrees / 2.0
			' The kernel weights sum to 9, so smoothed values run nine times the raw votes.
			' The factor keeps the 2% share on the same scale. With 500 total saturation,
			' later crests under 90 are cut. The first hue is always kept, and crests are
			' sorted strongest first, so everything after a runt is weaker too.
			Dim Runt As Boolean = Hues.Count > 0 AndAlso Smooth(Bin) < Total * WeakShare * 9.0
			If Runt Then Exit For
			' A crest within 25 degrees of a hue already kept is skipped. It does not use up a
			' place in Count.
			If Not Hues.Any(Function(Other As Double) As Boolean
								Return Apart(Other, Hue) < MinimumApart
							End Function) Then Hues.Add(Hue)
		Next
		' No crest at all, as in an even ring, falls back to the hue of the most saturated
		' pixel. Colorful is never empty here, so First has a pixel to take.
		If Hues.Count = 0 Then Hues.Add(Pixels.OrderByDescending(Function(One As Sample) One.Saturation).First().Hue)
		Dim Groups As New List(Of List(Of Sample))
		For Each Hue As Double In Hues
			Groups.Add(New List(Of Sample))
		Next
		For Each One As Sample In Pixels
			Dim Found As Integer = -1
			' A pixel joins only a hue within 2.5 degrees, about its own bin. Pixels farther
			' from every kept hue shape no color. On an exact tie the earlier, stronger hue
			' wins.
			Dim FoundApart As Double = (BinDegrees / 2.0) + 0.0001
			For Tone As Integer = 0 To Hues.Count - 1
				Dim Current As Double = Apart(Hues(Tone), One.Hue)
				If Current < FoundApart Then
					FoundApart = Current
					Found = Tone
				End If
			Next
			If Found >= 0 Then Groups(Found).Add(One)
		Next
		Dim Result As New List(Of HslColor)
		For Tone As Integer = 0 To Hues.Count - 1
			' A hue that drew no pixel is dropped, so fewer than Count colors can come back.
			If Groups(Tone).Count = 0 Then Continue For
			Result.Add(Summarize(Groups(Tone)))
		Next
		' Weight is measured around the averaged hue, not the bin center, so this final order
		' can differ from the crest order.
		Result.Sort(Function(A As HslColor, B As HslColor) As Integer
						Return Weight(B, Pixels).CompareTo(Weight(A, Pixels))
					End Function)
		Return Result
	End Function

	''' <summary>The total saturation a pixel list weighs under one peak.</summary>
	''' <param name="Peak">The peak in color standing.</param>
	''' <param name="Pixels">The pixels voting in the same hue bins.</param>
	''' <returns>The weight the peak carries in the vote.</returns>
	Private Shared Function Weight(Peak As HslColor, Pixels As List(Of Sample)) As Double
		Dim Total As Double = 0.0
		For Each One As Sample In Pixels
			If Apart(Peak.H, One.Hue) <= (BinDegrees / 2.0) Then Total += One.Saturation
		Next
		Return Total
	End Function

	''' <summary>Sums a hue group through its circular mean.</summary>
	''' <param name="Pixels">The pixels voting for one peak.</param>
	''' <returns>One tone standing for the whole group.</returns>
	Private Shared Function Summarize(Pixels As List(Of Sample)) As HslColor
		Dim Across As Double = 0.0
		Dim Down As Double = 0.0
		For Each One As Sample In Pixels
			' Hues are added as vectors weighted by saturation so the seam averages correctly.
			' A hue of 350 and one of 10 meet at 0, not 180.
			Across += Math.Cos(One.Hue * Math.PI / 180.0) * One.Saturation
			Down += Math.Sin(One.Hue * Math.PI / 180.0) * One.Saturation
		Next
		' Atan2 returns -180 to 180, so a group near red can come out negative. For example,
		' 350 and 355 give about -7.5. Apart reads negative hues the same as their positive
		' turn.
		Dim Hue As Double = Math.Atan2(Down, Across) * 180.0 / Math.PI
		Return New HslColor(Hue, Median(Pixels.Select(Function(One As Sample) One.Saturation)), Median(Pixels.Select(Function(One As Sample) One.Lightness)))
	End Function

	''' <summary>Pulls gray steps out of a monochrome picture.</summary>
	''' <param name="Pixels">The neutral pixels to spread the fallback from.</param>
	''' <param name="Count">The most colors to return.</param>
	''' <returns>Gray steps from equal slices of the pixels by lightness, those nearest middle gray first.</returns>
	Private Shared Function NeutralPeaks(Pixels As List(Of Sample), Count As Integer) As List(Of HslColor)
		Dim Ordered As List(Of Sample) = Pixels.OrderBy(Function(One As Sample) One.Lightness).ToList()
		' At most four gray steps are made, never more than Count or the pixel count, and
		' always at least one.
		Dim Chosen As Integer = Math.Max(1, Math.Min(Math.Min(4, Count), Ordered.Count))
		Dim Slices As New List(Of List(Of Sample))
		For Slice As Integer = 0 To Chosen - 1
			' Integer division spreads the remainder across slices. For example, 10 pixels in
			' 4 slices gives 0-2, 2-5, 5-7 and 7-10, sizes 2, 3, 2, 3.
			Dim From As Integer = Slice * Ordered.Count \ Chosen
			Dim Til As Integer = (Slice + 1) * Ordered.Count \ Chosen
			If Til > From Then Slices.Add(Ordered.GetRange(From, Til - From))
		Next
		Dim Result As New List(Of HslColor)
		' Steps are ranked by how close their median sits to 0.5. Saturation is ignored, and
		' every result has hue 0 and saturation 0.
		For Each Steps As List(Of Sample) In Slices.OrderBy(Function(G As List(Of Sample)) Math.Abs(Median(G.Select(Function(S As Sample) S.Lightness)) - 0.5))
			Result.Add(New HslColor(0.0, 0.0, Median(Steps.Select(Function(S As Sample) S.Lightness))))
		Next
		Return Result
	End Function

	''' <summary>The middle of a group of numbers.</summary>
	''' <param name="Values">The numbers to midpoint.</param>
	''' <returns>The middle number, unmoved by an outlier that would pull the mean.</returns>
	Private Shared Function Median(Values As IEnumerable(Of Double)) As Double
		Dim Sorted As List(Of Double) = Values.OrderBy(Function(V As Double) V).ToList()
		If Sorted.Count = 0 Then Return 0.0
		' An even count takes the upper middle: 0.2, 0.4, 0.6, 0.8 gives 0.6. An empty list
		' gives 0.
		Return Sorted(Sorted.Count \ 2)
	End Function

	''' <summary>The separation of two hues on the circle, in degrees.</summary>
	''' <param name="A">The first hue, in degrees.</param>
	''' <param name="B">The second hue, in degrees.</param>
	''' <returns>The least distance across the hue seam.</returns>
	Private Shared Function Apart(A As Double, B As Double) As Double
		' Apart(350, 10) is 340 folded to 20. Apart(-7.5, 355) is 362.5 Mod 360, which is 2.5.
		Dim Gap As Double = Math.Abs(A - B) Mod 360.0
		Return If(Gap > 180.0, 360.0 - Gap, Gap)
	End Function
End Class
