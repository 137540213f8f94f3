Imports System.Collections.Generic
Imports System.Linq

' One event laid onto the grid: the row and column of its start, how many
' cells it spans, and the lane it rides on.
Public NotInheritable Class CalendarSegment
    Public Property Entry As CalendarEvent
    Public Property Row As Integer
    Public Property Col As Integer
    ''' <summary>
    ''' Col runs from 0 to 6, Span is at least 1, and Col + Span never passes 7.
    ''' </summary>
    Public Property Span As Integer
    Public Property Lane As Integer
    ''' <summary>
    ''' FromBefore and IntoNext mark a segment cut at the week's first or last cell because the
    ''' event runs on beyond it.
    ''' </summary>
    Public Property FromBefore As Boolean
    Public Property IntoNext As Boolean
End Class

' The result of laying a set of events onto the grid. A hidden count per
' cell covers any lane too crowded to draw, so a busy day says how many
' more there are.
Public NotInheritable Class CalendarPlaced
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' VB bounds are inclusive, so this is 6 rows by 7 columns.
    ''' </summary>
    Private ReadOnly Hidden(5, 6) As Integer

    Public ReadOnly Property Segments As New List(Of CalendarSegment)()

    Friend Sub Hide(Row As Integer, Col As Integer)
        Hidden(Row, Col) += 1
    End Sub

    ' The number of events crowded out of a cell too busy to draw them
    ' all.
    Public Function More(Row As Integer, Col As Integer) As Integer
        ' A cell off the grid reads as 0 rather than throwing.
        If Row < 0 OrElse Row >= CalendarLayout.Rows OrElse Col < 0 OrElse Col > 6 Then Return 0
        Return Hidden(Row, Col)
    End Function

    Public ReadOnly Property HasMore As Boolean
        Get
            For Row As Integer = 0 To 5
                For Col As Integer = 0 To 6
                    If Hidden(Row, Col) > 0 Then Return True
                Next
            Next
            Return False
        End Get
    End Property
End Class

' Turns day events into the month's six rows, each event cut into one
' segment per week it crosses, stacked into lanes.
Public NotInheritable Class CalendarLayout

    Private Sub New()
    End Sub

    Public Const Rows As Integer = 6

    ' The first cell on the grid: the day at or before the month's first
    ' day on which the calendar's weeks begin.
    Public Shared Function FirstCell(Month As Date, FirstDay As DayOfWeek) As Date
        Dim First As New Date(Month.Year, Month.Month, 1)
        ' The + 7 keeps the difference from going negative. For example, a Sunday first (0)
        ' with weeks from Monday (1) gives 6, six days back.
        Dim Offset As Integer = (CInt(First.DayOfWeek) - CInt(FirstDay) + 7) Mod 7
        Return First.AddDays(-Offset)
    End Function

    ' Lays Events onto the six rows beginning at First; Lanes is the most
    ' that a week shows by stacking before the rest fall to the per-day
    ' hidden count.
    Public Shared Function Place(Events As IEnumerable(Of CalendarEvent),
                                  First As Date, Lanes As Integer) As CalendarPlaced
        Dim Result As New CalendarPlaced()
        ' Empty slots are skipped.
        Dim List As List(Of CalendarEvent) = Events.Where(Function(E As CalendarEvent) E IsNot Nothing).ToList()
        For Row As Integer = 0 To Rows - 1
            ' Dropping the time of day makes every comparison whole-day.
            Dim FirstOfWeek As Date = First.Date.AddDays(Row * 7)
            Dim LastOfWeek As Date = FirstOfWeek.AddDays(6)
            Dim Inside As New List(Of CalendarSegment)()
            For Each Entry As CalendarEvent In List
                Dim StartDay As Date = Entry.Start.Date
                Dim LastDay As Date = Entry.LastDay
                If LastDay < FirstOfWeek OrElse StartDay > LastOfWeek Then Continue For
                Dim Showing As Date = If(StartDay > FirstOfWeek, StartDay, FirstOfWeek)
                ' For example, an event from the 3rd to the 12th in the week of the 7th to the
                ' 13th gives Col 0, Span 6 and FromBefore.
                Dim FoldedAt As Date = If(LastDay < LastOfWeek, LastDay, LastOfWeek)
                Inside.Add(New CalendarSegment() With {
                    .Entry = Entry, .Row = Row, .Col = (Showing - FirstOfWeek).Days,
                    .Span = (FoldedAt - Showing).Days + 1,
                    .FromBefore = StartDay < FirstOfWeek, .IntoNext = LastDay > LastOfWeek})
            Next
            ' All-day and multi-day events come ahead of timed events of a
            ' single day; then by start, the longest first, by title and id.
            Dim Sorted As List(Of CalendarSegment) = Inside.OrderBy(Function(S As CalendarSegment) If(Not S.Entry.AllDay AndAlso S.Entry.LastDay <= S.Entry.Start.Date, 1, 0)).ThenBy(Function(S As CalendarSegment) S.Entry.Start).
                ThenByDescending(Function(S As CalendarSegment) S.Entry.Finish - S.Entry.Start).
                ThenBy(Function(S As CalendarSegment) S.Entry.Title, StringComparer.Ordinal).
                ThenBy(Function(S As CalendarSegment) S.Entry.Id, StringComparer.Ordinal).ToList()
            ' Stack by lane: the first lane free over the whole span.
            Dim Lanes_ As New List(Of Boolean())
            ' Lanes start empty for each week, so the stacking of one row never affects
            ' another.
            For Each Segment As CalendarSegment In Sorted
                Dim Chosen As Integer = 0
                While True
                    ' A newly added lane is empty, so the search always ends.
                    While Lanes_.Count <= Chosen
                        Lanes_.Add(New Boolean(6) {})
                    End While
                    Dim Free As Boolean = True
                    For Day As Integer = Segment.Col To Segment.Col + Segment.Span - 1
                        If Lanes_(Chosen)(Day) Then Free = False : Exit For
                    Next
                    If Free Then Exit While
                    Chosen += 1
                End While
                For Day As Integer = Segment.Col To Segment.Col + Segment.Span - 1
                    ' The lane is marked before the limit test, so a hidden segment still
                    ' holds its lane against later ones.
                    Lanes_(Chosen)(Day) = True
                Next
                Segment.Lane = Chosen
                ' Lanes counts from 0, so Lanes = 3 shows lanes 0 to 2, and Lanes of 0 or less
                ' hides everything.
                If Chosen < Lanes Then
                    Result.Segments.Add(Segment)
                Else
                    For Day As Integer = Segment.Col To Segment.Col + Segment.Span - 1
                        ' A hidden segment counts once on every day it covers, so each of
                        ' those cells reports it.
                        Result.Hide(Row, Day)
                    Next
                End If
            Next
        Next
        Return Result
    End Function

End Class
