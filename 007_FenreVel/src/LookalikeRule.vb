Public Class LookalikeRule
End Class
