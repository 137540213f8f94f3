Public Class ContactDialog
    '''<summary>
    '''Present one contact, or more than one, in a dialog of their own for editing;
    '''with no cards, an empty sheet for a new contact.
    '''</summary>
    Public Sub New(Book As FenreVel.ContactList, Cards As IEnumerable(Of FenreVel.Contact))
        InitializeComponent()
        Sheet.Present(Book, Cards)
        ' The title is set after Present, since IsNew, Shown and Caption come from what the sheet
        ' was given.
        Text = If(Sheet.IsNew, "New Contact", If(Sheet.Shown.Count = 1, "Contact: " & Sheet.Caption, "Edit " & CType(Sheet.Shown.Count, String) & " Contacts"))
    End Sub

    ''' <summary>
    ''' Show the sheets of Cards for editing in Book.
    ''' True only when a change was accepted.
    ''' </summary>
    Public Shared Function Edit(Owner As IWin32Window, Book As FenreVel.ContactList, Cards As IEnumerable(Of FenreVel.Contact)) As Boolean
        Using Dialog As New ContactDialog(Book, Cards)
            ' With no cards the sheet is new and would add rather than edit, so no dialog is shown
            ' and nothing counts as changed.
            If Dialog.Sheet.IsNew Then Return False
            Return Dialog.ShowDialog(Owner) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Show a blank sheet; Nothing if none was entered, otherwise the contact.
    ''' </summary>
    Public Shared Function Add(Owner As IWin32Window, Book As FenreVel.ContactList) As FenreVel.Contact
        Using Dialog As New ContactDialog(Book, Nothing)
            If Dialog.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
            ' A dialog accepted with nothing entered still gives Nothing.
            Return If(Dialog.Sheet.IsNew, Nothing, Dialog.Sheet.Made)
        End Using
    End Function

    ''' <summary>
    ''' Offer the numbers and addresses of Seed as a contact for Book.  Caption is on the
    ''' dialog's title bar: it names whatever gave rise to the offer as well as what is to
    ''' be done.  True when the dialog was accepted.
    ''' </summary>
    Public Shared Function Offer(Owner As IWin32Window, Book As FenreVel.ContactList, Seed As FenreVel.Contact, Caption As String) As Boolean
        If Seed Is Nothing Then Return False
        ' Caption replaces the title that New set.
        Using Dialog As New ContactDialog(Book, {Seed}) : Dialog.Text = Caption : Return Dialog.ShowDialog(Owner) = DialogResult.OK : End Using
    End Function

    Public ReadOnly Property Contents As ContactSheet
        Get
            Return Sheet
        End Get
    End Property

    Private Sub OK_Click(sender As Object, e As EventArgs) Handles OK.Click
        ' Apply runs on OK before the dialog closes; Cancel never calls it.
        Sheet.Apply()
    End Sub
End Class
