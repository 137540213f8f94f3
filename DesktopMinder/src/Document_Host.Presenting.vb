' Shows a document view inside the host panel, opens its item, and recovers views after
' interruptions. Present installs the view's control, wires its events, sets title, watch and mode
' tabs, and records history for fresh views before awaiting the open. A generation counter lets a
' later Present supersede an earlier one that is still awaiting. Unstranded brings back a
' kept-apart parked view by calling BackTo or AheadTo at the latest trail place where it stands,
' or reopens it directly. Regained opens a stored path, and OpenButterfly and CloseButterfly store
' and present butterfly views, then let them go.
Imports FenreVel
Imports DesktopMinder.MainForm

Partial Public Class Document_Host
    Inherits Panel

    Private Async Function Present(
            ByVal View As Document_Base,
            ByVal Item As FileItem,
            ByVal Reused As Boolean,
            Optional ByVal Hold As Held = Nothing) As Task(Of Boolean)

        ' Each call claims the next generation, so after the awaited open an older call can tell
        ' it was replaced. For example, a first call takes 5 and a second takes 6; when the first
        ' resumes, 5 <> 6 and it returns False without finishing setup.
        Dim Seq As Integer = Me.Generation + 1
        Me.Generation = Seq

        Dim PanelView As Control
        ' If Display throws, nothing has been wired yet. A fresh view is disposed, a reused one is
        ' left to its owner, and the hold is released before returning False.
        Try
            PanelView = View.Display
        Catch ex As Exception
            If Not Reused Then
                Try
                    View.Dispose()
                Catch ex2 As Exception
                End Try
            End If
            If Hold IsNot Nothing Then Hold.Dispose()
            Return False
        End Try
        Me.Current = View
        Me.Lent = False
        ' LastFile only takes real file paths, so butterfly, kept-apart and shell views and empty
        ' names leave it as it was.
        If Not View.IsButterfly AndAlso Not View.KeptApart AndAlso Item IsNot Nothing AndAlso Not Item.IsShellItem AndAlso Item.FullName <> "" Then Me.LastFile = Item.FullName
        AddHandler View.Activated, AddressOf Me.OnViewActivated
        AddHandler View.Navigated, AddressOf Me.OnViewNavigated
        AddHandler View.LauncherWanted, AddressOf Me.OnViewLauncherWanted
        AddHandler View.DeleteWanted, AddressOf Me.OnViewDeleteWanted
        AddHandler View.DismissWanted, AddressOf Me.OnViewDismissWanted
        AddHandler View.SaveAsWanted, AddressOf Me.OnViewSaveAsWanted
        AddHandler View.SelectionChanged, AddressOf Me.RaiseSubjectChanged
        AddHandler View.Vanished, AddressOf Me.OnViewVanished
        AddHandler View.BackChanged, AddressOf Me.Refit
        AddHandler View.TitleChanged, AddressOf Me.Retitled
        AddHandler View.FacetsChanged, AddressOf Me.OnViewFacetsChanged
        Me.Controls.Add(PanelView)
        PanelView.BringToFront()
        Try
            PanelView.UseWaitCursor = Application.UseWaitCursor
        Catch ex As Exception
        End Try

        Me.Site.Rebind(View, AddressOf Me.ThingUnder)
        Me.Strip.Title = Heading(View, Item)
        ' Shell items pass an empty string to both the tip and the watch.
        Me.Tipped(If(Item.IsShellItem, "", Item.FullName))
        Me.Watching(If(Item.IsShellItem, "", Item.FullName))
        Me.Wielded(View)
        Me.Refit()
        Me.BuildModeTabs(View)
        ' The mode set before opening is kept in Mode so the check after the open can tell whether
        ' it changed meanwhile.
        Dim Mode As DocumentMode = View.StartingMode
        Me.SetMode(Mode)
        Me.Visible = True
        Me.BringToFront()

        'Record history if not pre-recorded
        If Not Reused AndAlso Not View.IsButterfly Then Me.Handed(View, Item)

        ' The hold is released before the open is awaited.
        If Hold IsNot Nothing Then Hold.Dispose()
        Dim Opened As Boolean = False
        ' A reused view is already open, so it is only awakened, with errors ignored, and goes
        ' straight to the superseded check.
        If Reused Then
            Opened = True
            Try
                View.Awaken()
            Catch ex As Exception
            End Try
            GoTo SupersededCheck
        End If

        ' Butterflies start no cloud batch and use 0. Finish runs in Finally even when the open
        ' throws.
        Dim CloudBatch As Integer = If(View.IsButterfly, 0, CloudFetch.Begin(Item))
        Try
            Opened = If(View.IsButterfly, Await View.OpenAsButterfly(), Await View.Open(Item))
        Catch ex As Exception
            Opened = False
        Finally
            CloudFetch.Finish(CloudBatch)
        End Try
