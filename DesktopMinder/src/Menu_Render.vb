Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Threading

'''<summary>Renders the platform-neutral menu model in Menu_Item.vb as WinForms.  This is
'''the only place that turns the model into actual menus.  Entries may be shared between
'''menus, so a built item is never cached; every render builds a fresh, independent item.
'''</summary>
Friend NotInheritable Class Menu_Render

    ''' <summary>
    ''' Holds only shared members, so it is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    '''<summary>Build a rendered ToolStripItem for every entry in a menu, in order.  A
    '''separator that would begin, end, or repeat a group, and any entry with no valid
    '''content, is dropped, so the menu never shows a stray division.</summary>
    Friend Shared Function Items(ByVal Source As IEnumerable(Of Menu_Item)) As List(Of ToolStripItem)
        Dim Result As New List(Of ToolStripItem)
        If Source Is Nothing Then Return Result
        Dim PendingSeparator As Boolean = False
        For Each Entry As Menu_Item In Source
            If Entry Is Nothing Then Continue For
            If Entry.Is_Separator Then
                ' A separator before any rendered entry is dropped, and a run of separators
                ' collapses into one pending flag.
                PendingSeparator = Result.Count > 0
                Continue For
            End If
            ' A pending separator is added only when a real entry follows it, so a trailing
            ' separator never appears.
            If PendingSeparator Then Result.Add(New ToolStripSeparator)
            PendingSeparator = False
            Result.Add(One(Entry))
        Next
        Return Result
    End Function

    '''<summary>Build the rendered ToolStripItem for a single entry.</summary>
    Friend Shared Function One(ByVal Entry As Menu_Item) As ToolStripItem
        ' Called directly for a separator, this still returns one, unlike Items, which filters
        ' them.
        If Entry.Is_Separator Then Return New ToolStripSeparator

        'A section heading is display-only: a styled, unclickable label that states a
        'division of the menu.  It never acts or grows a check, and Enabled remains True.
        If Entry.Is_Heading Then
            Dim Heading As New ToolStripLabel(Escaped(Entry.Caption))
            Heading.Font = Bold(Heading.Font)
            Heading.ImageAlign = ContentAlignment.MiddleLeft
            Heading.TextImageRelation = TextImageRelation.ImageBeforeText
            Pictured(Heading, Entry)
            Return Heading
        End If

        Dim Leaf As New ToolStripMenuItem(Escaped(Entry.Caption))
        Apply(Leaf, Entry)
        If Entry.Has_Submenus Then
            Leaf.DropDown.ShowItemToolTips = True
            ' Submenus go through Items, so their separators are filtered by the same rules at
            ' every depth.
            Leaf.DropDownItems.AddRange(Items(Entry.Submenus).ToArray())
        ElseIf Entry.Action IsNot Nothing Then
            ' The action is copied at render time, so the click runs the action this leaf was
            ' built with, whatever Entry.Action later becomes.
            Dim Run As Action = Entry.Action
            Leaf.Tag = Run
            AddHandler Leaf.Click, Sub() Run()
        End If
        If Entry.Is_Default Then Leaf.Font = Bold(Leaf.Font)
        Pictured(Leaf, Entry)
        Following(Leaf, Entry)
        Return Leaf
    End Function

    '''<summary>Escape a caption for WinForms, where an ampersand marks a key access
    '''letter: "&&" shows a single literal ampersand instead.</summary>
    Friend Shared Function Escaped(ByVal Caption As String) As String
        Return If(Caption, "").Replace("&", "&&")
    End Function

    '''<summary>Clear a menu just before it is rebuilt, disposing each rendered item it
    '''held.  A failure to dispose one item never stops the others.</summary>
    Friend Shared Sub Emptied(ByVal Held As ToolStripItemCollection)
        If Held Is Nothing Then Exit Sub
        ' Snapshot and clear first, so disposing an item never alters the collection being
        ' walked.
        Dim Items() As ToolStripItem = CType(Held, System.Collections.IEnumerable).Cast(Of ToolStripItem)().ToArray()
        Held.Clear()
        For Each Item As ToolStripItem In Items
            Try
                Item.Dispose()
            Catch ex As Exception
            End Try
        Next
    End Sub

    '''<summary>The label, state, tip, and shortcut a model entry puts on a leaf.
    '''State is read from the model at every render, so it follows the entry between
    '''menus that share it.  Nothing here raises an event.</summary>
    Private Shared Sub Apply(ByVal Item As ToolStripMenuItem, ByVal Entry As Menu_Item)
        Item.Text = Escaped(Entry.Caption)
        Item.Enabled = Entry.Enabled
        Item.CheckState = Entry.Check_State
        Item.ToolTipText = Entry.Tip
        ' An empty or Nothing shortcut text becomes Nothing, so no shortcut column text is
        ' shown.
        Item.ShortcutKeyDisplayString = If(Entry.Shortcut_Text = "", Nothing, Entry.Shortcut_Text)
    End Sub

    '''<summary>Give the rendered leaf its own image, bitmapped from whatever the entry
    '''supplies and disposed with the item.  A shared image object is never handed back
    '''to a menu, so each window's leaf frees only its own copy.</summary>
    Private Shared Sub Pictured(ByVal Item As ToolStripItem, ByVal Entry As Menu_Item)
        If Entry.Image Is Nothing Then Exit Sub
        Dim Own As Bitmap = Nothing
        Try
            ' A provider that throws or returns Nothing leaves the item with no image; the
            ' menu still renders.
            Dim Source As Image = Entry.Image.Invoke()
            ' Copying into a new Bitmap gives the item an image that no other menu shares.
            If Source IsNot Nothing Then Own = New Bitmap(Source)
        Catch ex As Exception
            Own = Nothing
        End Try
        If Own Is Nothing Then Exit Sub
        Item.Image = Own
        ' The copy lives exactly as long as the item that shows it.
        AddHandler Item.Disposed, Sub() Own.Dispose()
    End Sub

    '''<summary>Keep a rendered leaf following its model entry.  When the entry changes,
    '''the leaf is refreshed on the thread that owns its menu, or posted back to the context
    '''it was rendered on; the subscription is dropped once the leaf is disposed or no longer
    '''alive.</summary>
    Private Shared Sub Following(ByVal Item As ToolStripMenuItem, ByVal Entry As Menu_Item)
        ' The context and thread are those of the render, used later to route changes raised
        ' elsewhere.
        Dim Main As SynchronizationContext = SynchronizationContext.Current
        Dim Thread As Integer = Environment.CurrentManagedThreadId
        ' Only a weak reference is held, so the Changed subscription does not keep a discarded
        ' leaf alive.
        Dim Alive As New WeakReference(Of ToolStripMenuItem)(Item)
        Dim Stopped As Boolean = False
        Dim Attach As EventHandler = Nothing
        Attach = Sub(Sender As Object, E As EventArgs)
                     Dim Leaf As ToolStripMenuItem = Nothing
                     ' The first change after the leaf is disposed or collected drops the
                     ' subscription.
                     If Stopped OrElse Not Alive.TryGetTarget(Leaf) Then
                         RemoveHandler Entry.Changed, Attach
                         Exit Sub
                     End If
                     Dim Deliver As Action = Sub()
                                                 ' Checked again because a posted delivery can run
                                                 ' after the leaf has been disposed.
                                                 If Not Stopped Then Apply(Leaf, Entry)
                                             End Sub
                     Dim Fetched As ToolStrip = Leaf.GetCurrentParent()
                     ' The owning ToolStrip's thread is preferred once its handle exists and
                     ' the change arrives from another thread.
                     If Fetched IsNot Nothing AndAlso Fetched.IsHandleCreated AndAlso Fetched.InvokeRequired Then
                         Fetched.BeginInvoke(Deliver)
                         Exit Sub
                     End If
                     ' With no live parent, a change from another thread is posted to the
                     ' render context.
                     If Main IsNot Nothing AndAlso Environment.CurrentManagedThreadId <> Thread Then
                         Main.Post(Sub(State As Object) Deliver(), Nothing)
                         Exit Sub
                     End If
                     ' On the render thread, or with no context to post to, the leaf is
                     ' updated at once.
                     Deliver.Invoke()
                 End Sub
        AddHandler Entry.Changed, Attach
        ' Disposal unsubscribes immediately rather than waiting for the next change.
        AddHandler Item.Disposed, Sub()
                                      Stopped = True
                                      RemoveHandler Entry.Changed, Attach
                                  End Sub
    End Sub

    '''<summary>A bold face of the same size and style, built once per distinct face and
    '''shared, as the default entry and the section heading are both bold and every menu re-renders.
    '''A shared font must stay live for the life of the process, so none are disposed.</summary>
    Private Shared ReadOnly BoldFonts As New Dictionary(Of String, Font)
    Friend Shared Function Bold(ByVal Plain As Font) As Font
        ' Nothing, or a family with no bold face, comes back unchanged.
        If Plain Is Nothing OrElse Not Plain.FontFamily.IsStyleAvailable(FontStyle.Bold) Then Return Plain
        ' A 9 pt regular Segoe UI gives "Segoe UI|9|Point|Regular"; the invariant culture
        ' keeps 8.25 as "8.25" on every locale.
        Dim Key As String = Plain.FontFamily.Name & "|" & Plain.SizeInPoints.ToString(Globalization.CultureInfo.InvariantCulture) _
            & "|" & Plain.Unit.ToString() & "|" & Plain.Style.ToString()
        ' The cache is shared across all menus and may be reached from more than one thread.
        SyncLock BoldFonts
            Dim Result As Font = Nothing
            If Not BoldFonts.TryGetValue(Key, Result) Then
                ' Or-ing keeps italic or underline and only adds bold.
                Result = New Font(Plain, Plain.Style Or FontStyle.Bold)
                BoldFonts(Key) = Result
            End If
            Return Result
        End SyncLock
    End Function

End Class
