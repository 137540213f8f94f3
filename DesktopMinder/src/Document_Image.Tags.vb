' Reads a picture's tags from its file only when they are first needed, and keeps tag edits as
' steps in the history. CurrentTags folds those steps into the tags read. The reasons returned by
' WhyNotTags and WhyNotAccept enable the Tags and Accept words, and each reason becomes the word's
' tip when it is off. AcceptAsked writes through WrittenOver or forgets through Discard.
Imports FenreVel

Partial Public Class Document_Image

    ' The tags as read from the file, and as last written to it.
    Private OpenedTags As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' HeldTags starts as a copy of the tags read, and WrittenOver replaces it after each write.
    ''' </summary>
    Private HeldTags As Dictionary(Of String, String) = Nothing

    Private Sub TagsKnown()
        ' Tags are read once, for a file document only. Forgotten and Reloaded set OpenedTags back
        ' to Nothing so the file is read again.
        If OpenedTags Is Nothing AndAlso Item IsNot Nothing AndAlso Not Item.IsShellItem AndAlso Not IsButterfly Then
            OpenedTags = PictureTags.Read(Item.FullName)
            HeldTags = New Dictionary(Of String, String)(OpenedTags, StringComparer.OrdinalIgnoreCase)
        End If
    End Sub

    ' The tags as they stand with the tag edits in the history folded in.
    Public Function CurrentTags() As Dictionary(Of String, String)
        TagsKnown()
        ' Only the first Count steps of All are folded in.
        Dim Steps As IEnumerable(Of Object) = If(_History Is Nothing, Enumerable.Empty(Of Object)(),
                                                 _History.All.Take(_History.Count).Cast(Of Object)())
        Return PictureTags.Folded(OpenedTags, Steps)
    End Function

    ' Why the picture's file cannot be written from here, or "" when it can.
    Private Function WhyNotWritten(ForButterfly As String) As String
        ' The reasons are checked in order: nothing open, a Butterfly, a file that cannot be
        ' written, and finally Refusal, which is "" when writing is allowed.
        If Canvas Is Nothing OrElse (Opened Is Nothing AndAlso _History Is Nothing) Then Return "No picture is open."
        If IsButterfly Then Return ForButterfly
        If Item Is Nothing OrElse Item.IsShellItem Then Return "This picture is not a file that can be written."
        Return Refusal
    End Function

    Private Function WhyNotTags() As String
        Dim Why As String = WhyNotWritten("This picture is not in a file yet, so there is nothing for its tags to be written to. Save As... puts it in one.")
        If Why <> "" Then Return Why
        ' Tags cannot be edited while a crop frame stands.
        If Canvas.Framing Then Return "Finish or let go of the crop frame first."
        Return ""
    End Function

    Private Function WhyNotAccept() As String
        Dim Why As String = WhyNotWritten("This picture is not in a file yet, so there is nothing to accept or forget. Save As... puts it in one.")
        If Why <> "" Then Return Why
        ' Nothing is owed: either nothing was changed, or every change was written already.
        If Not Owing Then
            Return If(Changes = 0, "Nothing has been changed yet, so there is nothing to accept or forget.",
                      "Every change has already been written to the file, so there is nothing to accept or forget.")
        End If
        Return ""
    End Function

    ' Enables the end words, each with the reason when it is off.
    Private Sub Lit()
        ' Nothing is done until the end words have been made.
        If Ends Is Nothing OrElse TagsItem Is Nothing OrElse AcceptItem Is Nothing Then Exit Sub
        Dim Why As String = WhyNotTags()
        TagsItem.Enabled = Why = ""
        Ends.SetReason(TagsItem, Why)
        Why = WhyNotAccept()
        AcceptItem.Enabled = Why = ""
        Ends.SetReason(AcceptItem, Why)
    End Sub

    ' Edits the picture's tags; the changes go into the history as one step.
    Private Sub TagsAsked()
        If Canvas Is Nothing OrElse _History Is Nothing OrElse WhyNotTags() <> "" Then Exit Sub
        Dim Entered As Dictionary(Of String, String) = PictureTagsDialog.Asker.Invoke(Canvas.FindForm(), IO.Path.GetFileName(Item.FullName), CurrentTags())
        If Entered Is Nothing Then Exit Sub
        ' Only the differences are stored; an unchanged dialog adds no step.
        Dim Differ As Dictionary(Of String, String) = PictureTags.Changed(CurrentTags(), Entered)
        If Differ.Count = 0 Then Exit Sub
        If _History.Add(New TagsStep(Differ)) Then After()
        If Canvas IsNot Nothing AndAlso Not Canvas.IsDisposed Then Canvas.Focus()
    End Sub

    ' Asks whether to write the changes to the file now or forget them.
    Private Sub AcceptAsked()
        If Canvas Is Nothing OrElse WhyNotAccept() <> "" Then Exit Sub
        ' Any other decision leaves everything as it is.
        Select Case Publishing.Decide.Invoke(Canvas.FindForm(), AcceptChoiceNow())
            Case Publishing.Decision.Accept
                AcceptNow()
            Case Publishing.Decision.Forget
                Discard()
        End Select
        If Canvas IsNot Nothing AndAlso Not Canvas.IsDisposed Then Canvas.Focus()
    End Sub

    Private Function AcceptNow() As Boolean
        If WhyNotAccept() <> "" Then Return False
        ' On a binless drive the write is permanent; elsewhere WrittenOver decides what is kept.
        Return WrittenOver(Binless())
    End Function

    Private Function AcceptChoiceNow() As Publishing.AcceptChoice
        Dim Name As String = IO.Path.GetFileName(Item.FullName)
        Dim Accepting As String = "Write the picture to " & Name & " now" & If(KeepsProject, ", the layers flattened", "") &
            ", and go on working on it. " &
            If(Binless(), "This drive has no Recycle Bin, so the file as it is now is written over for good.", Keeping())
        Dim Forgetting As String = "Put every change away: the picture goes back to how it was " &
            If(KeepsProject OrElse HasProject(), "when its changes were last accepted",
               If(Kept, "when it was last written", "when it was opened")) & ". The file is not touched."
        Return New Publishing.AcceptChoice With {
            .Heading = "Accept the changes to """ & Name & """?",
            .Text = "Accept Changes: " & Accepting & ControlChars.NewLine & ControlChars.NewLine & "Forget Changes: " & Forgetting,
            .CanAccept = True, .CanForget = True, .Discards = False}
    End Function
End Class
