Option Strict On
Option Explicit On

Imports System.ComponentModel

''' <summary>
''' Carries the selection, owner and callbacks that a context menu's commands act on.
''' </summary>
Public NotInheritable Class MenuContext
    '''<summary>Contains the paths and owner a context menu acts on</summary>
    '''<param name="NewPaths">The paths selected in the list</param>
    '''<param name="NewOwner">The owner of the context menu</param>
    '''<param name="NewAfterChange">Callback run after a change, which rescans the list
    '''and refreshes what shows it.  Changed raises it.  May be Nothing.</param>
    Public Sub New(ByVal NewPaths As IList(Of String), ByVal NewOwner As Control, ByVal NewAfterChange As Action)
        ' Paths is never Nothing; a missing list becomes an empty one, and a given list is
        ' kept as passed, not copied.
        Paths = If(NewPaths, New List(Of String))
        Owner = NewOwner
        AfterChange = NewAfterChange
    End Sub

    '''<summary>Announce that paths or the list changed, so a rescan-and-refresh runs.
    '''A throwing callback never escapes this, so it never poisons the action that
    '''raised it.</summary>
    Public Sub Changed()
        ' Any exception from the callback is swallowed here.
        Try
            If AfterChange IsNot Nothing Then AfterChange()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each callback field starts as Nothing and stays so unless the owner sets it.
    ''' </summary>
    Public OnOpen As Action(Of String) = Nothing

    '''<summary>Rename: the owner asks for a new name and hands it to Renamer, which
    '''returns whether the rename succeeded.</summary>
    Public Renamer As Func(Of String, String, Boolean) = Nothing
    Public Namer As Func(Of String, String) = Nothing

    '''<summary>Where Paste lands.</summary>
    Public PasteInto As String = ""

    '''<summary>Edit: the owner opens a window to edit the entry.</summary>
    Public Editor As Action(Of String) = Nothing

    '''<summary>True only where the menus are shown on a menu bar.</summary>
    Public MenuBar As Boolean = False

    '''<summary>The view this menu belongs to, if any</summary>
    Public View As Document_Host = Nothing

    '''<summary>True if the menu may change the contents of a list.
    '''False if it may not.</summary>
    Public CanChange As Boolean = True

    '''<summary>True if the menu may rename a path in a list.
    '''False if it may not.</summary>
    Public CanRename As Boolean = True

    ''' <summary>
    ''' Never Nothing.  Only the reference is read-only; the list is the one the caller passed.
    ''' </summary>
    Public ReadOnly Paths As IList(Of String)

    '''<summary>The control that is the owner of the built menu</summary>
    Public ReadOnly Owner As Control

    '''<summary>Run to rescan the list and refresh what shows it.  Raised by Changed.</summary>
    Public ReadOnly AfterChange As Action

End Class
