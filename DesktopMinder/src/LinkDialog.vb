' A dialog for choosing another contact to link to a given contact, and the relation label to
' store. The constructor fills the relation choices, then Listed builds rows from a search on the
' find box and Previewed writes a sentence describing both sides of the link. Typing in the find
' box re-lists, and changing the row or the relation refreshes the preview. OK is enabled only
' while a row is selected, and double-clicking a selected row closes the dialog with OK.
Imports System.ComponentModel
Imports FenreVel

Partial Public Class LinkDialog

    Private ReadOnly Book As ContactList
    Private ReadOnly Card As Contact

    Public Sub New(NewBook As ContactList, NewCard As Contact)
        InitializeComponent()

        Book = NewBook
        Card = NewCard

        For Each [Each] In ContactList.Relations
            cbo_Relation.Items.Add([Each])
        Next

        cbo_Relation.SelectedItem = "contact"

        Text = "Link " & If(Card Is Nothing OrElse Card.DisplayName = "", "this contact", Card.DisplayName) & " to..."

        Listed()
        Previewed()

    End Sub

    ''' <summary>The chosen contact — Nothing if none is highlighted.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Chosen As Contact
        Get
            If lst_Contacts.SelectedItems.Count = 0 Then Return Nothing
            ' Each row's Tag is set to its Contact in Listed; TryCast gives Nothing for any other
            ' tag.
            Return TryCast(lst_Contacts.SelectedItems(0).Tag, Contact)
        End Get
    End Property

    ''' <summary>The relation to store — the picked label, "contact"
    ''' if none is picked.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Relation As String
        Get
            ' With nothing picked, the label still reads "contact", so callers always get a
            ' non-empty relation.
            Return If(cbo_Relation.SelectedItem IsNot Nothing, cbo_Relation.SelectedItem.ToString(), "contact")
        End Get
        Set(Value As String)
            ' Nothing, or a label not among the combo's items, is ignored and the current pick is
            ' kept.
            If Not Value Is Nothing AndAlso cbo_Relation.Items.Contains(Value) Then cbo_Relation.SelectedItem = Value
        End Set
    End Property

    ''' <summary>Highlight the nth row of the current listing.</summary>
    Public Sub Pick(Row As Integer)
        If Row >= 0 AndAlso Row < lst_Contacts.Items.Count Then
            ' Reading Handle creates the list view's window if it does not exist yet, so the
            ' selection lands on a live control.
            Dim Unused = lst_Contacts.Handle
            lst_Contacts.Items(Row).Selected = True
        End If
    End Sub

    ''' <summary>The displayed rows, as listed.</summary>
    Public Function Shown() As List(Of String)
        Return lst_Contacts.Items.Cast(Of ListViewItem)().Select(Function(I) I.Text).ToList()
    End Function

    ''' <summary>The current preview note.</summary>
    Public ReadOnly Property Preview As String
        Get
            Return lbl_Preview.Text
        End Get
    End Property

#Region "List"

    Private Sub Listed()
        lst_Contacts.BeginUpdate()
        lst_Contacts.Items.Clear()

        If Book IsNot Nothing Then

            For Each One In Book.Search(txt_Find.Text)

                ' The contact linking to itself is nonsense
                If Card IsNot Nothing AndAlso (ReferenceEquals(One, Card) OrElse (Card.Uid <> "" AndAlso One.Uid.Equals(Card.Uid, StringComparison.OrdinalIgnoreCase))) Then Continue For

                Dim Row As New ListViewItem(One.DisplayName) With {.Tag = One}
                Row.SubItems.Add(One.CategoryList)

                lst_Contacts.Items.Add(Row)

            Next

        End If

        lst_Contacts.EndUpdate()
        ' The rows were rebuilt, so nothing is selected yet; OK waits for a new pick and the
        ' preview goes blank.
        OK.Enabled = False
        Previewed()
    End Sub

#End Region

#Region "Preview"

    ''' <summary>One plain line confirming both sides of the relation —
    ''' the chosen direction and its inverse.</summary>
    Private Sub Previewed()
        Dim Them = Chosen

        If Them Is Nothing OrElse Card Is Nothing Then
            lbl_Preview.Text = ""
            Return
        End If

        Dim Me_ = If(Card.DisplayName = "", "this contact", Card.DisplayName)
        Dim Inverse = ContactList.InverseOf(Relation)

        ' If InverseOf("parent") returned "child", picking X for card Y would read "X will be Y's
        ' parent, and Y will be X's child."
        If Inverse = Relation Then
            lbl_Preview.Text = Them.DisplayName & " and " & Me_ & " will each be the other's " & Relation & "."
        Else
            lbl_Preview.Text = Them.DisplayName & " will be " & Me_ & "'s " & Relation & ", and " & Me_ & " will be " & Them.DisplayName & "'s " & Inverse & "."
        End If
    End Sub

#End Region

#Region "Events"

    Private Sub txt_Find_TextChanged(sender As Object, e As EventArgs) Handles txt_Find.TextChanged
        Listed()
    End Sub

    Private Sub lst_Contacts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_Contacts.SelectedIndexChanged
        OK.Enabled = lst_Contacts.SelectedItems.Count > 0
        Previewed()
    End Sub

    Private Sub lst_Contacts_DoubleClick(sender As Object, e As EventArgs) Handles lst_Contacts.DoubleClick
        If lst_Contacts.SelectedItems.Count > 0 Then
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    Private Sub cbo_Relation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbo_Relation.SelectedIndexChanged
        Previewed()
    End Sub

#End Region

End Class
