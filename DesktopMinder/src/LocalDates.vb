''' <summary>
''' Formats a moment in the current culture for each place it is shown: short date and time for
''' lists, long date with short time for messages, the time alone for the clock, and
''' FenreVel.AboutBox.Dated plus the short time for facts.
''' </summary>
Public NotInheritable Class LocalDates


	Private Sub New()
	End Sub

	Public Shared Function ForList(Moment As Date) As String
		Return Moment.ToString("g", Globalization.CultureInfo.CurrentCulture)
	End Function

	Public Shared Function ForFacts(Moment As Date) As String
		Return FenreVel.AboutBox.Dated(Moment) & ", " & Moment.ToString("t", Globalization.CultureInfo.CurrentCulture)
	End Function

	Public Shared Function ForMessage(Moment As Date) As String
		Return Moment.ToString("f", Globalization.CultureInfo.CurrentCulture)
	End Function

	Public Shared Function ForClock(Moment As Date) As String
		Return Moment.ToString("t", Globalization.CultureInfo.CurrentCulture)
	End Function

End Class
