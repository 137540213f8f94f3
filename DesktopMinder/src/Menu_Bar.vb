Imports System.Windows.Forms

''' <summary>
''' A bar entry: a menu that drops its children down from under its own button.
''' </summary>
Partial Public Class Menu_Bar
    Inherits Menu_Basic

    Private _Caption As String = "Document"
    ''' <summary>
    ''' The bar's label.
    ''' </summary>
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            _Caption = value
        End Set
    End Property

    Public Overrides ReadOnly Property Is_Bar As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns a new drop-down button for the bar and everything in it, not placed anywhere. It is disabled when the bar has no children.
    ''' </summary>
    Public Function Build() As ToolStripMenuItem
        Dim Button As New ToolStripMenuItem(Menu_Render.Escaped(Caption))
        Button.DropDown.ShowItemToolTips = True
        Try
            Populate(Button.DropDownItems)
            Button.Enabled = Button.DropDownItems.Count > 0
        Catch
            ' Dispose the unplaced button before rethrowing, so a half-filled item is not left
            ' behind.
            Button.Dispose()
            Throw
        End Try
        Return Button
    End Function

    Public Shared Function Opening(Caption As String, Fill As Action(Of Menu_Bar), Optional Empty_Text As String = "Nothing Here") As ToolStripMenuItem
        Dim Entry As New ToolStripMenuItem(Menu_Render.Escaped(Caption))
        Entry.DropDown.ShowItemToolTips = True
        ' A disabled placeholder gives the entry a drop-down, so it shows as openable and raises
        ' DropDownOpening.
        Entry.DropDownItems.Add(New ToolStripMenuItem("...") With {.Enabled = False})
        ' This runs on every opening, so the contents always come from a fresh call to Fill.
        AddHandler Entry.DropDownOpening, Sub(Sender As Object, E As EventArgs) Refill(Entry, Caption, Fill, Empty_Text)
        Return Entry
    End Function

    Public Shared Sub Refill(Entry As ToolStripMenuItem, Caption As String, Fill As Action(Of Menu_Bar), Empty_Text As String)
        If Entry Is Nothing Then Exit Sub
        Menu_Render.Emptied(Entry.DropDownItems)
        Try
            Dim Bar As New Menu_Bar With {.Caption = Caption, .Strict = False}
            If Fill IsNot Nothing Then Fill(Bar)
            Bar.Populate(Entry.DropDownItems)
        Catch Except As Exception
            Menu_Basic.Say("A menu made when it was opened could not be finished: " & Except.Message)
        End Try
        ' The drop-down is never left empty, so it can still open next time.
        If Entry.DropDownItems.Count = 0 Then Entry.DropDownItems.Add(New ToolStripMenuItem(Menu_Render.Escaped(Empty_Text)) With {.Enabled = False})
    End Sub
End Class
