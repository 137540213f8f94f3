Imports System.Threading.Tasks

''' <summary>
''' A document that the <see cref="FindDialog"/> searches and replaces in: a text box,
''' a page, a code editor or a web page. The dialog is handed one by whoever opens it
''' and lets go of it (Dispose) when it closes.
''' </summary>
Public Interface IFindTarget
    Inherits IReadTarget, IDisposable

    ''' <summary>The document was locked or unlocked for editing.</summary>
    Event LockChanged As EventHandler

    ''' <summary>The text changed, so what was found before may no longer stand.</summary>
    Event TextEdited As EventHandler

    ''' <summary>The document is gone (closed or disposed); nothing more is asked of it.</summary>
    ReadOnly Property IsGone As Boolean

    ''' <summary>The document can only be read, so nothing is replaced.</summary>
    ReadOnly Property IsLocked As Boolean

    ''' <summary>Line breaks do not count in the text (a page), so a pattern never spans one.</summary>
    ReadOnly Property IgnoresBreaks As Boolean

    ''' <summary>The form the document is on, which owns the dialog.</summary>
    ReadOnly Property OwnerForm As Form

    ''' <summary>Where the document is on the screen, so the dialog can keep out of its way.</summary>
    ReadOnly Property ScreenBounds As Rectangle

    ''' <summary>How many matches are painted right now.</summary>
    ReadOnly Property Marked As Integer

    ''' <summary>Puts the words in place of one match; False when it was not replaced.</summary>
    Function ReplaceAsync(Span As TextSpan, With_ As String) As Task(Of Boolean)

    ''' <summary>
    ''' Puts each of the words in place of its match, as one edit, and leaves the caret at
    ''' CaretAt; hands back how many were replaced.
    ''' </summary>
    Function ReplaceAllAsync(Spans As IList(Of TextSpan), With_ As IList(Of String), CaretAt As Integer) As Task(Of Integer)

End Interface
