' Carries the settings for one update run as plain properties with no validation: where the
' install lives, the update list address, a progress callback taking a number and a text, a
' cancellation token, a look-only switch and the key material. The constructor supplies defaults,
' so a caller sets only what differs.
Imports System.Threading

Public NotInheritable Class UpdateOptions

    Public Sub New()
        ' Install starts empty, while ListAddress and Progress stay Nothing and Token stays the
        ' default CancellationToken, which can never be cancelled, until a caller sets them.
        Install = ""
        Key = "Desktop_Minder"
        ' The public key defaults to UpdateKeys.PublicKey and can be replaced per run by setting
        ' this property.
        PublicKey = UpdateKeys.PublicKey
    End Sub

    Public Property Install As String
        Get
            Return _Install
        End Get
        Set(value As String)
            _Install = value
        End Set
    End Property
    Dim _Install As String

    Public Property Key As String
        Get
            Return _Key
        End Get
        Set(value As String)
            _Key = value
        End Set
    End Property
    Dim _Key As String

    Public Property ListAddress As Uri
        Get
            Return _ListAddress
        End Get
        Set(value As Uri)
            _ListAddress = value
        End Set
    End Property
    Dim _ListAddress As Uri

    Public Property Progress As Action(Of Integer, String)
        Get
            Return _Progress
        End Get
        Set(value As Action(Of Integer, String))
            _Progress = value
        End Set
    End Property
    Dim _Progress As Action(Of Integer, String)

    Public Property Token As CancellationToken
        Get
            Return _Token
        End Get
        Set(value As CancellationToken)
            _Token = value
        End Set
    End Property
    Dim _Token As CancellationToken

    Public Property LookOnly As Boolean
        Get
            Return _LookOnly
        End Get
        Set(value As Boolean)
            _LookOnly = value
        End Set
    End Property
    Dim _LookOnly As Boolean

    Public Property PublicKey As String
        Get
            Return _PublicKey
        End Get
        Set(value As String)
            _PublicKey = value
        End Set
    End Property
    Dim _PublicKey As String
    'When you say process the update, you say where it is stored and give a way to stop it

End Class
