''' <summary>One calendar a session knows about: a local DesktopMinder calendar when
''' Engine is empty, or a mounted external one when Engine names the provider (and
''' ExternalId the match key).</summary>
Public NotInheritable Class CalendarInfo

	''' <summary>Our own id. Local: the file name without extension.
	''' External: <c>"engine:external-id"</c>.</summary>
	Public Property Id As String = ""

	Public Property Name As String = ""

	Public Property Background As Color = Color.SteelBlue

	Public Property Foreground As Color = Color.White

	''' <summary>Hidden calendars stay known but their events are not shown.</summary>
	Public Property Shown As Boolean = True

	''' <summary>Provider engine name; "" for our own calendars.</summary>
	Public Property Engine As String = ""

	''' <summary>The provider's own identifier, unique per Engine.</summary>
	Public Property ExternalId As String = ""

	Public Property IsPrimary As Boolean = False

	''' <summary>IANA zone name when the provider pins one ("" defers to the default).</summary>
	Public Property ZoneName As String = ""

	Public ReadOnly Property IsLocal As Boolean
		Get
			' VB's string = treats Nothing as equal to "", so a calendar whose Engine was set to
			' Nothing still counts as local.
			Return Engine = ""
		End Get
	End Property

	Public Function Copy() As CalendarInfo
		' A shallow clone is enough here: every property is a String, Color or Boolean, so the
		' copy shares nothing mutable with this one.
		Return DirectCast(Me.MemberwiseClone(), CalendarInfo)
	End Function


End Class
