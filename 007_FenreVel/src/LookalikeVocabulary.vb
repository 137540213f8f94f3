Public Class LookalikeVocabulary
End Class
