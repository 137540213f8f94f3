Imports System.IO
''' <summary>
''' The answer a stored mail file gives when asked what happened here: where
''' it was stored, its size and hash, the id and thread it was stamped with, whether it
''' carries an attachment, what it says in words, and whether anything went wrong.
''' </summary>
Public Class StoreResult
    ''' <summary>
    ''' Ok starts false, so a result that was never filled in reads as a failure.
    ''' </summary>
    Public Property Ok As Boolean = False
    Public Property RelativePath As String = ""
    Public Property Bytes As Long = 0
    Public Property Sha As String = ""

    ''' <summary>
    ''' Every text property starts empty rather than Nothing, so it can be read without a null
    ''' check.
    ''' </summary>
    Public Property MessageId As String = ""
    Public Property ThreadKey As String = ""
    Public Property HasAttachment As Boolean = False
    Public Property TextBody As String = ""
    Public Property Trouble As String = ""
    Public Property Already As Boolean = False

End Class
