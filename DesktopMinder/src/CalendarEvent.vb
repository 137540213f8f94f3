''' <summary>One event as the UI's cache holds it. Neutral representation shared by
''' every calendar and every provider. Period convention: <see cref="Start"/> inclusive,
''' <see cref="Finish"/> exclusive (an all-day event on two days has Finish at
''' midnight of the third). The small enum-like fields (Response, Page, ...) are ""
''' when unset.</summary>
Public NotInheritable Class CalendarEvent

	Public Property Id As String = ""

	Public Property CalendarId As String = ""

	Public Property Title As String = ""

	Public Property Place As String = ""

	Public Property Notes As String = ""

	Public Property Start As Date

	Public Property Finish As Date

	Public Property AllDay As Boolean = False

	''' <summary>"", "yes", "maybe" or "no".</summary>
	Public Property Response As String = ""

	Public Property IsFree As Boolean = False

	Public Property IsTentative As Boolean = False

	''' <summary><c>Screen</c> or <c>Computer</c>; "" for none.</summary>
	Public Property Page As String = ""

	Public Property JoinAddress As String = ""

	''' <summary>"", <c>"busy"</c> (meeting) or <c>"block"</c>.</summary>
	Public Property Kind As String = ""

	''' <summary>Last calendar day the event occupies.</summary>
	Public ReadOnly Property LastDay As Date
		Get
			' Finish is exclusive, so step back one tick before taking the day: Start Mon 00:00
			' and Finish Wed 00:00 give Tue. A zero-length or reversed span occupies only Start's
			' day.
			Dim Last As Date = If(Finish <= Start, Start, Finish.AddTicks(-1))
			Return Last.Date
		End Get
	End Property

	''' <summary>True when Which falls on a day the event occupies.</summary>
	Public Function Occupies(Which As Date) As Boolean
		' Compares calendar days only, so any time of day on the first or last day counts.
		Return Which.Date >= Start.Date AndAlso Which.Date <= LastDay
	End Function

	''' <summary>True when Other carries the same content: the comparison a refresh
	''' uses to skip calendars whose rows did not change.</summary>
	Public Function SameAs(Other As CalendarEvent) As Boolean
		If Other Is Nothing Then Return False
		' Date equality compares ticks only, so values that differ just in DateTimeKind count as
		' the same.
		Return Id = Other.Id AndAlso Title = Other.Title AndAlso Place = Other.Place AndAlso Notes = Other.Notes AndAlso
			Start = Other.Start AndAlso Finish = Other.Finish AndAlso AllDay = Other.AllDay AndAlso Response = Other.Response AndAlso
			IsFree = Other.IsFree AndAlso IsTentative = Other.IsTentative AndAlso Page = Other.Page AndAlso
			JoinAddress = Other.JoinAddress AndAlso Kind = Other.Kind
	End Function

	Public Function Copy() As CalendarEvent
		' A shallow clone suffices, since all properties are Strings, Dates or Booleans.
		Return DirectCast(Me.MemberwiseClone(), CalendarEvent)
	End Function


End Class
