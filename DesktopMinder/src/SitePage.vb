''' <summary>
''' A page of a site - the folder it sits in and the line which names it.
''' </summary>
Public NotInheritable Class SitePage

  Public ReadOnly Folder As String
  Public ReadOnly Line As String

  ''' <summary>
  ''' Both values are kept as they are handed over, with nothing checked or trimmed.
  ''' </summary>
  Public Sub New(NewFolder As String, NewLine As String)
    Folder = NewFolder
    Line = NewLine
  End Sub

End Class
