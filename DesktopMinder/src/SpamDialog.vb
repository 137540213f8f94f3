Imports FenreVel

''' <summary> Asks how spam is to be recognized again, and shows the
''' consequence as the choices are made. The starting points are taken from
''' the mail itself: the sender's address, the sender's domain, the mailing
''' list it came through if any, and a phrase from the subject.</summary>
Public Class SpamDialog

    ''' <summary> When set, <c>Asked</c> returns what this gives instead of
    ''' showing the dialog.
    ''' </summary>
    Public Shared Property Standing As Func(Of IEnumerable(Of SpamChoice)) = Nothing

    Private Const Afterwards As String =
        "Old spam goes to the Recycle Bin only after the host's copy is gone."

    ''' <summary> Address, domain, subject and mailing list the dialog was
    ''' started from.
    ''' </summary>
    Private ReadOnly Sender_, Place, Subject_, Through As String

    ''' <param name="FromName"> The From header's name, shown with the
    ''' address.</param>
    ''' <param name="ListId"> The mailing list's address, when the copy came
    ''' through one.</param>
    ''' <param name="Picked"> When given, its text and heading phrases
    ''' pre-fill the phrase boxes and tick them.</param>
    Public Sub New(ByVal FromName As String, ByVal FromAddress As String,
                   ByVal Subject As String, Optional ListId As String = "",
                   Optional ByVal Picked As SpamSelection = Nothing)
        InitializeComponent()

        Sender_ = SpamMarks.Suggested(FromAddress)
        Place = SpamMarks.SuggestedDomain(FromAddress)
        Subject_ = If(Subject, "").Trim
        Through = If(ListId, "").Trim

        ByList.Text = "Anything from this mailing list:  " +
            If(Through = "", "(not from one)", Through)
        ByList.Enabled = (Through <> "")

        Heading.Text = Billed(FromName, Sender_)
        Regarding.Text = If(Subject_ = "", "(no subject)", Subject_)

        ByAddress.Text = "This sender:  " + If(Sender_ = "", "(no address)", Sender_)
        ByDomain.Text = "Anyone at:  " + If(Place = "", "(no domain)", Place)

        ByAddress.Enabled = (Sender_ <> "")
        ByDomain.Enabled = (Place <> "")

        ' The sender's address is ticked to start with, but free to go.
        ByAddress.Checked = ByAddress.Enabled

        ' A stable code from the subject is ticked at once; a shouted word is only offered,
        ' unticked.
        Dim Code As String = SpamMarks.Stable(Subject_)
        If Code <> "" Then
            Phrase.Text = Code
            BySubject.Checked = True
        Else
            Phrase.Text = Shouted(Subject_)
        End If

        If Picked IsNot Nothing Then
            Dim Text As String = SpamSelection.Tidied(Picked.InText)
            If Text <> "" Then
                BodyPhrase.Text = Text
                ByBody.Checked = True
            End If

            ' The heading phrase comes after the subject suggestion, so the user's own pick
            ' replaces it.
            Dim HeadingText As String = SpamSelection.Tidied(Picked.InHeading)
            If HeadingText <> "" Then
                Phrase.Text = HeadingText
                BySubject.Checked = True
            End If
        End If

        ' Handles wires the events from InitializeComponent on, so Retold can run before the
        ' fields above are set; this last call makes Effect and OK match the final state.
        Retold()
    End Sub

    ''' <summary> Shows the dialog and returns the choices made; nothing
    ''' when it is cancelled.</summary>
    Public Shared Function Asked(ByVal Owner As IWin32Window,
        ByVal FromName As String, ByVal FromAddress As String,
        ByVal Subject As String, Optional ByVal ListId As String = "",
        Optional ByVal Picked As SpamSelection = Nothing) As List(Of SpamChoice)

        ' When Standing is set, no dialog is built; a Nothing from it counts as a cancel, and any
        ' other result is copied into a new list.
        If SpamDialog.Standing IsNot Nothing Then
            Dim Picks As IEnumerable(Of SpamChoice) = SpamDialog.Standing.Invoke()
            Return If(Picks Is Nothing, Nothing, Picks.ToList)
        End If

        Using Dialog As New SpamDialog(FromName, FromAddress, Subject, ListId, Picked)
            If Dialog.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
            ' Choices reads the controls, so it has to be taken inside the Using, before the
            ' dialog is disposed.
            Return Dialog.Choices
        End Using
    End Function

    ''' <summary> What the ticked boxes make, one choice for each ticked
    ''' box, in the order checked here.
    ''' </summary>
    Public ReadOnly Property Choices As List(Of SpamChoice)
        Get
            ' The order is fixed by the checks below, not by the order the boxes were ticked.
            ' Through Asked, OK is enabled only when Retold accepts, so any phrase is non-empty
            ' and any text phrase is at least Shortest long.
            Dim Picks As New List(Of SpamChoice)

            If ByAddress.Checked Then Picks.Add(New SpamChoice With {
                .Kind = SpamMark.Address, .What = Sender_})
            If ByDomain.Checked Then Picks.Add(New SpamChoice With {
                .Kind = SpamMark.Domain, .What = Place})
            If ByList.Checked Then Picks.Add(New SpamChoice With {
                .Kind = SpamMark.List, .What = Through})
            If BySubject.Checked Then Picks.Add(New SpamChoice With {
                .Kind = SpamMark.Subject, .What = Phrase.Text.Trim})
            If ByBody.Checked Then Picks.Add(New SpamChoice With {
                .Kind = SpamMark.Body, .What = BodyPhrase.Text.Trim})

            Return Picks
        End Get
    End Property

    ''' <returns><c>Name  &lt;address&gt;</c> when the name is more than the
    ''' address repeated back, else just the address.</returns>
    Private Shared Function Billed(ByVal FromName As String, ByVal FromAddress As String) As String
        Dim Name As String = If(FromName, "").Trim
        If Name = "" OrElse Name.Equals(FromAddress,
                StringComparison.OrdinalIgnoreCase) Then Return FromAddress
        Return Name + "  <" + FromAddress + ">"
    End Function

    ''' <returns> The first word of the subject, 3 to 24 characters long,
    ''' whose part before any trailing "!", "." or "?" is three or more
    ''' letters and nothing else, and which ends in "!" or is written in
    ''' capitals; else an empty string.</returns>
    Private Shared Function Shouted(ByVal Subject As String) As String
        If String.IsNullOrWhiteSpace(Subject) Then Return ""

        For Each fragment As String In Subject.Split(
                " "c, ControlChars.Tab, ","c, ";"c, ":"c)
            Dim word As String = fragment.Trim
            ' The length limits include the trailing punctuation, but the three-letter minimum
            ' below does not, so "OK!!" is rejected.
            If word.Length < 3 OrElse word.Length > 24 Then Continue For

            Dim letters As String = word.TrimEnd("!"c, "."c, "?"c)
            ' Char.IsLetter accepts any script, and a caseless script is unchanged by
            ' ToUpperInvariant, so such a word counts as capitals. "Win big!" gives "big!": "Win"
            ' is neither capitals nor ends in "!".
            If letters.Length >= 3 AndAlso letters.All(Function(C)
                Return Char.IsLetter(C)
            End Function) AndAlso (
                word.EndsWith("!") OrElse letters = letters.ToUpperInvariant) Then
                Return word
            End If
        Next

        Return ""
    End Function

    ''' <summary> Writes into Effect what the ticked boxes will do, or why
    ''' they cannot be kept yet, and enables OK only when they can.</summary>
    Private Sub Retold()
        ' Only the body phrase has a minimum length; the subject phrase only has to be non-empty.
        Const Shortest As Integer = 4
        Dim Lines As New List(Of String)
        Dim Complete As Boolean = True
        Dim Refusal As String = ""
        Dim Address, VeryGiven As Boolean

        If ByAddress.Checked Then
            Lines.Add("mail from " + Sender_)
            Address = True
        End If
        If ByDomain.Checked Then
            Lines.Add("mail from anyone at " + Place)
            Address = True
        End If
        If ByList.Checked Then
            Lines.Add("anything through the mailing list " + Through +
                ", whoever it seems to be from")
            Address = True
        End If

        If BySubject.Checked Then
            Dim Text As String = Phrase.Text.Trim
            If Text = "" Then
                Complete = False
                Refusal = "Type the word or phrase to watch for in the subject or the sender's name."
            Else
                Lines.Add("mail with """ + Text + """ in the subject or the sender's name")
                VeryGiven = True
            End If
        End If

        If ByBody.Checked Then
            Dim Text As String = BodyPhrase.Text.Trim
            If Text.Length < Shortest Then
                Complete = False
                ' Only the first problem is shown, so the subject's message wins over the text's.
                If Refusal = "" Then Refusal = If(Text = "",
                    "Type the word or phrase to watch for in the text.",
                    "Use at least " + Shortest.ToString +
                    " characters: a shorter one would catch too much.")
            Else
                Lines.Add("mail with """ + Text + """ anywhere in its text or links")
                VeryGiven = True
            End If
        End If

        ' The Complete test keeps an earlier refusal from being replaced by this one.
        If Complete AndAlso Lines.Count = 0 Then
            Complete = False
            Refusal = "Tick one or more ways to recognize it."
        End If

        If Complete Then
            ' On success Refusal holds the description rather than a refusal, e.g. "Now and in
            ' future, mail from X; mail with "sale" in the subject or the sender's name goes to
            ' Spam."
            Refusal = "Now and in future, " + String.Join("; ", Lines) + " goes to Spam."
            If BySubject.Checked AndAlso SpamMarks.Coded(Phrase.Text.Trim).Contains("{code}") Then
                Refusal += ControlChars.CrLf + "{code} stands for any order number or code."
            End If
            If VeryGiven Then
                Refusal += ControlChars.CrLf + "A sender on your allowed list still gets through a phrase" +
                    " -- which is the point of scoring those rather than settling them."
            End If
            ' Added only when a sender, domain or mailing-list box is ticked.
            If Address Then Refusal += ControlChars.CrLf + Afterwards
        End If

        Effect.Text = Refusal
        OK.Enabled = Complete
    End Sub

    ''' <summary> The sender and the sender's domain exclude each other:
    ''' ticking one unticks the other.
    ''' </summary>
    Private Sub SenderOrPlace(ByVal sender As Object, ByVal e As EventArgs) _
            Handles ByAddress.CheckedChanged, ByDomain.CheckedChanged
        ' Unticking the other box raises its CheckedChanged again, but an unticked sender does
        ' nothing here, so there is no loop.
        Dim CheckBox As CheckBox = TryCast(sender, CheckBox)
        If CheckBox IsNot Nothing AndAlso CheckBox.Checked Then
            If ReferenceEquals(CheckBox, ByAddress) Then
                ByDomain.Checked = False
            Else
                ByAddress.Checked = False
            End If
        End If
    End Sub

    Private Sub Anything_Changed(ByVal sender As Object, ByVal e As EventArgs) _
            Handles BodyPhrase.TextChanged, ByBody.CheckedChanged, ByAddress.CheckedChanged,
            ByDomain.CheckedChanged, ByList.CheckedChanged, Phrase.TextChanged,
            BySubject.CheckedChanged
        Retold()
    End Sub

    Private Sub BodyPhrase_Typed(ByVal sender As Object, ByVal e As EventArgs) _
            Handles BodyPhrase.TextChanged
        ' Only typing into the focused box ticks it, so the constructor's own filling does not.
        ' Emptying the box while focused leaves it ticked, and OK stays disabled until it is
        ' unticked or refilled.
        If BodyPhrase.Focused Then ByBody.Checked = True
    End Sub

    Private Sub Phrase_Typed(ByVal sender As Object, ByVal e As EventArgs) _
            Handles Phrase.TextChanged
        If Phrase.Focused Then BySubject.Checked = True
    End Sub

    Private Sub OK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK.Click
        ' OK has no DialogResult of its own, so the result is set here before closing.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
