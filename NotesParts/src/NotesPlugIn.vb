' Adds one left-edge slide-out whose pane holds notes in a "Notes" folder under the host's data
' folder. Start must run before the pane is built, since the pane builder reads the Host and
' NotesFolder that Start sets.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder

''' <summary>Make a slide-out pane for writing notes, saved in a Notes
''' folder under the host's data folder.</summary>
Public NotInheritable Class NotesPlugIn : Implements IPlugIn
	Private Host As IPlugInHost = Nothing, NotesFolder As String = ""

	Public ReadOnly Property Name() As String Implements IPlugIn.Name
		Get
			Return "DM Notes"
		End Get
	End Property
	Public ReadOnly Property Version() As String Implements IPlugIn.Version
		Get
			Return GetType(NotesPlugIn).Assembly.GetName.Version.ToString(3)
		End Get
	End Property

	Public Sub Start(ByVal NewHost As IPlugInHost) Implements IPlugIn.Start
		Host = NewHost
		NotesFolder = Path.Combine(Host.GetDataFolder(), "Notes")
		' Does nothing if the folder already exists.
		Directory.CreateDirectory(NotesFolder)
	End Sub

	Public Sub [Stop]() Implements IPlugIn.Stop
	End Sub

	Public Function SlideOuts() As IEnumerable(Of SlideOutSpec) Implements IPlugIn.SlideOuts
		Return New List(Of SlideOutSpec) From {
			New SlideOutSpec("Notes", PlugInEdge.Left, Function() As Control
				' Builds a new pane on each call.
				Return New NotesPane(Host, NotesFolder) With {.Dock = DockStyle.Fill}
			End Function)
		}
	End Function
End Class
