''' <summary>
''' A change of a picture's tags, kept in the picture's history beside the changes of its pixels.
''' The layers stay as they are; the tags of the picture are the opened ones with every tag step
''' taken since laid over them (<see cref="PictureTags.Folded"/>).
''' </summary>
Public NotInheritable Class TagsStep

    Implements IEditStep(Of PictureLayers)

    ''' <summary>
    ''' The tags this step sets, name to value; "" takes a tag out.
    ''' </summary>
    Public ReadOnly Property Fields As IReadOnlyDictionary(Of String, String)

    ''' <param name="Fields">The tags that changed, with their new values</param>
    Public Sub New(Fields As IDictionary(Of String, String))

        ' A copy is kept, so the caller's set can change without changing the step.
        Me.Fields = New Dictionary(Of String, String)(If(Fields, New Dictionary(Of String, String)), StringComparer.OrdinalIgnoreCase)

    End Sub

    Public ReadOnly Property Summary As String Implements IEditStep(Of PictureLayers).Summary
        Get
            ' One tag is named; more are counted. For example "Title set" or "3 tags changed".
            If Fields.Count = 1 Then
                Dim Only = Fields.First()
                Return If(Only.Value = "", $"{Only.Key} cleared", $"{Only.Key} set")
            End If
            Return $"{Fields.Count} tags changed"
        End Get
    End Property

    Public Function Apply(Before As PictureLayers) As EditResult(Of PictureLayers) Implements IEditStep(Of PictureLayers).Apply

        ' The pixels are not touched, so the layers come back as they were.
        Return EditResult(Of PictureLayers).Made(Before)

    End Function

End Class
