''' <summary>One spam-mark hit: the class it hit plus the entry that hit it. InName marks a subject-word match found in the sender's display name.</summary>
Public Class SpamMarkHit
    Public Property Kind As SpamMark = SpamMark.Address
    Public Property What As String = ""
    Public Property InName As Boolean = False

    ''' <summary>The explanation the program prints when it sets the mail to a basket because of this hit. InName only ever belongs with a subject hit, so it stands on its own there.</summary>
    Public ReadOnly Property Because As String
        Get
            ' Any kind not listed here, Address included, takes the sender wording.
            Select Case Kind
                Case SpamMark.Domain
                    Return What & " is a domain you marked as spam"
                Case SpamMark.Subject
                    ' InName is read only under Subject. Set on any other kind, it changes
                    ' nothing.
                    If InName Then Return "the sender's name has """ & What & """ in it, which you marked as spam"
                    Return "the subject has """ & What & """ in it, which you marked as spam"
                Case SpamMark.List
                    Return "it came through the mailing list " & What & ", which you marked as spam"
                Case SpamMark.Body
                    Return "the message has """ & What & """ in it, which you marked as spam"
                Case Else
                    Return What & " is a sender you marked as spam"
            End Select
        End Get
    End Property

End Class
