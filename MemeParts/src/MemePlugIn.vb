' Tells the host the plug-in's name and a three-part version from its assembly. At start it hands
' the host's data folder to MemeMemory. It offers an empty list of slide-outs, and Stop does
' nothing.
Option Strict On
Option Explicit On

Imports DesktopMinder

' The plug-in for the meme maker; it offers no slide-outs.
Public NotInheritable Class MemePlugIn
    Implements IPlugIn

    Public ReadOnly Property Name() As String Implements IPlugIn.Name
        Get
            Return "Meme Maker"
        End Get
    End Property

    Public ReadOnly Property Version() As String Implements IPlugIn.Version
        Get
            Return GetType(MemePlugIn).Assembly.GetName.Version.ToString(3)
        End Get
    End Property

    Public Sub Start(ByVal Host As IPlugInHost) Implements IPlugIn.Start
        MemeMemory.Folder = Host.GetDataFolder
    End Sub

    Public Sub [Stop]() Implements IPlugIn.[Stop]
    End Sub

    Public Function SlideOuts() As IEnumerable(Of SlideOutSpec) Implements IPlugIn.SlideOuts
        Return New List(Of SlideOutSpec)
    End Function

End Class
