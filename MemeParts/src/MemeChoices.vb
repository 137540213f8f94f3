''' <summary>The choices the user made before: the colours picked, the preferred
''' canvas, and the rule words written for each letter of the script. They are
''' saved so the next session starts with them.</summary>
Public NotInheritable Class MemeChoices

    ''' <summary>True once colours have been chosen and saved.</summary>
    Public Property Colors As Boolean = False
    ''' <summary>
    ''' Copied from the last remembered look and possibly empty; Apply lays them over a look only
    ''' when Colors is True.
    ''' </summary>
    Public Property Color1 As String = ""
    Public Property Color2 As String = ""
    Public Property Gradient As Boolean = False
    ''' <summary>The preferred canvas: tall, square or wide.</summary>
    Public Property Canvas As String = ""
    ''' <summary>The rule words, by key.</summary>
    Public Property Letters As Dictionary(Of String, String) = New Dictionary(Of String, String)()

End Class
