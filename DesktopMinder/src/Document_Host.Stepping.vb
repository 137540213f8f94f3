Option Strict On
Option Explicit On
Option Infer Off

Partial Public Class Document_Host : Inherits Panel : Implements IHelpTopic

    ''' <summary>
    ''' Moves back to the previous place, unless a move is already under way. Returns true when a page
    ''' was brought back, false otherwise.
    ''' </summary>
    Public Async Function BackDocument() As Task(Of Boolean)

        ' Set before the first await, so a call made during the move returns false. It is cleared
        ' in Finally, so an exception does not block later moves.
        If Travelling Then Return False
        Travelling = True
        Try
            Return Await BackToPrevious()
        Finally
            Travelling = False
        End Try

    End Function

    ''' <summary>
    ''' Takes entries from the back trail until one opens. Returns true when brought back (in place,
    ''' stored, or opened afresh), false when nothing behind holds.
    ''' </summary>
    Private Async Function BackToPrevious() As Task(Of Boolean)

        Try
            ' Taken before any attempt, because a successful open replaces Current and the title.
            Dim Page As String = If(Current Is Nothing, "", Current.Whereabouts)
            Dim Titled As String = Strip.Title

            Dim Where As String
            Do While Trail.Count > 0
                Where = Trail(Trail.Count - 1)
                Trail.RemoveAt(Trail.Count - 1)
                If Not Showable(Where) Then Continue Do
                Dim Result As Outcome = Await Attempt(ItemFor(Where), True, Where)
                ' Failed has no case, so that entry is dropped and the loop tries the next older
                ' one.
                Select Case Result
                    Case Outcome.Arrived
                        If Page <> "" Then
                            Onward.Add(Page)
                            Noted(Page, Titled)
                        End If
                        Refit()
                        Return True
                    Case Outcome.Elsewhere
                        ' A page came up, but not this one, so the entry goes back on the trail
                        ' and can still be reached.
                        Trail.Add(Where)
                        Refit()
                        Return True
                    Case Outcome.Refused
                        ' On a refusal the entry is kept and no older entries are tried.
                        Trail.Add(Where)
                        Exit Do
                    Case Outcome.Overtaken
                        ' Overtaken drops the entry and stops without restoring it.
                        Exit Do
                End Select
            Loop

            ' If the page closed during the attempts and nothing arrived, it is kept ahead so it
            ' can be reached again, but never added twice.
            If Current Is Nothing AndAlso Page <> "" AndAlso Not Onward.Contains(Page, StringComparer.OrdinalIgnoreCase) Then
                Onward.Add(Page)
                Noted(Page, Titled)
            End If
        Catch
        End Try

        Refit()
        Return False

    End Function

    ''' <summary>
    ''' Opens an item for a step back or ahead: a stored page, a page parked at the address, or the item
    ''' opened afresh. The result tells whether it arrived, whether another move took over meanwhile, or
    ''' whether it was refused or failed.
    ''' </summary>
    Private Async Function Attempt(Wanted As FileItem, Backward As Boolean, Optional Where As String = "") As Task(Of Outcome)

        ' Answered holds the count before the open starts and Decided the count once it is under
        ' way. Comparing both after the await tells a refusal, an overtaking move and a failure
        ' apart.
        Dim Answered As Integer = Generation
        If Backward Then Retreating = True Else Advancing = True
        Dim Slot As Document_Base
        Dim Staid As Document_Base
        Dim Opened As Boolean
        Dim Pending As Task(Of Boolean)
        Try
            Slot = StoredFor(Wanted)
            Staid = ParkedAt(Where)
            If Slot IsNot Nothing Then
                Pending = OpenButterfly(Slot)
            ElseIf Staid IsNot Nothing Then
                Pending = OpenDocument(Wanted, Nothing, Staid)
            Else
                Pending = If(Opener IsNot Nothing, Opener(Wanted), OpenDocument(Wanted, Nothing, Nothing))
            End If
        Finally
            ' The flags cover only the synchronous start of the open call. They are cleared before
            ' the await, and also when starting it throws.
            Retreating = False
            Advancing = False
        End Try
        Dim Decided As Integer = Generation
        Opened = Await Pending

        If Opened Then
            If Generation = Answered Then Return Outcome.Arrived
            Return Outcome.Elsewhere
        ElseIf Generation <> Decided Then
            Return Outcome.Overtaken
        ElseIf Generation = Answered Then
            Return Outcome.Refused
        Else
            ' The count changed only while the open was starting, which is taken as a failure.
            Return Outcome.Failed
        End If

    End Function

    ''' <summary>
    ''' Moves ahead to the next place, unless a move is already under way. Returns true when a page
    ''' was brought ahead, false otherwise.
    ''' </summary>
    Public Async Function GoAhead() As Task(Of Boolean)

        If Travelling Then Return False
        Travelling = True
        Try
            Return Await GoAheadNow()
        Finally
            Travelling = False
        End Try

    End Function

    ''' <summary>
    ''' Finds a step ahead -- within the current page first, else the next item in the folder when nothing
    ''' lies ahead, else the entries ahead in turn. Returns true when brought ahead, false when nothing
    ''' ahead holds.
    ''' </summary>
    Private Async Function GoAheadNow() As Task(Of Boolean)

        Try
            ' A step inside the current page comes before any change of page.
            If Current IsNot Nothing AndAlso Current.CanGoAhead AndAlso Current.GoAhead() Then
                Refit()
                Return True
            End If

            ' The folder's next item is used only when nothing lies ahead.
            If Onward.Count = 0 AndAlso NextItem() <> "" Then Return Await StepToNextItem()

            Dim Where As String
            Do While Onward.Count > 0
                Where = Onward(Onward.Count - 1)
                Onward.RemoveAt(Onward.Count - 1)
                If Not Showable(Where) Then Continue Do
                Dim Result As Outcome = Await Attempt(ItemFor(Where), False, Where)
                Select Case Result
                    Case Outcome.Arrived
                        Refit()
                        Return True
                    Case Outcome.Elsewhere
                        Onward.Add(Where)
                        Refit()
                        Return True
                    Case Outcome.Refused
                        Onward.Add(Where)
                        Exit Do
                    Case Outcome.Overtaken
                        Exit Do
                End Select
            Loop
        Catch
        End Try

        Refit()
        Return False

    End Function

    ''' <summary>
    ''' Opens the item after the current one. Returns true when it was brought ahead, false when the folder
    ''' holds nothing further or the item did not open.
    ''' </summary>
    Private Async Function StepToNextItem() As Task(Of Boolean)

        Try
            Dim Item As String = NextItem()
            If Item = "" Then Return False
            Stepping = True
            Dim Result As Outcome
            Try
                Result = Await Attempt(ItemFor(Item), False, Item)
            Finally
                Stepping = False
            End Try
            Select Case Result
                ' Here a different page arriving also counts as success.
                Case Outcome.Arrived, Outcome.Elsewhere
                    Refit()
                    Return True
                Case Else
                    Refit()
                    Return False
            End Select
        Catch
        End Try

        Refit()
        Return False

    End Function

End Class
