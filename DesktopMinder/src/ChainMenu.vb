' Builds the context menu for a thing and for the chain of things around it. The innermost thing's
' menu items appear at the top level, and each other link in the chain becomes a submenu titled
' with its caption. Every menu is built with a MenuContext that holds the file paths the thing
' refers to, the owner control, and the callback to run after a change. Failures while building
' are swallowed, so the caller still gets a strip, which may be partial or empty.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.IO

Friend NotInheritable Class ChainMenu
    Private Sub New()
    End Sub

    Public Shared Function Built(Innermost As Thing_Base, Owner As Control, Optional AfterChange As Action = Nothing) As ContextMenuStrip
        ' With no thing, the result is an empty strip.
        If Innermost Is Nothing Then Return New ContextMenuStrip With {.ShowItemToolTips = True}
        Dim Chain = Innermost.Chain
        Dim ItemsHere As Menu_List = New Menu_List
        Dim HeadChip As Bitmap = Nothing
        Try
            Dim ForHere = Innermost.Menu_For(ContextFor(Innermost, Owner, AfterChange))
            ' The innermost items get a title, with a color chip for color things, only when other
            ' links follow them, so a thing on its own gets an untitled menu.
            If Chain.Count > 1 Then
                ForHere.Title = Innermost.Caption
                HeadChip = ChipOf(Innermost)
                ' The lambda captures the chip, which is disposed after the strip items are built
                ' further down.
                If HeadChip IsNot Nothing Then ForHere.Title_Image = Function() HeadChip
            End If
            ItemsHere = ForHere.As_Items(True)
        Catch ex As Exception
        End Try
        Dim Nested As New Menu_List
        ' The first chain entry is skipped; each remaining link becomes a submenu unless Headed
        ' returns Nothing.
        For Each Link In Chain.Skip(1)
            Dim Item As Menu_Item = Headed(Link, Owner, AfterChange)
            If Item IsNot Nothing Then Nested.Add(Item)
        Next
        If Nested.Count > 0 Then
            ' A separator goes in only when a real item sits above it, so the submenus never start
            ' with a separator.
            If ItemsHere.Any(Function(One) Not One.Is_Separator) Then ItemsHere.Add_Separator(Nothing)
            ItemsHere.AddRange(Nested)
        End If
        Dim Strip As New ContextMenuStrip With {.ShowItemToolTips = True}
        Try
            ' If the conversion fails, the strip is returned empty.
            Strip.Items.AddRange(ItemsHere.To_ToolStrip.ToArray)
        Catch ex As Exception
        End Try
        If HeadChip IsNot Nothing Then HeadChip.Dispose()
        Return Strip
    End Function

    ''' <param name="Thing">The thing the chain submenu is made from.</param>
    Friend Shared Function Headed(Thing As Thing_Base, Owner As Control, Optional AfterChange As Action = Nothing) As Menu_Item
        ' Nothing means skip this link: it is returned for a missing thing, a menu made only of
        ' separators, or any exception.
        If Thing Is Nothing Then Return Nothing
        Try
            Dim Contents = Thing.Menu_For(ContextFor(Thing, Owner, AfterChange)).As_Items(True)
            If Not Contents.Any(Function(One) Not One.Is_Separator) Then Return Nothing
            Return New Menu_Item(Thing.Caption, Contents)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function ChipOf(Thing As Thing_Base) As Bitmap
        Dim ColorThing As Thing_Color = TryCast(Thing, Thing_Color)
        If ColorThing Is Nothing Then Return Nothing
        ' A 16x16 transparent chip holding an opaque 14x14 square of the color, inset by 1 pixel,
        ' with a gray outline.
        Dim Chip As New Bitmap(16, 16)
        Using G = Graphics.FromImage(Chip)
            G.Clear(Color.Transparent)
            Using Fill As Brush = New SolidBrush(Color.FromArgb(255, ColorThing.Color))
                G.FillRectangle(Fill, 1, 1, 14, 14)
            End Using
            G.DrawRectangle(Pens.Gray, 1, 1, 13, 13)
        End Using
        Return Chip
    End Function

    Private Shared Function ContextFor(Thing As Thing_Base, Owner As Control, AfterChange As Action) As MenuContext
        Dim Paths As New List(Of String)
        Dim InDoc = TryCast(Thing, Document_Base)
        ' A document adds its item's full name unless that item is a shell item, and a place adds
        ' its path when it is not empty.
        If InDoc IsNot Nothing AndAlso InDoc.Item IsNot Nothing AndAlso Not InDoc.Item.IsShellItem Then Paths.Add(InDoc.Item.FullName)
        Dim InPlace = TryCast(Thing, Thing_Place)
        If InPlace IsNot Nothing AndAlso InPlace.Path <> "" Then Paths.Add(InPlace.Path)
        ' The view is taken from DeleteAsks.ViewAbove for the owner control.
        Return New MenuContext(Paths, Owner, AfterChange) With {.View = DeleteAsks.ViewAbove(Owner)}
    End Function
End Class
