''' <summary>
''' A file was changed, or maybe just confirmed to be as desired.
''' </summary>
Public NotInheritable Class AssetPointsStep : Inherits VideoStep

    ''' <summary>
    ''' AssetId picks the asset to change; the three From values must all still match it exactly,
    ''' and the three To values replace them.
    ''' </summary>
    Public ReadOnly Property AssetId As String
    Public ReadOnly Property FromName As String
    Public ReadOnly Property ToName As String
    Public ReadOnly Property FromSize As Long
    Public ReadOnly Property ToSize As Long
    Public ReadOnly Property FromLength As Instant
    Public ReadOnly Property ToLength As Instant

    Public Sub New(AssetId As String, FromName As String, FromSize As Long, FromLength As Instant, ToName As String, ToSize As Long, ToLength As Instant)
        Me.AssetId = AssetId
        Me.FromName = FromName
        Me.FromSize = FromSize
        Me.FromLength = FromLength
        Me.ToName = ToName
        Me.ToSize = ToSize
        Me.ToLength = ToLength

    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Found " & LayerRows.NameOfFile(ToName)
        End Get
    End Property

    Public Overrides Function Apply(Before As VideoProject) As EditResult(Of VideoProject)
        Dim Asset As VideoAsset = Before.AssetById(AssetId)
        ' An asset that is no longer listed makes the step Lost rather than adding it anew.
        If Asset Is Nothing Then Return EditResult(Of VideoProject).Lost("The video was expected to list the file " & FromName & " (" & AssetId & "), and it does not.")
        ' Any difference in name, size or length counts as a change made some other way, so the
        ' step is Lost.
        If Asset.Name <> FromName OrElse Asset.Size <> FromSize OrElse Asset.Length <> FromLength Then Return EditResult(Of VideoProject).Lost("The file " & AssetId & " was expected to be " & FromName & ", and it is " & Asset.Name & ".")
        ' Rebuilds the asset list in its existing order, giving the new file to the entry with
        ' this Id and passing every other entry through as it is.
        Return EditResult(Of VideoProject).Made(Before.WithAssets(Before.Assets.Select(Function(One) If(One.Id = AssetId, One.WithFile(ToName, ToSize, ToLength), One))))
    End Function

End Class
