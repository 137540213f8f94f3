Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Public NotInheritable Class NetworkGuard

    ''' <summary>
    ''' The name a network rule stores when it means "any VPN", whatever the
    ''' adapter happens to be called now.
    ''' </summary>
    Public Const AnyVpn As String = "*Any VPN"

    Private Sub New()
    End Sub

    Public Shared Function IsAnyVpn(ByVal Stored As String) As Boolean
        ' Nothing and whitespace around the name are tolerated, so " *any vpn " matches.
        Return String.Equals(If(Stored, "").Trim(), AnyVpn, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function Awaited(ByVal Stored As String) As String
        Return If(IsAnyVpn(Stored), "a VPN", If(Stored, ""))
    End Function

    Public Shared Function NotConnected(ByVal Stored As String) As String
        Return If(IsAnyVpn(Stored), "no VPN is connected", Stored & " is not connected")
    End Function

    Public Shared Property Probe As Func(Of String, Boolean) = AddressOf RealIsUp

    Private Shared Source_ As Func(Of IEnumerable(Of AdapterFacts)) = AddressOf ReadAdapters

    ''' <summary>
    ''' What really reads the machine's adapters. In the app it lists every
    ''' one; a test can set this to hand over a fixed set of facts so the
    ''' real read, the cache above it, and the "any VPN" look-up are all
    ''' exercised for real, with only the OS part removed. Setting it to
    ''' Nothing puts the real read back.
    ''' </summary>
    Public Shared Property AdapterSource As Func(Of IEnumerable(Of AdapterFacts))
        Get
            Return Source_
        End Get
        Set(ByVal Value As Func(Of IEnumerable(Of AdapterFacts)))
            ' Nothing brings back the real read. The cache is dropped so facts from the old source
            ' are not served.
            Source_ = If(Value, New Func(Of IEnumerable(Of AdapterFacts))(AddressOf ReadAdapters))
            Forget()
        End Set
    End Property

    Public Shared Custom Event Changed As Action
        AddHandler(ByVal Value As Action)
            SyncLock Gate
                Handlers = CType([Delegate].Combine(Handlers, Value), Action)
            End SyncLock
            Wire()
        End AddHandler
        RemoveHandler(ByVal Value As Action)
            SyncLock Gate
                Handlers = CType([Delegate].Remove(Handlers, Value), Action)
            End SyncLock
        End RemoveHandler
        RaiseEvent()
            ' The handlers are copied under the lock and run outside it. A handler can then add or
            ' remove handlers without deadlocking. One added during the run is not called this
            ' time.
            Dim Current As Action
            SyncLock Gate
                Current = Handlers
            End SyncLock
            If Current IsNot Nothing Then Current.Invoke()
        End RaiseEvent
    End Event

    Private Shared ReadOnly Gate As New Object()
    Private Shared Seen As List(Of Found) = Nothing
    Private Shared SeenAt As Long = 0
    ' Only ever ask the machine once however many times something asks.
    ' The answer is kept for a moment.
    Private Const KeepFor As Integer = 700

    Private Shared Wired As Boolean = False
    Private Shared Handlers As Action

    Private NotInheritable Class Found
        Public Name As String = ""
        Public LooksLikeVpn As Boolean = False
        Public IsVpn As Boolean = False
    End Class

    ''' <summary>
    ''' Everything the read needs to know about one adapter. Filled in once
    ''' from the machine, or by hand in a test.
    ''' </summary>
    Public NotInheritable Class AdapterFacts
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Kind As NetworkInterfaceType = NetworkInterfaceType.Unknown
        Public Property IsUp As Boolean = False
        Public Property Addresses As IPAddress() = Array.Empty(Of IPAddress)()
    End Class

    Public Shared Sub Raise()
        ' The cache is dropped first so that handlers reading Connections see the new state, not a
        ' list up to KeepFor old.
        Forget()
        ' If a handler throws, the handlers after it in the list do not run, and the exception
        ' goes no further.
        Try
            RaiseEvent Changed()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub Wire()
        SyncLock Gate
            ' Only the first subscriber hooks NetworkChange. The hooks stay in place even after
            ' every handler is removed.
            If Wired Then Return
            Wired = True
        End SyncLock
        Try
            AddHandler NetworkChange.NetworkAddressChanged, Sub(ByVal Sender As Object, ByVal E As EventArgs) Raise()
            AddHandler NetworkChange.NetworkAvailabilityChanged,
                       Sub(ByVal Sender As Object, ByVal E As NetworkAvailabilityEventArgs) Raise()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub Forget()
        SyncLock Gate
            Seen = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every network connection on this PC, VPNs first so the likeliest one is
    ''' right at the top and easy to pick by clicking.
    ''' </summary>
    Public Shared Function Connections() As List(Of String)
        Dim Found_ As List(Of Found) = Listing()
        ' True sorts before False, so the likely VPNs come first, each group in current-culture
        ' order.
        Return Found_ _
            .OrderByDescending(Function(F) F.LooksLikeVpn) _
            .ThenBy(Function(F) F.Name, StringComparer.CurrentCultureIgnoreCase) _
            .Select(Function(F) F.Name).ToList()
    End Function

    Public Shared Function VpnConnections() As List(Of String)
        Return Listing().Where(Function(F) F.IsVpn) _
                        .Select(Function(F) F.Name) _
                        .OrderBy(Function(N) N, StringComparer.CurrentCultureIgnoreCase).ToList()
    End Function

    Public Shared Function IsUp(ByVal Name As String) As Boolean
        ' A rule that names no connection is always treated as connected.
        If String.IsNullOrEmpty(Name) Then Return True
        Try
            ' A probe that throws counts as not connected.
            Return Probe(Name)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function RealIsUp(ByVal Name As String) As Boolean
        ' "Any VPN connection" is waiting for a thing with a meaning, so it has
        ' to look at what a thing is and not merely how it happens to be
        ' called today.
        If IsAnyVpn(Name) Then Return Listing().Any(Function(F) F.IsVpn)
        ' The match is exact apart from case. Unlike IsAnyVpn, the name is not trimmed.
        Return Listing().Any(Function(F) String.Equals(F.Name, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Whether one part of a name appears in it. Case does not come into it
    ''' because names are re-cased all over the place.
    ''' </summary>
    Private Shared Function Has(ByVal Text As String, ByVal Word As String) As Boolean
        Return If(Text, "").IndexOf(Word, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Whether a thing's name and background alone give it away as a VPN.
    ''' </summary>
    Private Shared Function LooksLikeAVpn(ByVal Name As String, ByVal Description As String,
                                          ByVal Kind As NetworkInterfaceType) As Boolean
        ' This test is looser than IsAVpn. A Tunnel-kind adapter such as Teredo sorts with the
        ' VPNs in Connections, yet IsAVpn turns it down, so it never satisfies "any VPN".
        If Kind = NetworkInterfaceType.Tunnel Then Return True
        Return LooseWords.Any(Function(W) Has(Name, W) OrElse Has(Description, W))
    End Function

    ''' <summary>
    ''' Whether an adapter is really a VPN connection.
    ''' </summary>
    Public Shared Function IsAVpn(ByVal Name As String, ByVal Description As String,
                                  ByVal Kind As NetworkInterfaceType) As Boolean
        ' The "not a VPN" words are checked first and win over everything below. For example,
        ' "vEthernet (WireGuard)" is not a VPN, because "vEthernet" is found before "WireGuard" is
        ' looked at.
        If NotVpnWords.Any(Function(W) Has(Name, W) OrElse Has(Description, W)) Then Return False
        If VpnWords.Any(Function(W) Has(Name, W) OrElse Has(Description, W)) Then Return True
        ' TAP must be a whole word here. LooseWords matches "TAP" anywhere in a name.
        If TapWord.IsMatch(If(Name, "")) OrElse TapWord.IsMatch(If(Description, "")) Then Return True
        ' A PPP link on its own is not enough. It also has to name one of the VPN protocols.
        If Kind = NetworkInterfaceType.Ppp AndAlso
           DialInWords.Any(Function(W) Has(Name, W) OrElse Has(Description, W)) Then Return True
        Return False
    End Function

    Private Shared Function IsReal(ByVal Address As IPAddress) As Boolean
        If Address Is Nothing Then Return False
        ' IPv6 is ignored, so a connection with only IPv6 addresses is never listed.
        If Address.AddressFamily <> AddressFamily.InterNetwork Then Return False
        If IPAddress.IsLoopback(Address) Then Return False
        Dim Bytes As Byte() = Address.GetAddressBytes()
        ' Addresses in 169.254.x.x are link-local. An adapter that holds only such addresses
        ' counts as not connected.
        Return Bytes(0) <> 169 OrElse Bytes(1) <> 254
    End Function

    Private Shared Function ReadAdapters() As IEnumerable(Of AdapterFacts)
        Dim Gotten As New List(Of AdapterFacts)()
        For Each NI As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            Try
                ' A thing says it is up before the addresses are so much as
                ' asked for: a thing the OS has switched off gives out its things
                ' when they are first asked for, so asking rouses that thing's
                ' own piece of code, which has less and less reason to be there
                ' while the thing was never in any way or sense up.
                Dim Facts As New AdapterFacts With {
                    .Name = NI.Name,
                    .Description = NI.Description,
                    .Kind = NI.NetworkInterfaceType,
                    .IsUp = (NI.OperationalStatus = OperationalStatus.Up)
                }
                If Facts.IsUp Then
                    Facts.Addresses = NI.GetIPProperties().UnicastAddresses _
                        .Where(Function(A) A.Address.AddressFamily = AddressFamily.InterNetwork) _
                        .Select(Function(A) A.Address).ToArray()
                End If
                Gotten.Add(Facts)
            Catch ex As Exception
            End Try
        Next
        Return Gotten
    End Function

    ''' <summary>
    ''' Asking the machine on every occasion would be a mistake because it can
    ''' be slow, and of no benefit because the answer does not change within
    ''' the time it takes to ask.
    ''' </summary>
    Private Shared Function Listing() As List(Of Found)
        SyncLock Gate
            ' The list handed back is the cached one itself, so callers only read it and never
            ' change it. TickCount64 does not go backwards when the clock is changed, so an answer
            ' is at most KeepFor milliseconds old.
            If Seen IsNot Nothing AndAlso FenreVel.Net48.TickCount64 - SeenAt < KeepFor Then Return Seen
        End SyncLock

        ' The read runs outside the lock, so two callers arriving together may both read the
        ' machine, and the later one's list is the one kept.
        Dim Gotten As New List(Of Found)()
        Try
            ' If the source itself throws partway, the adapters gathered before that are still
            ' cached and returned as the whole answer.
            For Each F As AdapterFacts In AdapterSource.Invoke()
                Try
                    If Not F.IsUp Then Continue For
                    If F.Kind = NetworkInterfaceType.Loopback Then Continue For
                    If Not F.Addresses.Any(Function(A) IsReal(A)) Then Continue For
                    Gotten.Add(New Found With {.Name = F.Name,
                                               .LooksLikeVpn = LooksLikeAVpn(F.Name, F.Description, F.Kind),
                                               .IsVpn = IsAVpn(F.Name, F.Description, F.Kind)})
                Catch ex As Exception
                    ' One broken adapter doesn't throw off a list of the rest
                End Try
            Next
        Catch ex As Exception
        End Try
        SyncLock Gate
            Seen = Gotten
            SeenAt = FenreVel.Net48.TickCount64
        End SyncLock
        Return Gotten
    End Function

    Private Shared ReadOnly DialInWords As String() = {"SSTP", "L2TP", "PPTP", "IKEv2"}

    Private Shared ReadOnly LooseWords As String() = {
        "WireGuard", "Wintun", "TAP", "OpenVPN", "NordLynx",
        "Proton", "Surfshark", "VPN", "Tunnel"
    }

    Private Shared ReadOnly NotVpnWords As String() = {
        "Teredo", "6to4", "ISATAP", "IP-HTTPS", "Hyper-V", "vEthernet", "Virtual Switch", "Bluetooth", "Tailscale"
    }

    Private Shared ReadOnly VpnWords As String() = {
        "WireGuard", "Wintun", "OpenVPN", "NordLynx", "Proton", "Surfshark",
        "VPN", "Mullvad", "Windscribe", "Lightway", "Private Internet Access"
    }

    Private Shared ReadOnly TapWord As New System.Text.RegularExpressions.Regex(
        "\bTAP\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.CultureInvariant)

End Class
