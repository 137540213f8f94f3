Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Runtime.Versioning
Imports System.Security.AccessControl
Imports DesktopMinder.FolderColumn
Imports FenreVel

Partial Public Class Document_Folder
    Inherits Document_Base

	''' <summary>
	''' Holds one queued thumbnail, keeping the small and large image with the list item and path
	''' they belong to.
	''' </summary>
	Private Structure Arrival
		Public Line As ListViewItem
		Public FullPath As String
		Public Small As Image
		Public Large As Image
	End Structure

	''' <summary>
	''' Holds text waiting for one cell; Index picks which cell of the item receives it.
	''' </summary>
	Private Structure Cell
		Public Line As ListViewItem
		Public Index As Integer
		Public Text As String
	End Structure

	''' <summary>
	''' All is zero, so an unset WatchedShows value means show all items.
	''' </summary>
	Public Enum WatchedShows As Integer
		All = 0
		Hide = 1
		Only = 2
	End Enum
End Class

	''' <summary>
	''' Remembers how a folder is being displayed.
	''' Set just a few properties to display a folder a certain way.
	''' </summary>
	Public NotInheritable Class FolderLook
		''' <summary>
		''' Set any of these properties to modify the look of the folder.
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		''' The name of a column to sort on.
		''' </summary>
		Public Property SortKey As String = ""

		''' <summary>
		''' Sort in ascending order instead of descending order?
		''' </summary>
		Public Property SortAscending As Boolean = True

		''' <summary>
		''' Select a layout of columns by its name.
		''' </summary>
		Public Property Layout As String = ""

		''' <summary>
		''' Column names that lead the current layout.
		''' </summary>
		Public Property Columns As IEnumerable(Of String) = Nothing

		''' <summary>
		''' Show file extensions? Nothing means go with what the window is doing.
		''' </summary>
		Public Property Extensions As Boolean? = Nothing
	End Class
