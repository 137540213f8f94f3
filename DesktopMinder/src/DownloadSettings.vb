Imports FenreVel

''' <summary>
''' The one home for the transfer preferences: the speed the downloads and the sharing run
''' at, the port they are given, how long the sharing goes on for, how downloads behave after
''' a restart, and the connection the downloads are held to. They live in the preferences
''' file, in a section of their own.
''' </summary>
Public NotInheritable Class DownloadSettings

    ''' <summary>The place the settings are kept, as it is in the preferences book.</summary>
    Const Section = "Downloads"

    ''' <summary>The port downloads answer on when none is chosen.</summary>
    Public Const DefaultPort As Integer = 6881

    ''' <summary>The ratio a download is shared back with when no other is set.</summary>
    Public Const DefaultRatio As Double = 1

    ''' <summary>The length of time sharing is kept going for when none is set.</summary>
    Public Const DefaultHours As Integer = 24

    ''' <summary>The most downloads run at once when none has been given.</summary>
    Public Const DefaultFilesAtOnce As Integer = 3

    ''' <summary>Raised after a setting here is kept.</summary>
    Public Shared Event Changed()

    ''' <summary>How the sharing of a finished download comes to an end.</summary>
    Public Enum ShareModes As Integer
        Ratio = 0
        Hours = 1
        Always = 2
        Never = 3
    End Enum

#Region "Connection"

    ''' <summary>
    ''' The wording shown for no required connection, and for any VPN.
    ''' </summary>
    Public Const AnyConnection = "Any connection"
    Public Const AnyVpnChoice = "Any VPN"

    ''' <summary>
    ''' The wording a stored connection is shown under when it is not there at the time.
    ''' </summary>
    Public Shared Function NotConnectedLabel(Name As String) As String
        ' StoredFor finds the suffix by calling this with an empty name, so the added text
        ' must not depend on Name.
        Return Name & " (not connected)"
    End Function

#End Region

#Region "Transfers"

    ''' <summary>
    ''' The speed the transfers, to come and to go, run at, in kilobytes a second; zero is
    ''' no limit.
    ''' </summary>
    Public Shared Property DownloadKBps As Integer
        Get
            Return Number("DownloadKBps", 0, 0, 10000000)
        End Get
        Set(value As Integer)
            PutNumber("DownloadKBps", value, 0, 0, 10000000)
        End Set
    End Property

    Public Shared Property UploadKBps As Integer
        Get
            Return Number("UploadKBps", 0, 0, 10000000)
        End Get
        Set(value As Integer)
            PutNumber("UploadKBps", value, 0, 0, 10000000)
        End Set
    End Property

    Public Shared Property Port As Integer
        Get
            ' Ports below 1024 are never kept or returned; 80 becomes 1024.
            Return Number("Port", DefaultPort, 1024, 65535)
        End Get
        Set(value As Integer)
            PutNumber("Port", value, DefaultPort, 1024, 65535)
        End Set
    End Property

    Public Shared Property ShareMode As ShareModes
        Get
            ' A stored 7 clamps to 3 and reads as Never.
            Return CType(Number("ShareMode", 0, 0, 3), ShareModes)
        End Get
        Set(value As ShareModes)
            PutNumber("ShareMode", value, 0, 0, 3)
        End Set
    End Property

    ''' <summary>
    ''' The share ratio, stored as a number of tenths of it, written the same way every time
    ''' no matter where the comma or the point is set as the decimal.
    ''' </summary>
    Public Shared Property ShareRatio As Double
        Get
            ' Kept as tenths so the file never holds a culture-dependent decimal: 2.5 reads
            ' back from 25, and the 1 to 1000 range allows ratios from 0.1 to 100.
            Return Number("ShareRatioTenths", CInt(DefaultRatio * 10), 1, 1000) / 10
        End Get
        Set(value As Double)
            ' CInt rounds to the nearest tenth, halves going to even, so 1.25 is kept as 12
            ' and reads back as 1.2.
            PutNumber("ShareRatioTenths", CInt(value * 10), CInt(DefaultRatio * 10), 1, 1000)
        End Set
    End Property

    Public Shared Property ShareHours As Integer
        Get
            Return Number("ShareHours", DefaultHours, 1, 8760)
        End Get
        Set(value As Integer)
            PutNumber("ShareHours", value, DefaultHours, 1, 8760)
        End Set
    End Property

    Public Shared Property KeepSharing As Boolean
        Get
            Return Flag("KeepSharing", False)
        End Get
        Set(value As Boolean)
            PutFlag("KeepSharing", value, False)
        End Set
    End Property

    Public Shared Property ResumeUnfinished As Boolean
        Get
            Return Flag("ResumeUnfinished", False)
        End Get
        Set(value As Boolean)
            PutFlag("ResumeUnfinished", value, False)
        End Set
    End Property

    Public Shared Property FindPeersWidely As Boolean
        Get
            Return Flag("DhtAndExchange", True)
        End Get
        Set(value As Boolean)
            PutFlag("DhtAndExchange", value, True)
        End Set
    End Property

    Public Shared Property PreferEncryption As Boolean
        Get
            Return Flag("PreferEncryption", True)
        End Get
        Set(value As Boolean)
            PutFlag("PreferEncryption", value, True)
        End Set
    End Property

    Public Shared Property OpenThePort As Boolean
        Get
            Return Flag("OpenThePort", True)
        End Get
        Set(value As Boolean)
            PutFlag("OpenThePort", value, True)
        End Set
    End Property

    ''' <summary>
    ''' The most downloads that run together at once; zero means no limit.
    ''' </summary>
    Public Shared Property FilesAtOnce As Integer
        Get
            Return Number("FilesAtOnce", DefaultFilesAtOnce, 0, 999)
        End Get
        Set(value As Integer)
            PutNumber("FilesAtOnce", value, DefaultFilesAtOnce, 0, 999)
        End Set
    End Property

    ''' <summary>
    ''' The connection the downloads are held to, by name; empty for any connection.
    ''' </summary>
    Public Shared Property RequiredConnection As String
        Get
            Try
                ' Read directly rather than through Number. Any failure reads as an empty
                ' value, meaning any connection.
                Return Book().ValueOr(Section, "RequiredConnection", "").Trim()
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Put("RequiredConnection", If(value, "").Trim(), "")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Hands every one of these, as they stand here, to the transfers at once.
    ''' </summary>
    Public Shared Sub Apply()

        ' An exception at any step is swallowed, and the values after it are not handed over.
        Try
            ' Kilobytes to bytes: 500 becomes 512000, and zero stays zero, meaning no limit. A
            ' speed too big for the Integer the transfers take is held at the largest it can be.
            Torrenting.Limits.DownloadBytesPerSecond = CInt(Math.Min(CLng(DownloadKBps) * 1024L, Integer.MaxValue))
            Torrenting.Limits.UploadBytesPerSecond = CInt(Math.Min(CLng(UploadKBps) * 1024L, Integer.MaxValue))
            Torrenting.Limits.Mode = ShareMode
            Torrenting.Limits.SeedRatio = ShareRatio
            Torrenting.Limits.ShareHours = ShareHours
            Torrenting.Limits.KeepSharing = KeepSharing
            Torrenting.Limits.ResumeUnfinished = ResumeUnfinished
            Torrenting.Limits.FilesAtOnce = FilesAtOnce

            Torrenting.Limits.Port = Port
            Torrenting.Limits.FindPeersWidely = FindPeersWidely
            Torrenting.Limits.PreferEncryption = PreferEncryption
            Torrenting.Limits.OpenThePort = OpenThePort

            Torrenting.Limits.RequiredConnection = RequiredConnection
            ' Reconfigure runs only after every limit is assigned, so it sees the full set.
            ' GuardConnection comes after RequiredConnection is set.
            Torrenting.Reconfigure()
            Torrenting.GuardConnection()
        Catch ex As Exception

        End Try

    End Sub

