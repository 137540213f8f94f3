''' <summary>
''' Arguments for the scope request of a change put over several selected
''' blocks: the block captions, the block count, and a choice that a handler
''' fills in, together with a remember flag and a handled flag.
''' </summary>
Public Class HtmlScopeEventArgs
   Inherits EventArgs

   ''' <summary>The caption of each block the change reaches.</summary>
   Public ReadOnly Property Captions As IReadOnlyList(Of String)

   ''' <summary>The number of blocks the change reaches.</summary>
   Public ReadOnly Property Count As Integer

   ''' <summary>The answer, read back by the tool.</summary>
   Public Property Choice As HtmlScopeChoice = HtmlScopeChoice.Cancelled

   ''' <summary>Whether the answer should be remembered; set by the handler when answering.</summary>
   Public Property Remember As Boolean

   ''' <summary>Whether a handler answered the request; set when answering.</summary>
   Public Property Handled As Boolean

   ''' <summary>
   ''' Creates the arguments for the given block captions and block count,
   ''' with the choice started as cancelled.
   ''' </summary>
   Public Sub New(ByVal NewCaptions As IReadOnlyList(Of String), ByVal NewCount As Integer)
      ' The caption list reference is stored as given. Count is kept separately, and nothing here
      ' ties it to Captions.Count. Choice starts as Cancelled, so a handler that never answers
      ' leaves the change cancelled.
      _Captions = NewCaptions
      _Count = NewCount
   End Sub
End Class
