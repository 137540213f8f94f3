''' <summary>
''' The speed, taken time after time, that the downloads are moving at: the
''' moment of taking and the speed down and the speed up, at that moment, set
''' down one after another as the moments pass, in a ring of a fixed size that
''' lets the oldest go once it is full.
''' </summary>
Public NotInheritable Class SpeedSeries

	''' <summary>How many moments are kept.</summary>
	Public Const Capacity As Integer = 10920

	''' <summary>The start of the day that the moments are counted from.</summary>
	Private Shared ReadOnly OriginAt As Date = Date.Today

	''' <summary>A moment, as the seconds passed, with the speed down and up at it.</summary>
	Public Structure Sample
		Public Seconds As Double
		Public Down As Double
		Public Up As Double
	End Structure

	''' <summary>The moment is as the many seconds passed since the day began.</summary>
	Public Shared Function SecondsAt(At As Date) As Double
		' A time in UTC is turned to local first, so it is counted against the local start of the
		' day.
		Return ((If(At.Kind = DateTimeKind.Utc, At.ToLocalTime(), At)) - OriginAt).TotalSeconds
	End Function

	Private ReadOnly Ring(Capacity - 1) As Sample
	Private ReadOnly Gate As New Object()
	Private First As Integer = 0
	Private Held As Integer = 0

	''' <summary>How many moments are kept now.</summary>
	Public ReadOnly Property Count As Integer
		Get
			SyncLock Gate
				Return Held
			End SyncLock
		End Get
	End Property

	''' <summary>Set another moment down, unless it is not later than the newest one kept.</summary>
	Public Sub Add(At As Date, Down As Double, Up As Double)
		Dim moment = SecondsAt(At)
		SyncLock Gate
			' Moments must come later and later: the ring is kept in order of time, which Lowest
			' searches by halves. A moment equal to or before the newest is dropped.
			If Held > 0 AndAlso moment <= Ring((First + Held - 1) Mod Capacity).Seconds Then Exit Sub
			Dim one As Sample
			one.Seconds = moment
			' A speed below zero is kept as zero.
			one.Down = Math.Max(0, Down)
			one.Up = Math.Max(0, Up)
			If Held < Capacity Then
				Ring((First + Held) Mod Capacity) = one
				Held += 1
			Else
				' Full: the oldest is written over, and the start moves on by one.
				Ring(First) = one
				First = (First + 1) Mod Capacity
			End If
		End SyncLock
	End Sub

	''' <summary>Lose whatever has been set down.</summary>
	Public Sub Clear()
		SyncLock Gate
			' The samples are left in the ring; with Held at zero none of them is read again.
			First = 0
			Held = 0
		End SyncLock
	End Sub

	''' <summary>The oldest that is kept, or nothing when it is none.</summary>
	Public Function Oldest() As Sample?
		SyncLock Gate
			If Held = 0 Then Return Nothing
			Return Ring(First)
		End SyncLock
	End Function

	''' <summary>The newest that is kept, or nothing when it is none.</summary>
	Public Function Newest() As Sample?
		SyncLock Gate
			If Held = 0 Then Return Nothing
			Return Ring((First + Held - 1) Mod Capacity)
		End SyncLock
	End Function

	''' <summary>All that is kept, the oldest first.</summary>
	Public Function All() As Sample()
		Return Between(Double.MinValue, Double.MaxValue)
	End Function

	''' <summary>What is kept between the two moments that are asked for, the oldest first.</summary>
	Public Function Between(FromSeconds As Double, ToSeconds As Double) As Sample()
		SyncLock Gate
			If Held = 0 Then Return Array.Empty(Of Sample)()
			Dim lowest = Me.Lowest(FromSeconds)
			Dim list As New List(Of Sample)()
			For some = lowest To Held - 1
				Dim one = Ring((First + some) Mod Capacity)
				If one.Seconds > ToSeconds Then Exit For
				list.Add(one)
			Next
			Return list.ToArray()
		End SyncLock
	End Function

	''' <summary>The lowest moment that is not before the time that is asked for.</summary>
	Private Function Lowest(Seconds As Double) As Integer
		' Has to be called inside Gate. It gives Held when every moment is earlier than the time
		' asked for.
		Dim low = 0, high = Held

		While low < high
			Dim mid = (low + high) \ 2
			If Ring((First + mid) Mod Capacity).Seconds < Seconds Then
				low = mid + 1
			Else
				high = mid
			End If
		End While

		Return low
	End Function

	''' <summary>The one moment that is the closest to the time that is asked for, and no more than the reach that is asked for away, or nothing when there is no moment that close.</summary>
	Public Function Nearest(Seconds As Double, Reach As Double) As Sample?
		SyncLock Gate
			If Held = 0 Then Return Nothing
			Dim one As Sample? = Nothing
			Dim far As Double = Double.MaxValue
			' Only the moment just before and the one at or after can be the closest. With moments
			' at 10 and 12 and 11.4 asked for, it gives 12; on a tie the earlier one wins.
			For some = Math.Max(0, Lowest(Seconds) - 1) To Math.Min(Held - 1, Lowest(Seconds))
				Dim found = Ring((First + some) Mod Capacity)
				Dim gap = Math.Abs(found.Seconds - Seconds)
				If gap < far Then
					far = gap
					one = found
				End If
			Next
			If far > Reach Then Return Nothing
			Return one
		End SyncLock
	End Function

End Class
