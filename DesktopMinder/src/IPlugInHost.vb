''' <summary>What the program offers a started plug-in.</summary>
Public Interface IPlugInHost
    ''' <summary>The plug-in's own folder for what it keeps, made if it is not there.</summary>
    Function GetDataFolder() As String
    ''' <summary>Opens a file in the view in front; False when it could not be shown.</summary>
    Function OpenDocument(FullPath As String) As Task(Of Boolean)
    ''' <summary>The title of what the view in front shows, or "" when it shows nothing.</summary>
    Function ViewTitle() As String
End Interface
