''' <summary>The menu commands that step through the history of changes to a
''' document.</summary>
Public NotInheritable Class HistoryMenu

    ''' <summary>The preview images handed out for the steps of the history.</summary>
    Private Shared ReadOnly Pictures As New Concurrent.ConcurrentBag(Of Image)

    ''' <summary>
    ''' The class holds only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub


    ''' <summary>Adds the history commands to the document commands of a menu.</summary>
    ''' <param name="Declared">The menu the commands are added to.</param>
    ''' <param name="Owner">Finds the owner of the history for a selection.</param>
    ' ------------------------------------------------------------------------------------
    Public Shared Sub Add_To(Declared As Menu_Commands,
                             Owner As Func(Of Menu_Selection, IHistoryOwner))

        ' Every command looks the owner up through S.Known under the one key "history owner".
        Dim Found As Func(Of Menu_Selection, IHistoryOwner) =
            Function(S As Menu_Selection) S.Known(Of IHistoryOwner)("history owner", Function() Owner(S))
        ' Without an owner, without a history, or with an empty history, the commands are not
        ' offered.
        Dim HasHistory As Func(Of Menu_Selection, Boolean) =
            Function(S As Menu_Selection) Found(S)?.History IsNot Nothing AndAlso Found(S).History.Length > 0

        Dim Directly As Menu_List = Declared.Document_Commands
        With Directly

            .Add_With("Undo",
                      Sub(S As Menu_Selection) Found(S).Undo,
                      HasHistory).Refresh =
                Sub(S As Menu_Selection, Made As Menu_Item)
                    Dim His As IHistory = Found(S).History
                    Made.Enabled = His.CanUndo
                    ' Undo names the step at Count - 1 and Redo the one at Count, so the two
                    ' captions always name neighbouring steps.
                    If His.CanUndo Then Made.Caption = "Undo: " & Lowered(His.SummaryOf(His.Count - 1))
                End Sub

            .Add_With("Redo",
                      Sub(S As Menu_Selection) Found(S).Redo,
                      HasHistory).Refresh =
                Sub(S As Menu_Selection, Made As Menu_Item)
                    Dim His As IHistory = Found(S).History
                    Made.Enabled = His.CanRedo
                    If His.CanRedo Then Made.Caption = "Redo: " & Lowered(His.SummaryOf(His.Count))
                End Sub

            .Add_Made("What Has Been Done",
                      Function(S As Menu_Selection) Steps(S, Found(S)),
                      HasHistory)

            .Add_With("Back to How It Was Opened",
                      Sub(S As Menu_Selection) Found(S).Rewind(0),
                      HasHistory).Refresh =
                Sub(S As Menu_Selection, Made As Menu_Item)
                    ' Going back to the start is enabled only when Count is above 0.
                    Made.Enabled = Found(S).History.Count > 0
                End Sub

            .Add_With("Write the Changes Now",
                      Sub(S As Menu_Selection) Found(S).WriteNow,
                      Function(S As Menu_Selection) HasHistory(S) AndAlso Found(S).OffersWrite).Refresh =
                Sub(S As Menu_Selection, Made As Menu_Item)
                    ' The command is offered only where the owner offers writing, and enabled only
                    ' while the history is dirty.
                    Made.Enabled = Found(S).History.IsDirty
                End Sub

        End With

    End Sub


    ''' <summary>The menu items for the steps of the history, each with its preview
    ''' image where the history has them.</summary>
    ''' <param name="S">The selection the menu was opened on.</param>
    ''' <param name="Owner">The owner of the history.</param>
    ' ------------------------------------------------------------------------------------
    Private Shared Function Steps(S As Menu_Selection, Owner As IHistoryOwner) As IEnumerable(Of Menu_Item)

        ' The images handed out for an earlier opening of the menu are let go.

        Release()
        Dim Made As New List(Of Menu_Item)
        Dim Bar As IHistoryThumbnails = TryCast(Owner.History, IHistoryThumbnails)
        ' There is one item per step of the history, from 0 to Length - 1. An empty history yields
        ' no items.
        For Split As Integer = 0 To Owner.History.Length - 1
            Dim Item As Menu_Item = ChainMenu.Headed(New Thing_Step(Owner, Split), S.Owner, S.After_Change)
            If Item Is Nothing Then Continue For
            ' Level is a fresh variable on each pass, so each image function keeps its own step.
            Dim Level As Integer = Split
            ' The preview is fetched only when the image is asked for, and it is kept so the next
            ' Release can dispose of it.
            If Bar IsNot Nothing Then Item.Image = Function() Lent(Bar.Thumbnail(Level))
            Made.Add(Item)
        Next

        Return Made
    End Function


    ''' <summary>Keeps an image handed out, so it can be let go later.</summary>
    Private Shared Function Lent(Face As Image) As Image
        If Face IsNot Nothing Then Pictures.Add(Face)
        Return Face
    End Function


    ''' <summary>Lets go of all images handed out.</summary>
    Private Shared Sub Release()
        Dim Painted As Image = Nothing
        ' Every image taken from the bag is disposed. The loop ends once the bag is empty.
        Do While Pictures.TryTake(Painted) : Painted.Dispose() : Loop
    End Sub


    ''' <summary>The text with its first character in lower case.</summary>
    ''' <returns>The text, lowered at its start.</returns>
    ' ------------------------------------------------------------------------------------
    Private Shared Function Lowered(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return Text
        ' Only the first character changes: "Delete line" becomes "delete line", so the caption
        ' reads "Undo: delete line".
        Return Char.ToLowerInvariant(Text(0)) & Text.Substring(1)
    End Function
End Class