SupersededCheck:

        If Seq <> Me.Generation Then Return False
        ' A failed open discards the view.
        If Not Opened Then
            Me.Discard(False, False, False)
            Return False
        End If

        If Not Reused Then
            ' Tabs are rebuilt after opening, on the UI thread if the continuation is not on it.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New Action(Sub() Me.BuildModeTabs(View)))
            Else
                Me.BuildModeTabs(View)
            End If
        End If

        ' A fresh view whose mode was not changed during the open takes its StartingMode again.
        ' Otherwise the current mode stays, falling back to StartingMode if the view no longer
        ' offers it.
        Dim WantMode As DocumentMode = If(Not Reused AndAlso Me.CurrentMode = Mode, View.StartingMode, Me.CurrentMode)
        If Not View.OfferedModes.Contains(WantMode) Then WantMode = View.StartingMode
        Me.SetMode(WantMode)
        Me.Retitled()
        Me.Refit()
        Me.RaiseSubjectChanged()

        Return True
    End Function

    ''' <summary>
    ''' Exceptions are swallowed, and Waylaid is checked before each step so recovery stops as soon
    ''' as it is set. Going back is tried first, then going forward, then a direct reopen.
    ''' </summary>
    Private Async Sub Unstranded()

        Try
            If Me.Waylaid Then GoTo AllDone

            If Me.Parked.Any(AddressOf ReadyForDocument) Then

                ' FindLastIndex picks the latest place on the trail whose view is still parked and
                ' alive.
                Dim x As Integer = Me.Trail.FindLastIndex(AddressOf FindInHistory)
                If -1 < x Then
                    Await Me.BackTo(x, Me.Trail(x))
                    If Me.Waylaid Then GoTo AllDone
                End If

                Dim y As Integer = Me.Onward.FindLastIndex(AddressOf FindInOnward)
                If -1 < y Then
                    Await Me.AheadTo(y, Me.Onward(y))
                    If Me.Waylaid Then GoTo AllDone
                End If

                Dim View As Document_Base = Me.Parked.LastOrDefault(AddressOf LackingFile)
                If View IsNot Nothing Then Await Me.OpenDocument(View.Item, Nothing, View)

            End If

        Catch ex As Exception
        End Try

AllDone:

    End Sub

    ' A parked view that is kept apart and alive, the kind Unstranded can bring back.
    Private Shared Function ReadyForDocument(View As Document_Base) As Boolean
        Return View IsNot Nothing AndAlso Not View.IsDisposed AndAlso View.KeptApart
    End Function

    ' A place on a trail where such a view stands.
    Private Function FindInHistory(Where As String) As Boolean
        Return Parked.Any(Function(View) ReadyForDocument(View) AndAlso String.Equals(View.Whereabouts, Where, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function FindInOnward(Where As String) As Boolean
        Return FindInHistory(Where)
    End Function

    ' Such a view that no place on either trail leads back to.
    Private Function LackingFile(View As Document_Base) As Boolean
        If Not ReadyForDocument(View) Then Return False
        Dim Place As String = View.Whereabouts
        ' A view with an empty place always counts as lacking, so it is reopened directly rather
        ' than reached through a trail.
        Return String.IsNullOrEmpty(Place) OrElse Not (Trail.Contains(Place, StringComparer.OrdinalIgnoreCase) OrElse Onward.Contains(Place, StringComparer.OrdinalIgnoreCase))
    End Function

#Region "Regain"


    Private Async Sub Regained()

        ' Regain is cleared before it is used, so each stored path is tried only once, even if the
        ' open fails.
        Dim Item As String = Me.Regain : Me.Regain = ""

        Try

            If Item = "" Then GoTo AllDone

            Dim [Type] As Reach.Found = Reach.Look(Item)
            ' Only a path that Reach.Look reports as an existing file or folder goes on.
            If Not [Type] = Reach.Found.AFile AndAlso Not [Type] = Reach.Found.AFolder Then GoTo AllDone
            Dim RegainItem As New FileItem(Item)

            Dim Opening As Task(Of Boolean)
            ' Advancing is true only while the open is started, so the code before its first await
            ' sees it, for instance to keep Onward from being cleared.
            Me.Advancing = True
            Try
                Opening = If(Me.Opener IsNot Nothing, Me.Opener.Invoke(RegainItem), Me.OpenDocument(RegainItem, Nothing, Nothing))
            Finally
                Me.Advancing = False
            End Try
            Await Opening

        Catch ex As Exception
        End Try

AllDone:

    End Sub

#End Region

#Region "Butterfly View"

    Public Async Function OpenButterfly(ByVal View As Document_Base) As Task(Of Boolean)

        If View Is Nothing OrElse View.IsDisposed OrElse Not View.IsButterfly Then Return False

        Dim Subj As FileItem = View.ButterflyItem
        If Subj Is Nothing Then Return False
        ' A view already in Store is passed as reused, so Present won't dispose it, record history
        ' or reopen it.
        Dim ForExist As Boolean = Me.Store.ContainsKey(View.Identity)
        ' If saving the current document is declined, the butterfly is not shown.
        If Me.Current IsNot Nothing AndAlso Not Me.SaveIfDirty Then Return False
        Dim Still As Held = Me.HoldingStill
        Try

            Me.Retire(False)
            ' Onward is cleared only for new navigation, not during back or forward steps.
            If Not Me.Retreating AndAlso Not Me.Advancing Then Me.Onward.Clear()
            Me.PruneStore

            Me.Store(View.Identity) = View
            Return Await Me.Present(View, Subj, ForExist, Still)

        Finally
            Still.Dispose()
        End Try

    End Function

    Public Async Function CloseButterfly() As Task(Of Boolean)

        Try

            Dim Current As Document_Base = Me.Current
            ' When no butterfly is current, this falls back to closing normally.
            If Current Is Nothing OrElse Not Current.IsButterfly Then Return Me.CloseDocument(False)

            If Current.IsChanged Then
                ' Cancel aborts. Save closes normally only if saving succeeds.
                Select Case Me.Asked(Current)
                    Case ButterflyAnswer.Cancel : Return False
                    ' Discard falls through to discarding the butterfly without saving.
                    Case ButterflyAnswer.Discard
                    Case ButterflyAnswer.Save
                        If Not Me.SaveButterflyAs(Current) Then Return False
                        Return Me.CloseDocument(False)
                End Select
            End If

            ' The butterfly is let go before stepping back, so it is not shown again.
            Me.LetGoButterfly(Current.Identity)
            Await Me.Back()

            Return True

        Catch ex As Exception
        End Try

        ' Any exception while closing yields False.
        Return False

    End Function

#End Region

End Class
