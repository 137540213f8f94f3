' Gives the folder document its menu commands, the list selection reported as file items, and the
' opening of double-clicked entries. Selection changes from the list restart the Settle timer, and
' only its tick recomputes state and raises the selection event, so a burst of clicks is reported
' once. A double-click passes one tagged path to OpenPath, which either navigates into a folder or
' raises activation for a document. The nested types support listing, drop, thumbnail and key
' handling, and FolderSurface forwards mapped keys and visibility back to the owning folder
' document.
Imports FenreVel

Partial Public Class Document_Folder
    Inherits Document_Base

    ''' <summary>
    ''' Base commands are declared first. Each lambda receives the current selection, so the toggle
    ''' and loudness commands are judged from the first selected item only.
    ''' </summary>
    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)
        LauncherCommands.Add_To(Declared, Nothing)
        LauncherCommands.Add_Desktop_Command(Declared)
        Websites.Add_Toggle_Command(Declared, Function(S) Websites.OffersToggle(S.First))

        MailVerbs.Add_Place_To(Declared)

        ' Play commands require Single_ on the selection and a musical first item.
        Jukebox.Add_Play_Commands(Declared, Function(S) S.Single_ AndAlso Jukebox.Musical(S.First), Nothing)
        Document_Audio.Add_Loudness_Commands(Declared, True, Function(S) Loudness.HoldsRecordings(S.First))

        ScanDialog.Add_To(Declared)
        IconDll.Add_Convert_Command(Declared)
    End Sub

    Protected Overrides Function PasteInto() As String
        ' An empty string is returned when no folder is open.
        Return If(CurrentFolder Is Nothing, "", CurrentFolder.FullName)
    End Function

    ''' <summary>
    ''' Rows whose Tag is not a non-empty string, or whose FileItem constructor throws, are skipped
    ''' silently.
    ''' </summary>
    Public Overrides Function SelectedItems() As IList(Of FileItem)
        Dim Picked As New List(Of FileItem)
        If List Is Nothing Then Return Picked
        For Each R As ListViewItem In List.SelectedItems
            Dim P As String = TryCast(R.Tag, String)
            If Not String.IsNullOrEmpty(P) Then
                Try
                    Picked.Add(New FileItem(P))
                Catch ex As Exception
                End Try
            End If
        Next
        ' The base selection is used only when no list rows are selected. With three rows selected
        ' and all unreadable, the result is an empty list, not the base result.
        If Picked.Count > 0 OrElse List.SelectedItems.Count > 0 Then Return Picked
        Return MyBase.SelectedItems()
    End Function

    Private Sub List_SelectedIndexChanged(sender As Object, e As EventArgs) Handles List.SelectedIndexChanged
        ' Stopping before starting restarts the interval, so each further change pushes the tick
        ' back.
        Settle.Stop()
        Settle.Start()
    End Sub

    Private Sub Settle_Tick(sender As Object, e As EventArgs) Handles Settle.Tick
        ' The timer is stopped first so one burst of changes leads to one Reckoned call and one
        ' event.
        Settle.Stop()
        Reckoned()
        RaiseSelectionChanged()
    End Sub

    Private Sub List_DoubleClick(sender As Object, e As EventArgs) Handles List.DoubleClick
        CellPoised.Stop()
        EndCell(False)
        If List.SelectedItems.Count <> 0 Then
            Dim Hit As ListViewItem = Nothing
            Try
                ' The row under the mouse is preferred. If the lookup throws or finds no row, the
                ' first selected row is opened.
                Dim At As Point = List.PointToClient(Control.MousePosition)
                Hit = List.GetItemAt(At.X, At.Y)
            Catch ex As Exception
            End Try
            If Hit Is Nothing Then Hit = List.SelectedItems(0)
            OpenPath(TryCast(Hit.Tag, String))
        End If
    End Sub

    Private Sub OpenPath(FullPath As String)
        If String.IsNullOrEmpty(FullPath) Then Return
        If IO.Directory.Exists(FullPath) Then
            ' A folder claimed by a registered document type opens as a document unless Shifted()
            ' is true. Otherwise it is navigated into.
            If Not Shifted() AndAlso Document_Type_Registry.ClaimedBy(FullPath) IsNot Nothing Then
                Try
                    RaiseActivated(New FileItem(FullPath))
                Catch ex As Exception
                End Try
            Else
                NavigateTo(FullPath, True, Shifted(), False)
                Return
            End If
        Else
            Try
                ' When _MailRoot is set and DraftPointer returns a non-empty value, that value is
                ' activated in place of the file path.
                Dim Pointer As String = If(_MailRoot <> "", MailComposing.DraftPointer(FullPath), "")
                RaiseActivated(New FileItem(If(Pointer <> "", Pointer, FullPath)))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            ' The listing never reports unsaved changes.
            Return False
        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean
        ' Saving does nothing and always reports success.
        Return True
    End Function

    Private NotInheritable Class Gathering
        Inherits List(Of IO.FileSystemInfo)
        Public Hidden As Integer = 0
    End Class

    Private NotInheritable Class Footing
        Public Paths As List(Of String)
        Public Spot As Point
    End Class

    Private NotInheritable Class Foresight
        Public Small As Task(Of Image)
        Public Large As Task(Of Image)
        Public Used As Boolean

        Public ReadOnly Property IsDone As Boolean
            Get
                ' Both tasks must have been assigned, because a Nothing task throws here.
                Return Small.IsCompleted AndAlso Large.IsCompleted
            End Get
        End Property
    End Class

    Private NotInheritable Class Thing_Listed : Inherits Thing_Place
        Private ReadOnly Where As Func(Of String)
        Public Sub New(Where As Func(Of String))
            MyBase.New("", Nothing)
            Me.Where = Where
        End Sub
        Public Overrides ReadOnly Property Path As String
            Get
                ' Where is re-evaluated on every read, so the path follows the delegate, and
                ' Nothing becomes "".
                Return If(Where(), "")
            End Get
        End Property
    End Class

    Private NotInheritable Class DropRule
        Inherits Panel
        Protected Overrides Sub WndProc(ByRef m As Message)
            ' WM_NCHITTEST answered with HTTRANSPARENT
            If m.Msg = &H84 Then
                ' Returning before the base WndProc keeps the default hit test from running, so
                ' mouse input reaches the window beneath.
                m.Result = CType(-1, IntPtr)
                Return
            End If
            MyBase.WndProc(m)
        End Sub
    End Class

    Private NotInheritable Class FolderSurface
        Inherits DocumentSurface

        Private ReadOnly Listing As Document_Folder

        Public Sub New(NewListing As Document_Folder)
            Listing = NewListing
        End Sub

        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            If Listing IsNot Nothing Then
                Dim K As KeyVerb = KeyMap.VerbOf(EditorKind.Folder, keyData)
                ' Returning True stops further key handling once the folder has acted on the verb. A
                ' verb is taken only when KeyMap.Leaves is false for the focused control, as the host
                ' takes it, so a text box in the view keeps its keys.
                If K <> Nothing AndAlso Not KeyMap.Leaves(Document_Host.WithFocus(msg, Me), keyData) AndAlso Listing.Keyed(K) Then Return True
            End If
            ' Keys without a verb, keys the focused control keeps, and verbs Keyed declines all go
            ' to the base handling.
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            ' Reappeared runs each time the surface becomes visible, never when it hides.
            If Visible AndAlso Listing IsNot Nothing Then Listing.Reappeared()
        End Sub
    End Class

End Class
