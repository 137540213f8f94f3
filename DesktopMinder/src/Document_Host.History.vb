Imports FenreVel

Partial Public Class Document_Host
    Inherits System.Windows.Forms.Panel

    '''     Steps the reading back in the history, to the reading at Index in the record;
    ''' False when the step cannot be taken.
    Private Async Function BackTo(Index As Integer, Where As String) As Task(Of Boolean)
        ' Refuses a second step while one is awaited, so two steps never cut the same record at
        ' once; Finally clears the flag even when the step fails.
        If Travelling Then Return False
        Travelling = True
        Try
            Return Await BackToPlace(Index, Where)
        Finally
            Travelling = False
        End Try
    End Function

    Private Async Function BackToPlace(Index As Integer, Where As String) As Task(Of Boolean)
        Dim Restore As List(Of String) = Nothing
        Try
            '         The back record may have gained or lost entries since the back control was laid
            ' out, that is index for index valid or built too late to match the position the click
            ' arrived on; rather than act on a stale index, find the step by the place itself, the
            ' latest of its record (Where); one whose entry is gone from the record is not the
            ' place being shown, so of it nothing is said and the back is refused.
            If Index >= Trail.Count OrElse Not String.Equals(Trail(Index), Where, StringComparison.OrdinalIgnoreCase) Then _
                Index = Trail.FindLastIndex(Function(Entry As String) String.Equals(Entry, Where, StringComparison.OrdinalIgnoreCase))
            If Index < 0 Then Return False
            '         A place of a type fallen from the registry since the mark showed it is spoken to
            ' by neither the back nor any other place, a stale entry the record drops on the spot;
            ' of it nothing is said and the back is refused.
            If Not Showable(Where) Then
                Trail.RemoveAt(Index)
                Refit()
                Return False
            End If
            Dim Longer = Trail.GetRange(Index + 1, Trail.Count - Index - 1)
            ' Taken before Attempt, which may change Current and the title.
            Dim Ahead As String = If(Current Is Nothing, "", Current.Whereabouts)
            Dim AheadTitle = Strip.Title
            Trail.RemoveRange(Index, Trail.Count - Index)
            Restore = Longer
            Dim Result = Await Attempt(ItemFor(Where), True, Where)
            Restore = Nothing
            Select Case Result
                Case Outcome.Arrived
                    If Ahead <> "" Then
                        Onward.Add(Ahead)
                        Noted(Ahead, AheadTitle)
                    End If
                    ' Pushed in reverse so the entry just after the target lands last in Onward
                    ' and is the first step forward. With Trail A,B,C,D showing E, going back to B
                    ' leaves Trail as A, and Onward gains E, D, C.
                    For K = Longer.Count - 1 To 0 Step -1
                        Onward.Add(Longer(K))
                    Next K
                    Refit()
                    Return True
                Case Outcome.Elsewhere
                    '         Elsewhere, rather than back, the back entry is put on the back of the
                    ' record again.
                    Trail.Add(Where)
                    Trail.AddRange(Longer)
                    Refit()
                    Return True
                Case Outcome.Refused
                    '         Refused, the back of the record is as it was before the coming off, the
                    ' entry put back.
                    Trail.Add(Where)
                    Trail.AddRange(Longer)
                ' Overtaken puts nothing back, so the target and the entries after it stay off the
                ' back record.
                Case Outcome.Overtaken
                Case Else
                    Trail.AddRange(Longer)
                    ' Otherwise the later entries come back but the target does not, and the place
                    ' left is kept as a back step only when nothing is now showing.
                    If Current Is Nothing AndAlso Ahead <> "" Then _
                        Trail.Add(Ahead)

            End Select
        Catch Ex As Exception
            If Restore IsNot Nothing Then
                Trail.Add(Where)
                Trail.AddRange(Restore)
            End If
        End Try
        Refit()
        ' Any exception ends here, swallowed, with the record refitted and False returned.
        Return False
    End Function

    '''     Steps the reading forward again, to the reading at Index in the record;
    ''' False when the step cannot be taken.
    Private Async Function AheadTo(Index As Integer, Where As String) As Task(Of Boolean)
        If Travelling Then Return False
        Travelling = True
        Try
            Return Await AheadToPlace(Index, Where)
        Finally
            Travelling = False
        End Try
    End Function

    Private Async Function AheadToPlace(Index As Integer, Where As String) As Task(Of Boolean)
        Dim Restore As List(Of String) = Nothing
        Try
            '         The same tolerance the going back has, an index at which the place named is no
            ' more, the record then searched by the place, the latest step forward of it; one
            ' gone from the record is not the place travelling, so of it nothing is said and
            ' the passage refused.
            If Index >= Onward.Count OrElse Not String.Equals(Onward(Index), Where, StringComparison.OrdinalIgnoreCase) Then _
                Index = Onward.FindLastIndex(Function(Entry As String) String.Equals(Entry, Where, StringComparison.OrdinalIgnoreCase))
            If Index < 0 Then Return False
            '         The going again onward now having no place to speak to, whether fallen away or
            ' of a type the registry no longer speaks of, the waypoint entry is not acted on
            ' at all, the place dropped off the record, and the going is not.
            If Not Showable(Where) Then
                Onward.RemoveAt(Index)
                Refit()
                Return False
            End If
            Dim Longer = Onward.GetRange(Index + 1, Onward.Count - Index - 1)
            Onward.RemoveRange(Index, Onward.Count - Index)
            Restore = Longer
            Dim Result = Await Attempt(ItemFor(Where), False, Where)
            Restore = Nothing
            Select Case Result
                Case Outcome.Arrived
                    '         Arrived, the steps passed over are put on the back of the record, and
                    ' the oldest entries beyond what is remembered are gone.
                    For K = Longer.Count - 1 To 0 Step -1
                        Trail.Add(Longer(K))
                    Next K
                    ' Only an arrival forward trims the back record, dropping the oldest entries
                    ' at the front until Remembered is met.
                    Do While Trail.Count > Remembered
                        Trail.RemoveAt(0)
                    Loop
                    Refit()
                    Return True
                Case Outcome.Elsewhere
                    Onward.Add(Where)
                    Onward.AddRange(Longer)
                    Refit()
                    Return True
                Case Outcome.Refused
                    '         Refused, the going forward is left as it was.
                    Onward.Add(Where)
                    Onward.AddRange(Longer)
                Case Outcome.Overtaken
                Case Else
                    Onward.AddRange(Longer)
            End Select
        Catch Ex As Exception
            If Restore IsNot Nothing Then
                Onward.Add(Where)
                Onward.AddRange(Restore)
            End If
        End Try
        Refit()
        Return False
    End Function

    '''     Shows the given item through the document best fit for its kind; a Type given
    ''' asks for a document of that type made new, Exact for the parked one to take up.
    '''     False is given back if nothing good is found for the item.
    Public Async Function OpenDocument(Item As FileItem,
                                        Optional As_ As Type = Nothing,
                                        Optional Exact As Document_Base = Nothing) As Task(Of Boolean)
        If Item Is Nothing Then Return False

        Dim NowMade = As_ IsNot Nothing
        Dim Parkable = Not NowMade AndAlso ((Exact IsNot Nothing AndAlso Parked.Contains(Exact)) OrElse Has(Item))
        ' Refuses before saving or touching any record when no new, parked or registered owner can
        ' show the item.
        If Not NowMade AndAlso Not Parkable AndAlso Document_Type_Registry.OwnerFor(Item) Is Nothing Then Return False

        '         The place showing is saved first, or not let go.
        If Current IsNot Nothing Then
            ' A save that fails keeps the present document and every record unchanged.
            If Not SaveIfDirty() Then Return False
        End If
        Using Marking As Held = HoldingStill()
            '         The forward record is cleared when the going is neither back nor forward.
            Listing(Item)
            Retire(False)
            ' Only a fresh open clears the forward record; back and forward steps keep it.
            If Not Retreating AndAlso Not Advancing Then
                Onward.Clear()
                PruneStore()
            End If
            '         A parked one is taken up again; if there be none, a new is Made.
            Dim Hung As Document_Base = Nothing
            If Not NowMade Then
                ' Remove gives False when Exact is not parked, and then any parked fit for the
                ' item is looked for.
                If Exact IsNot Nothing AndAlso Parked.Remove(Exact) Then
                    ' The taken-up document leaves Parked, so its vanishing must no longer reach
                    ' the parked handler.
                    RemoveHandler Exact.Vanished, AddressOf OnParkedVanished
                    Hung = Exact
                Else
                    Hung = Unparked(Item)
                End If
            End If
            ' From here Parkable holds only for a document taken out of Parked, not for one made
            ' new.
            Parkable = (Hung IsNot Nothing)
            If Hung Is Nothing Then Hung = If(NowMade, Built(As_), Document_Type_Registry.CreateFor(Item))
            ' By here Listing and Retire have already run, and the Using still releases the hold
            ' on this return.
            If Hung Is Nothing Then Return False
            Return Await Present(Hung, Item, Parkable, Marking)
        End Using
    End Function

End Class