#Region "Connection teaching"

    ''' <summary>
    ''' Whether the connection chosen for downloads is up this very minute, as a line to show
    ''' the person; empty when no connection is chosen.
    ''' </summary>
    Public Shared Function ConnectionStatus() As String

        Dim choice = RequiredConnection
        If choice = "" Then Return ""
        If NetworkGuard.IsAnyVpn(choice) Then
            If Not NetworkGuard.IsUp(choice) Then Return "Not connected: downloads are held until a VPN is."
            ' Any VPN will do; name the ones that are up.
            Dim up = NetworkGuard.VpnConnections()
            ' The chosen VPN counts as up, but no VPN is named, so no list is shown.
            If up.Count = 0 Then Return "Connected."
            ' For "Work", "B" and "C" this reads "Connected: Work and 2 others."
            Return "Connected: " &
                up(0) & If(up.Count > 1, " and " & (up.Count - 1).ToString() &
                If(up.Count = 2, " other", " others"), "") & "."
        End If
        Return If(NetworkGuard.IsUp(choice),
            "Connected.",
            "Not connected: downloads are held until it is.")

    End Function

    ''' <summary>
    ''' What is offered to the person to choose from: any connection, any VPN, the
    ''' connections there now, and the stored one marked as not connected when it is absent.
    ''' </summary>
    Public Shared Function ConnectionChoices() As List(Of String)

        Dim choices As New List(Of String) From {AnyConnection, AnyVpnChoice}

        Dim stored = RequiredConnection

        Dim live = NetworkGuard.Connections()
        choices.AddRange(live)

        ' The any-VPN marker is never offered as a named connection. Live names are matched
        ' ignoring case, so a stored name in different case is not listed twice.
        If stored <> "" AndAlso Not NetworkGuard.IsAnyVpn(stored) AndAlso
                Not live.Any(Function(N) String.Equals(N, stored, StringComparison.OrdinalIgnoreCase)) Then
            ' The stored connection is not there now; keep it offered.
            choices.Add(NotConnectedLabel(stored))
        End If

        Return choices

    End Function

    ''' <summary>
    ''' The value to store for what the person chose.
    ''' </summary>
    Public Shared Function StoredFor(Chosen As String) As String

        If Chosen Is Nothing OrElse Chosen = AnyConnection Then Return ""
        ' The stored marker differs from the shown wording. ChoiceFor maps it back through
        ' NetworkGuard.IsAnyVpn, not by comparing it with AnyVpnChoice.
        If Chosen = AnyVpnChoice Then Return "*Any VPN"

        Dim suffix As String = NotConnectedLabel("")
        ' The length test stops a bare " (not connected)" from turning into an empty value,
        ' which would mean any connection. Any choice ending in the suffix is stripped, so
        ' "Home (not connected)" is stored as "Home".
        If Chosen.EndsWith(suffix, StringComparison.Ordinal) AndAlso Chosen.Length > suffix.Length Then
            ' A connection not there now, without its label.
            Return Chosen.Substring(0, Chosen.Length - suffix.Length)
        End If

        Return Chosen

    End Function

    ''' <summary>
    ''' What is shown for a stored value.
    ''' </summary>
    Public Shared Function ChoiceFor(Stored As String) As String

        If String.IsNullOrEmpty(Stored) Then Return AnyConnection
        If NetworkGuard.IsAnyVpn(Stored) Then Return AnyVpnChoice
        Dim match = NetworkGuard.Connections().FirstOrDefault(
            Function(N) String.Equals(N, Stored, StringComparison.OrdinalIgnoreCase))
        If match IsNot Nothing Then Return match
        Return NotConnectedLabel(Stored)

    End Function

    ''' <summary>
    ''' What state the port is known to be in, as a line to show the person.
    ''' </summary>
    Public Shared Function PortStatus() As String

        Dim portNumber = Port
        If Not OpenThePort Then
            ' The router is not asked to open the port.
            Return "Port " & portNumber.ToString() &
                ": the router is not being asked to open it, so downloads are slower unless you opened it yourself."
        End If

        ' The router's answer is only consulted when it is being asked to open the port.
        Select Case Torrenting.PortState
            Case Torrenting.PortStates.Open
                Return "Port " & portNumber.ToString() & ": open through the router."
            Case Torrenting.PortStates.Closed
                Return "Port " & portNumber.ToString() & ": closed; downloads still work, slower."
            Case Torrenting.PortStates.Asking
                Return "Port " & portNumber.ToString() & ": asking the router..."
            Case Else
                Return "Port " & portNumber.ToString() & ": not known yet; it is found out while something is downloading."
        End Select

    End Function

#End Region

    ''' <summary>
    ''' The file the preferences are kept in.
    ''' </summary>
    Private Shared Function Book() As IniFile
        ' A new IniFile is opened on each call, so every read and write goes to the file as it
        ' is now.
        Return New IniFile(Preferences.FilePath)
    End Function

    Private Shared Function Number(Key As String, Otherwise As Integer, Lowest As Integer,
                             Highest As Integer) As Integer
        Try
            Dim Found As Integer
            ' Invariant culture, as in PutNumber. A missing or unparsable value gives
            ' Otherwise, which is not clamped.
            If Integer.TryParse(Book().ValueOr(Section, Key, ""), Globalization.NumberStyles.Integer,
                               Globalization.CultureInfo.InvariantCulture, Found) Then
                ' Out-of-range values are pulled to the nearest bound, so 70000 reads back as
                ' 65535.
                Return Math.Max(Lowest, Math.Min(Highest, Found))
            End If
        Catch ex As Exception
        End Try
        Return Otherwise
    End Function

    Private Shared Function Flag(Key As String, Otherwise As Boolean) As Boolean
        Try
            Return Book().BoolValue(Section, Key, Otherwise)
        Catch ex As Exception
            Return Otherwise
        End Try
    End Function

    Private Shared Sub Put(Key As String, Value As String, Otherwise As String)

        Try
            Dim Disk = Book()
            ' When the file could not be read, nothing is written, and Apply and Changed do
            ' not run.
            If Disk.ReadFailed Then Return
            ' A value equal to its default is removed rather than written, so the file holds
            ' only what differs from the defaults. The value is compared after trimming or
            ' clamping.
            If Value = Otherwise Then
                Disk.Remove(Section, Key)
            Else
                Disk.Value(Section, Key) = Value
            End If
            ' The folder may not exist before the first save.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Preferences.FilePath))
            ' A failed save returns before Apply and Changed, so listeners only hear of values
            ' that reached the file.
            If Not Disk.Save(True) Then Return
        Catch ex As Exception
            Return
        End Try

        ' Every single setting kept re-applies the whole set, so setting several properties in
        ' turn runs Apply once for each.
        Apply()
        RaiseEvent Changed()

    End Sub

    Private Shared Sub PutNumber(Key As String, Value As Integer, Otherwise As Integer,
                             Lowest As Integer, Highest As Integer)
        Put(Key, Math.Max(Lowest, Math.Min(Highest, Value)).ToString(Globalization.CultureInfo.InvariantCulture),
            Otherwise.ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    Private Shared Sub PutFlag(Key As String, Value As Boolean, Otherwise As Boolean)
        Put(Key, If(Value, "True", "False"), If(Otherwise, "True", "False"))
    End Sub

    ''' <summary>
    ''' Only shared members; this is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
