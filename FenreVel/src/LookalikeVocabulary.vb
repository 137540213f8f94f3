''' <summary>
''' The domains a mailbox knows, each with how it came to be known (KnownFrom): the owner's own,
''' the contacts', the allowed senders', the ones written to, and brands. A domain is kept as its
''' registrable part, lower case; the first way it became known, other than Written, stands.
''' </summary>
Public Class LookalikeVocabulary

    Private ReadOnly Known As New Dictionary(Of String, KnownFrom)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Learns the domain of an address, or a bare host.</summary>
    Public Sub Learn(Said As String, From As KnownFrom)
        If String.IsNullOrWhiteSpace(Said) Then Return
        Dim Host As String = If(Said.Contains("@"c), DomainFold.HostOf(Said), Said.Trim())
        Dim Domain As String = DomainFold.Registrable(Host).ToLowerInvariant()
        If Domain = "" Then Return
        Dim Had As KnownFrom
        ' Having written to a domain never outranks knowing it another way.
        If Not Known.TryGetValue(Domain, Had) OrElse (Had = KnownFrom.Written AndAlso From <> KnownFrom.Written) Then Known(Domain) = From
    End Sub

    ''' <summary>How a domain is known; Nothing when it is not, or only written to.</summary>
    Public Function Vouches(Domain As String) As KnownFrom?
        Dim Had As KnownFrom
        If Known.TryGetValue(If(Domain, "").Trim(), Had) AndAlso Had <> KnownFrom.Written Then Return Had
        Return Nothing
    End Function

    ''' <summary>The domains known other than by writing to them, with how each is known.</summary>
    Public Function Vouched() As List(Of KeyValuePair(Of String, KnownFrom))
        Return Known.Where(Function(K) K.Value <> KnownFrom.Written).ToList()
    End Function
End Class
