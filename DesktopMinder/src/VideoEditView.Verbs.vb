Imports System.IO

Partial Public Class VideoEditView

    ' Lets the view do the verb on its session: the returned words are why
    ' the verb could not be done ("" if it was done). A failure is never
    ' lost silently: it is shown in the note line, and until the problem is
    ' cleared a central handler can see what was refused in it
    Private Refusal As String = ""

    Public Function Perform(ByVal Plan As VerbPlan) As String
        If Session_ Is Nothing Then Return "There is no video."
        ' Nothing as the plan is refused. An Ok plan is taken by the session, whose "" means done.
        ' Otherwise the plan's own reason is the refusal.
        Dim Refused As String = If(Plan Is Nothing, "That cannot be done.", If(Plan.Ok, Session_.Take(Plan.Doing, Nothing), Plan.Why))
        If Refused <> "" Then
            Refusal = Refused
            Note = Refused
        ElseIf Refusal <> "" AndAlso Note = Refusal Then
            ' A verb done later clears the refusal it left on the note line
            ' (other words are left alone)
            Refusal = ""
            Note = ""
        End If
        Return Refused
    End Function

    ' Lets a central handler tell the view that a problem is seen to:
    ' the refusal goes off the note line if it is still showing there
    Public Sub ClearRefusal()
        If Refusal <> "" AndAlso Note = Refusal Then Note = ""
        Refusal = ""
    End Sub

    ''' <summary>
    ''' This takes two paths and is not the playhead's Moved(). Paths that are the same file
    ''' ignoring case count as already moved. The folder is made first, and File.Move throws if Into
    ''' already exists. Any failure comes back as words, never as an exception.
    ''' </summary>
    Private Shared Function Moved(ByVal From As String, ByVal Into As String) As String
        Try
            If String.Equals(Path.GetFullPath(From), Path.GetFullPath(Into), StringComparison.OrdinalIgnoreCase) Then Return ""
            Directory.CreateDirectory(Path.GetDirectoryName(Into))
            File.Move(From, Into)
            Return ""
        Catch Troubled As Exception
            Return "The new file could not be put in the video's folder: " & Troubled.Message
        End Try
    End Function

    ' Asking to make the final film
    Public Sub AskPublish()
        RaiseEvent PublishAsked()
    End Sub

End Class
