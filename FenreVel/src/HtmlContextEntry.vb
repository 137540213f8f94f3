''' <summary>
''' One item of an additional context menu: a caption, the work that runs
''' it, an optional test that says when it applies, an optional group that
''' keeps its items together, and flags that say whether it needs a
''' selection and whether it needs a picture on the page.
''' </summary>
Public Class HtmlContextEntry
   ''' <summary>The word shown in the menu.</summary>
   Public ReadOnly Property Caption As String

   ''' <summary>The work that runs the item.</summary>
   Public ReadOnly Property Action As Action

   ''' <summary>The test that says when the item applies; Nothing when none was given.</summary>
   Public ReadOnly Property Wanted As Func(Of Boolean)

   ''' <summary>The group that keeps the item apart; empty if ungrouped.</summary>
   Public Property Group As String = ""

   ''' <summary>Whether the item needs a selection.</summary>
   Public Property NeedsSelection As Boolean = False

   ''' <summary>Whether the item needs a picture on the page.</summary>
   Public Property NeedsPicture As Boolean = False

   ''' <summary>
   ''' Creates the entry for the given menu word, the work that runs it, and
   ''' the optional test that says when it applies.
   ''' </summary>
   Public Sub New(ByVal NewCaption As String, ByVal NewAction As Action, Optional ByVal NewWanted As Func(Of Boolean) = Nothing)
      ' Group, NeedsSelection and NeedsPicture are not constructor parameters. Set them with an
      ' object initializer; otherwise they stay empty and False.
      _Caption = NewCaption
      _Action = NewAction
      ' An omitted test stays Nothing, so callers must check Wanted before invoking it.
      _Wanted = NewWanted
   End Sub
End Class
