''' <summary>The way pages are ranked in a layout, shared by the book writers.</summary>
''' <remarks>
''' Every format that pages its content ranks them the one way. A page that sets
''' a positive Order variable is ranked by that number and kept ahead of the pages
''' that set none, and a page that sets a negative one trails behind them. A page
''' that sets none falls in the layouts remaining order.
''' Unplaced pages ignore a requested page order as their remaining order, since
''' a running number cast over them would only chase itself. Ties fall back to
''' the file path, so a set of pages sorts the same way every time and a rebuild
''' does not shuffle their position numbers.
''' </remarks>
Public NotInheritable Class PageOrdering
	''' <summary>The remaining order a layout falls back to when its remaining order would be a page order.</summary>
	Public Const DefaultRemainder As ChildSorts = ChildSorts.ByDate

	''' <summary>Never called, blank objects are wrong</summary>
	Private Sub New()
	End Sub

	''' <summary>Reads a layout order name as the order it names.</summary>
	''' <param name="Text">The text to read, trimmed, matched by its last dotted part and without regard to case.</param>
	''' <param name="Fallback">The order kept when nothing recognizable means anything.</param>
	''' <returns>The order the variable means, or the fallback.</returns>
	Public Shared Function Parse(Text As String, Fallback As ChildSorts) As ChildSorts
		If Text Is Nothing Then Return Fallback
		Dim Pick As String = Text.Trim()
		' Only the text after the last dot counts, so "FenreVel.ChildSorts.ByTitle" reads as
		' ByTitle. A trailing dot leaves nothing and gives the fallback.
		Dim Dot As Integer = Pick.LastIndexOf("."c)
		If Dot >= 0 Then Pick = Pick.Substring(Dot + 1)
		If String.Equals(Pick, "ByFolder", StringComparison.OrdinalIgnoreCase) Then Return ChildSorts.ByFolder
		If String.Equals(Pick, "ByTitle", StringComparison.OrdinalIgnoreCase) Then Return ChildSorts.ByTitle
		If String.Equals(Pick, "ByDate", StringComparison.OrdinalIgnoreCase) Then Return ChildSorts.ByDate
		If String.Equals(Pick, "ByPageOrder", StringComparison.OrdinalIgnoreCase) Then Return ChildSorts.ByPageOrder
		Return Fallback
	End Function

	''' <summary>The earliest known date of a pair, MinValue when neither has one.</summary>
	''' <param name="Occurred">When the thing happened, MinValue when unknown.</param>
	''' <param name="Posted">When the thing shipped, MinValue when unknown.</param>
	''' <returns>The earlier of the two when both are known, the one known when one is not.</returns>
	Public Shared Function Earliest(Occurred As Date, Posted As Date) As Date
		' Date.MinValue stands for unknown, so one known date always wins over an unknown one.
		If Occurred = Date.MinValue Then Return Posted
		If Posted = Date.MinValue Then Return Occurred
		Return If(Occurred < Posted, Occurred, Posted)
	End Function

	''' <summary>Puts a set of pages into their write order.</summary>
	''' <param name="Entries">The pages to order.</param>
	''' <param name="Order">The primary sort key.</param>
	''' <param name="Remainder">The key the pages without an Order variable are sorted by,
	''' ByPageOrder standing for the default remainder.</param>
	''' <param name="Reverse">True to run the order in reverse.</param>
	''' <returns>The pages in write order.</returns>
	Public Shared Function Sorted(Entries As IEnumerable(Of OrderEntry), Order As ChildSorts, Remainder As ChildSorts, Reverse As Boolean) As List(Of OrderEntry)
		Dim Result As New List(Of OrderEntry)
		' A Nothing set gives an empty list, and Nothing entries are dropped before sorting.
		If Entries IsNot Nothing Then
			For Each One As OrderEntry In Entries
				If One IsNot Nothing Then Result.Add(One)
			Next
		End If
		' Every order but ByPageOrder sorts the whole set with one comparer. ByFolder falls
		' through to path order. Reverse flips the whole list.
		If Order <> ChildSorts.ByPageOrder Then
			Result.Sort(Comparer(Order))
			If Reverse Then Result.Reverse()
			Return Result
		End If
		Dim Placed As New List(Of OrderEntry)
		Dim Unplaced As New List(Of OrderEntry)
		Dim Negative As New List(Of OrderEntry)
		For Each Entry As OrderEntry In Result
			' For example, orders 3, 1, 0, -1 and -5 give placed 1 then 3, then the unplaced
			' page, then -1 then -5. The most negative page sits last.
			If Entry.PageOrder > 0 Then
				Placed.Add(Entry)
			ElseIf Entry.PageOrder < 0 Then
				Negative.Add(Entry)
			Else
				Unplaced.Add(Entry)
			End If
		Next
		Placed.Sort(Function(A As OrderEntry, B As OrderEntry) As Integer
						Dim By As Integer = A.PageOrder.CompareTo(B.PageOrder)
						Return If(By = 0, ByPath(A, B), By)
					End Function)
		' Every unplaced page has order 0, so ranking them by page order would only tie.
		' ByDate stands in instead.
		Unplaced.Sort(Comparer(If(Remainder = ChildSorts.ByPageOrder, DefaultRemainder, Remainder)))
		Negative.Sort(Function(A As OrderEntry, B As OrderEntry) As Integer
						  Dim By As Integer = B.PageOrder.CompareTo(A.PageOrder)
						  Return If(By = 0, ByPath(A, B), By)
					  End Function)
		' Reverse flips each group on its own. The groups keep their placed, unplaced,
		' negative sequence.
		If Reverse Then
			Placed.Reverse()
			Unplaced.Reverse()
			Negative.Reverse()
		End If
		Dim Ordered As New List(Of OrderEntry)(Result.Count)
		Ordered.AddRange(Placed)
		Ordered.AddRange(Unplaced)
		Ordered.AddRange(Negative)
		Return Ordered
	End Function

	''' <summary>The fallback tie break, the file path.</summary>
	Private Shared Function ByPath(A As OrderEntry, B As OrderEntry) As Integer
		' Paths that differ only in letter case compare equal here.
		Return String.Compare(A.Path, B.Path, StringComparison.OrdinalIgnoreCase)
	End Function

	''' <summary>Compares two pages by title, falling back to path.</summary>
	Private Shared Function ByTitleThenPath(A As OrderEntry, B As OrderEntry) As Integer
		Dim Result As Integer = String.Compare(A.Title, B.Title, StringComparison.OrdinalIgnoreCase)
		Return If(Result = 0, ByPath(A, B), Result)
	End Function

	''' <summary>Compares two pages by date, falling back to path, a page that brought no date set after one that did.</summary>
	Private Shared Function ByDateThenPath(A As OrderEntry, B As OrderEntry) As Integer
		Dim AHas As Boolean = A.Dated <> Date.MinValue
		Dim BHas As Boolean = B.Dated <> Date.MinValue
		If AHas AndAlso BHas Then
			Dim Result As Integer = A.Dated.CompareTo(B.Dated)
			Return If(Result = 0, ByPath(A, B), Result)
		End If
		' A dated page always comes before an undated one, whatever the dates.
		If AHas Then Return -1
		If BHas Then Return 1
		Return ByPath(A, B)
	End Function

	''' <summary>The comparison a layout order names.</summary>
	Private Shared Function Comparer(Order As ChildSorts) As Comparison(Of OrderEntry)
		Select Case Order
			Case ChildSorts.ByTitle
				Return AddressOf ByTitleThenPath
			Case ChildSorts.ByDate
				Return AddressOf ByDateThenPath
			Case Else
				Return AddressOf ByPath
		End Select
	End Function
End Class
