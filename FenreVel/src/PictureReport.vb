' One contact's account of a possible new picture on the web — the same picture turning
' out not to be current at home, arriving to ask whether to bring it in.
Public Class PictureDispute
    ' The contact this concerns.
    Public Property Card As Contact

    ' The web address the picture is at.
    Public Property Address As String = ""

    ' The picture that was found there, in full.
    Public Property Bytes As Byte()

    ' The fingerprint of that picture.
    Public Property Print As String = ""

    ' When this picture was first seen arriving.
    Public Property Since As Date = Nothing
End Class

' The account of one effort to bring in pictures that only exist on the web — what got
' brought in, what was already current, and what could not be had, counted so the caller
' can say it plainly instead of checking every person one at a time.
' The library makes no sound and opens no dialog; the caller decides how to speak it.
Public Class PictureReport
    ' Web-only pictures the library wanted to bring in at all.
    Public Property Total As Integer

    ' Brought in on the spot, these many.
    Public Property Brought As Integer

    ' Found to be already current in the library, needing no bringing in.
    Public Property Current As Integer

    ' Possibly-new pictures found on the web, each placed with its contact to be asked about.
    Public ReadOnly Property Disputed As New List(Of PictureDispute)

    ' Pictures tried that proved unreadable, and could not be had.
    Public ReadOnly Property Missed As New List(Of String)

    ' Whether the effort was stopped before going through them all.
    Public Property Canceled As Boolean

    ' The result in words.
    Public ReadOnly Property Summary As String
        Get
            ' A zero Total ends the summary here, whatever Current, Disputed or Missed hold.
            If Total = 0 Then Return "No picture is only on the web."

            ' Brought is always said, even at zero, so the later parts can each begin with a
            ' semicolon. One reads "1 picture brought in" and none reads "0 pictures brought in".
            Dim Text As String = $"{Brought} picture{If(Brought = 1, "", "s")} brought in"
            If Current > 0 Then Text &= $"; {Current} already current"
            ' Disputed and Missed are counted from their lists, so adding an entry is all it takes
            ' to report it.
            If Disputed.Count > 0 Then Text &= $"; {Disputed.Count} {If(Disputed.Count = 1, "has", "have")} a new picture on the web that will be asked about when opened"
            If Missed.Count > 0 Then Text &= $"; {Missed.Count} could not be had and stay on the web"
            ' A stop only adds a note at the end and changes no count.
            If Canceled Then Text &= "; stopped before the rest"
            Return Text
        End Get
    End Property
End Class
