Imports System.Diagnostics.CodeAnalysis

''' <summary>
''' Carries HTML clipboard contents out to the WysiwygEditor's Paste event.
''' </summary>
Public NotInheritable Class HtmlPasteEventArgs
    Inherits EventArgs

    Public Sub New(Clip As HtmlClip, OnGround As Boolean)
        ' The clip is stored by reference, so a handler sees and changes the caller's instance.
        Me.Clip = Clip
        Me.OnGround = OnGround
    End Sub

    Public ReadOnly Property Clip As HtmlClip

    Public ReadOnly Property OnGround As Boolean

    ''' <summary>
    ''' Did the Paste event handle it? False leaves the default behavior.
    ''' </summary>
    Public Property Handled As Boolean

End Class
