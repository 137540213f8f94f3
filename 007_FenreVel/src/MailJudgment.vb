Public Class MailJudgment
End Class
