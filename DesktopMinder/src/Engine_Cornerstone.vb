''' <summary>What keeps an engine from working right now.</summary>
Public Enum EngineStanding
    ''' <summary>Nothing keeps it from working now. Staying current is normal.</summary>
    Ready
    ''' <summary>Needs the go-ahead, other than being signed in. Staying current is held back for now.</summary>
    Blocked
    ''' <summary>Needs a sign-in of its own, set up once. Staying current is held back until it is signed in.</summary>
    SignIn
    ''' <summary>The program does not have what is needed. Staying current is held back.</summary>
    Missing
End Enum

''' <summary>One action an engine can offer in Setup's list.</summary>
Public NotInheritable Class EngineVerb
    ''' <summary>The wording shown in the list.</summary>
    Public Property Caption As String = ""
    ''' <summary>What it does.</summary>
    Public Property Does As Action
    ''' <summary>Whether it can be used now.</summary>
    Public Property Enabled As Boolean = True
    ''' <summary>What is said when it is pointed at.</summary>
    Public Property Tip As String = ""
End Class

''' <summary>The one thing an engine itself wants said in Setup.</summary>
Public NotInheritable Class EngineNotice
    ''' <summary>The words.</summary>
    Public Property Text As String = ""
    ''' <summary>The actions offered with it, shown in that order.</summary>
    Public ReadOnly Property Actions As New List(Of EngineVerb)
End Class

''' <summary>What one keeping-current pass says about itself.</summary>
Public NotInheritable Class EngineReport
    ''' <summary>The goal was reached.</summary>
    Public Property Ok As Boolean = False
    ''' <summary>Some parts did not happen, and the rest was still done.</summary>
    Public Property [Partial] As Boolean = False
    ''' <summary>Not worth doing right now. That is not a try and not a failure.</summary>
    Public Property Skipped As Boolean = False
    ''' <summary>Words on what went wrong, in a single line; can be "".</summary>
    Public Property Trouble As String = ""
    ''' <summary>Whether the trouble came from needing to sign in again.</summary>
    Public Property NeedsSignIn As Boolean = False
    ''' <summary>Whether the trouble came from there being no internet.</summary>
    Public Property Offline As Boolean = False
    ''' <summary>The pass was stopped in the middle of it.</summary>
    Public Property Canceled As Boolean = False
    ''' <summary>When it was done.</summary>
    Public Property At As Date
End Class
