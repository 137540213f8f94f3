Option Strict On
Option Explicit On

Imports FenreVel

Partial Public Class Desktop_General
    Inherits Desktop_Base


    Public Async Function OpenFresh(ByVal Item As FileItem) As Task(Of Boolean)
        Dim Now = ActiveView
        Dim Opened As Boolean = Await OpenIn(Item, Now)
        ' Edit mode is applied only when the item actually opened, and its view then takes the keys.
        If Opened Then
            Now.UseMode(DocumentMode.Edit)
            Now.CurrentDocument?.Display?.Focus()
        End If
        Return Opened
    End Function

    ''' <summary>Shows a butterfly in the active view of this desktop. Returns true if the butterfly was shown.</summary>
    ''' <param name="Made">The butterfly to show</param>
    Public Async Function OpenButterfly(ByVal Made As Document_Base) As Task(Of Boolean)
        Try
            If Made Is Nothing OrElse Not Made.IsButterfly Then Return False

            'surface this desktop
            If Me.MyDesktops IsNot Nothing AndAlso Me.MyDesktops.SelectedTab IsNot Me Then Me.MyDesktops.SelectedTab = Me

            Dim Now = ActiveView
            Me.LastView = Now
            Dim Shown As Boolean = Await Now.OpenButterfly(Made)
            If Shown Then Remember()
            Return Shown
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Async Sub Regained(ByVal NewPath As String)

        Try
            If Not String.IsNullOrEmpty(NewPath) AndAlso (IO.File.Exists(NewPath) OrElse IO.Directory.Exists(NewPath)) Then
                Await OpenFresh(New FileItem(NewPath))
            End If
        Catch ex As Exception
            'nevermind, user gave up maybe
        Finally

            'give back every view that was lent out
            For Each Host In ViewList.ToList
                ' The loop runs over a copy, so Returned can change ViewList without breaking it.
                ' Finally returns lent views even when opening throws.
                If Host.Lent Then Host.Returned()
            Next
        End Try

    End Sub

    Private Async Sub Activated(ByVal Item As FileItem, ByVal From As Document_Host)

        If Item IsNot Nothing Then Item.Mend()

        'see what time this double click was recorded, before we get busy
        Try
            ' Stopwatch ticks become milliseconds: with a Frequency of 10,000,000, a gap of
            ' 3,000,000 ticks is 300 ms. This is read before any opening starts, so it times only
            ' how long the click took to arrive.
            Dim ElapsedMs As Double = (Stopwatch.GetTimestamp - Document_Website.DoubleClickedAt) * 1000.0 / Stopwatch.Frequency
            ' A zero stamp means no double-click was recorded. Gaps of 20 s or more, or negative
            ' gaps, are stale and are ignored.
            If Document_Website.DoubleClickedAt <> 0 AndAlso ElapsedMs >= 0 AndAlso ElapsedMs < 20000 Then
                Dim TickMs As Double = (Document_Website.ItemMadeAt - Document_Website.DoubleClickedAt) * 1000.0 / Stopwatch.Frequency
                If ElapsedMs >= 250 Then IO.File.AppendAllText(Busy.Log, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  chart double-click reached the desktop in " & CInt(ElapsedMs) & " ms (its item made in " & CInt(TickMs) & " ms)" & Environment.NewLine)
            End If
            ' Clearing the stamp stops a later activation from timing the same click again.
            Document_Website.DoubleClickedAt = 0
        Catch ex As Exception
        End Try

        Dim Opened As Boolean
        Using Busy = New FenreVel.Busy(False)
            Opened = Await OpenIn(Item, From)
        End Using
        If Not Opened AndAlso Item IsNot Nothing Then
            If Not IsWebPage(Item) Then Item.Run(Me)
        End If
    End Sub

    ''' <summary>Shows an Item in a given viewer, taking it over from a view that already has it open. Returns true if the item is shown.</summary>
    ''' <param name="Item">file item holding the full path of a file or folder the minder can understand</param>
    ''' <param name="Into">The view to show the item in</param>
    Private Async Function OpenIn(ByVal Item As FileItem, ByVal Into As Document_Host) As Task(Of Boolean)
        If Item Is Nothing OrElse Not Document_Type_Registry.HasViewerFor(Item) Then Return False
        ' A program is started into a view of its own.
        If Document_Type_Registry.OwnerFor(Item) Is GetType(Document_App) Then Return Await OpenApp(Item)

        Me.Furnish()
        ' Shell items and web pages are never taken over from another view. They are always opened
        ' fresh.
        If Me.MyDesktops IsNot Nothing AndAlso Not Item.IsShellItem AndAlso Not IsWebPage(Item) Then

            'see if the item is already open in a view on any desktop, and if so, bring its view here
            Dim FromDesktop As Desktop_General = Me.MyDesktops.Holding(Item.FullName, Into)
            If FromDesktop IsNot Nothing Then
                Dim DesktopHas As Document_Host = FromDesktop.ViewGiving(Item.FullName, Into)
                If DesktopHas IsNot Nothing Then

                    ' LastView points at the target before the await, so it is already set while
                    ' the take-over is pending.
                    Me.LastView = Into

                    Dim HasIt As Boolean = Await Into.TakeFrom(DesktopHas, Item)
                    If HasIt Then
                        Remember()
                        ' When the view came from another desktop, both desktops record the
                        ' change.
                        If FromDesktop IsNot Me Then FromDesktop.Remember()
                        Return True
                    Else

                        'the viewer did not take the document; if the other view still shows it we're done, else we open it in full beneath
                        If FromDesktop.ShowingFile(Item.FullName, Into) Then Return True
                    End If
                End If
            End If
        End If
        Me.LastView = Into
        Dim Opened As Boolean = Await Into.OpenDocument(Item, Nothing, Nothing)
        If Opened Then Remember()
        Return Opened
    End Function

    ''' <summary>Resumes the wanted path, revives a butterfly left pending, then starts the listing</summary>
    ''' <param name="Wanted">the path to resume; empty resumes nothing</param>
    Private Async Sub Waking(ByVal Wanted As String)


        Try

            If Wanted <> "" Then Await Me.Resume_(Wanted)
            If WelcomePage.IsThePage(Wanted) Then WelcomePage.Greeted()

        Catch
        End Try
        ' Each step has its own Try, so a failed resume still lets the butterfly be revived and
        ' Listing always runs.
        Try

            'revive the butterfly left pending
            Await Reviving()

        Catch
        End Try

        Listing()

    End Sub

    Private Async Function Reviving() As Task
        Dim Butterfly = PendingButterfly
        If Butterfly Is Nothing Then Exit Function
        Dim NewOccupant = Butterflies.Revive(Butterfly)
        If NewOccupant Is Nothing Then
            Butterflies.Logged("no kind takes " & Butterfly.Name & " now, and it is let go")
            ' PendingButterfly is cleared in every outcome, so it is revived at most once.
            Me.PendingButterfly = Nothing
            Exit Function
        End If
        Dim HostList = PrimaryView
        HostList.Remembering(Butterfly.Beneath)
        If Await HostList.OpenButterfly(NewOccupant) Then
            Me.PendingButterfly = Nothing
        Else
            Butterflies.Logged(Butterfly.Name & " could not be shown, and it is let go")
            Me.PendingButterfly = Nothing
            Try
                ' The revived occupant was not shown anywhere, so it is disposed here.
                NewOccupant.Dispose()
            Catch
            End Try
        End If
    End Function

End Class
