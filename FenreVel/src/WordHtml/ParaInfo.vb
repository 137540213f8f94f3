Namespace WordHtml

    ''' <summary> What classifying a block paragraph leaves behind. </summary>
    Friend NotInheritable Class ParaInfo
        Public StyleId As String = ""
        Public Level As Integer
        Public NumId As Integer
        Public Ilvl As Integer
        Public IsList As Boolean
        ''' <summary>
        ''' Strings start empty and ListTag as "ul", so unset fields are never Nothing.
        ''' </summary>
        Public ListTag As String = "ul"
    End Class

End Namespace
