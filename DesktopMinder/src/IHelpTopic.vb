''' <summary>
''' A control that names the help page for itself and what it holds; HelpPages.TopicAt asks the
''' nearest one up from the control that has the focus.
''' </summary>
Public Interface IHelpTopic
    ''' <summary>The help page, such as "Panels/10.Notes", or "" to let the parents answer.</summary>
    ReadOnly Property HelpTopic As String
End Interface
