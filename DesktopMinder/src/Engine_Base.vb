Imports System.Globalization
Imports System.IO
Imports FenreVel

''' <summary>The base of every engine. This is where the pace and the backoff after a failure are kept.</summary>
Public MustInherit Class Engine_Base
#Region " Contract "

    ''' <summary>The Id it goes by; the state files are named after it.</summary>
    Public MustOverride ReadOnly Property Key As String

    ''' <summary>The program, in words.</summary>
    Public MustOverride ReadOnly Property DisplayName As String

    ''' <summary>The kind of thing it is, in words.</summary>
    Public MustOverride ReadOnly Property Kind As String

    ''' <summary>What it stands on this moment.</summary>
    Public MustOverride Function Standing() As EngineStanding

#End Region

#Region " Roots "

    Private Shared _StateRoot As String = Nothing
    Private Shared _LocalRoot As String = Nothing

    ''' <summary>Where an engine's synced record goes, unless set otherwise.</summary>
    Public Shared Property StateRoot As String
        Get
            ' Setting Nothing restores the default location.
            If _StateRoot IsNot Nothing Then Return _StateRoot
            Return Path.Combine(IconLibrary.Norbenia(), "Engines")
        End Get
        Set(Value As String)
            _StateRoot = Value
        End Set
    End Property

    ''' <summary>Where the settings local to this PC go, unless set otherwise.</summary>
    Public Shared Property LocalRoot As String
        Get
            If _LocalRoot IsNot Nothing Then Return _LocalRoot
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder", "Engines")
        End Get
        Set(Value As String)
            _LocalRoot = Value
        End Set
    End Property

#End Region

#Region " Scheduling "

    ''' <summary>The pace it holds itself to.</summary>
    Public Shared Every As TimeSpan = TimeSpan.FromHours(1)

    ''' <summary>How long it is put off by after it does not make it.</summary>
    Public Shared RetryAfter As TimeSpan = TimeSpan.FromMinutes(10)

    ''' <summary>Asks the user a yes-or-no question.</summary>
    Public Shared Confirm As Func(Of IWin32Window, String, Boolean) = AddressOf Confirmed_

    ''' <summary>The last pulled time read successfully, per Id, for within one run only.</summary>
    Private Shared ReadOnly LastGood As New Dictionary(Of String, Date?)

#End Region

#Region " State "

    ''' <summary>Raised when the state of any engine changes.</summary>
    Public Shared Event Changed()

    Private Const Section As String = "Engine"

#End Region

#Region " Surfacing "

    Private Shared Function Confirmed_(Owner As IWin32Window, Words As String) As Boolean
        ' No is the default button, so pressing Enter declines.
        Return MessageBox.Show(Owner, Words, "Desktop Minder", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    Public Overridable Function Notice(Owner As IWin32Window) As EngineNotice
        Return Nothing
    End Function

    Public Overridable Function Verbs(Owner As IWin32Window) As IList(Of EngineVerb)
        Return New List(Of EngineVerb)
    End Function

#End Region

#Region " The files "

    ''' <summary>The synced state file of the engine.</summary>
    Private Function SyncedFile() As String
        ' Engines sharing a Key share the same state files.
        Return Path.Combine(StateRoot, Key & ".dmini")
    End Function

    ''' <summary>The state file local to this PC.</summary>
    Private Function LocalFile() As String
        Return Path.Combine(LocalRoot, Key & ".dmini")
    End Function

#End Region

#Region " Internal "

    ''' <summary>A time as it is kept in a file.</summary>
    Private Shared Function Stamped(Value As Date) As String
        ' Round-trip format, paired with RoundtripKind when parsing, so the Kind and the full
        ' precision come back.
        Return Value.ToString("o", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A time read back from a file, or nothing when it cannot be read.</summary>
    Private Shared Function Parsed(Text As String) As Date?
        Dim Value As Date
        ' An empty or unreadable time gives Nothing, which Due treats as never having happened.
        If Date.TryParseExact(Text, "o", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, Value) Then Return Value
        Return Nothing
    End Function

    ''' <summary>Writes one setting to a state file; a failure is ignored.</summary>
    Private Shared Sub Written(Where As String, Name As String, Value As String)
        Try
            ' The folder may not exist yet on a fresh PC.
            Directory.CreateDirectory(Path.GetDirectoryName(Where))
            Dim File As New IniFile(Where)
            File.Value(Section, Name) = Value
            File.Save(True)
        Catch
        End Try
    End Sub

#End Region

#Region " Pace "

    ''' <summary>Whether the engine is switched on for this PC.</summary>
    Public Property Enabled As Boolean
        Get
            Try
                ' A missing or unreadable local file means off.
                Return New IniFile(LocalFile()).BoolValue(Section, "Enabled", False)
            Catch
                Return False
            End Try
        End Get
        Set(Value As Boolean)
            Written(LocalFile(), "Enabled", If(Value, "True", Nothing))
            RaiseChanged()
        End Set
    End Property

    ''' <summary>Reads when the engine last pulled. When the synced file cannot be read, Failed is set and the last value read in this run is given instead.</summary>
    Private Function ReadPulled(ByRef Failed As Boolean) As Date?
        Failed = False
        Try
            Dim File As New IniFile(SyncedFile())
            If File.ReadFailed Then
                Failed = True
                ' LastGood is shared by every engine instance, hence the lock.
                SyncLock LastGood
                    Dim Cached As Date? = Nothing
                    LastGood.TryGetValue(Key, Cached)
                    Return Cached
                End SyncLock
            End If
            Dim Value = Parsed(File.ValueOr(Section, "LastPulled", ""))
            SyncLock LastGood
                ' A readable file with no time caches Nothing, replacing any earlier cached time.
                LastGood(Key) = Value
            End SyncLock
            Return Value
        Catch
            Failed = True
            Return Nothing
        End Try
    End Function

    ''' <summary>When the engine last pulled successfully, or nothing.</summary>
    Public ReadOnly Property LastPulled As Date?
        Get
            ' The failure flag is dropped here, so callers get the cached time without knowing the
            ' read failed.
            Return ReadPulled(Nothing)
        End Get
    End Property

    ''' <summary>When the engine last failed on this PC, or nothing.</summary>
    Private Function LastFailed() As Date?
        Try
            Return Parsed(New IniFile(LocalFile()).ValueOr(Section, "LastFailed", ""))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Whether a pass is due at the given time.</summary>
    Public Function Due(Now_ As Date) As Boolean
        ' A disabled engine, or one not Ready, is never due, whatever its times.
        If Not Enabled OrElse Standing() <> EngineStanding.Ready Then Return False

        Dim Drift As Boolean
        Dim PulledAt = ReadPulled(Drift)
        ' A read failure still hands back the cached time, but the pass is refused all the same.
        If Drift Then
            'The synced record could not be read; wait rather than guess.
            Return False
        End If
        ' A stamp more than 5 minutes ahead is ignored. With Every at 1 hour, a pull at 10:00
        ' makes 10:40 not due and 11:00 due. A stamp of 10:07 seen at 10:00 still blocks, while
        ' 10:20 seen at 10:00 is ignored.
        Dim Allowance As TimeSpan = TimeSpan.FromMinutes(5)
        'A time more than the allowance in the future is not trusted.
        If PulledAt.HasValue AndAlso PulledAt.Value <= Now_ + Allowance AndAlso Now_ - PulledAt.Value < Every Then Return False

        Dim What = LastFailed()
        ' The same backoff rule for failures. With RetryAfter at 10 minutes, a failure at 10:00
        ' makes 10:05 not due and 10:10 due.
        If What.HasValue AndAlso What.Value <= Now_ + Allowance AndAlso Now_ - What.Value < RetryAfter Then Return False

        Return True
    End Function

    ''' <summary>Records a successful pass and clears the last failure.</summary>
    Protected Sub Pulled(At As Date)
        Written(SyncedFile(), "LastPulled", Stamped(At))
        SyncLock LastGood
            ' Updating the cache means a read failure later in this run still sees this pass.
            LastGood(Key) = At
        End SyncLock
        ' Clears the failure so backoff does not hold back the next pass.
        Written(LocalFile(), "LastFailed", Nothing)
    End Sub

    ''' <summary>Records a failed pass.</summary>
    Protected Sub Failed(At As Date)
        ' A failure is kept only in the local file, so it puts off passes on this PC alone.
        Written(LocalFile(), "LastFailed", Stamped(At))
    End Sub

    Protected Shared Sub RaiseChanged()
        RaiseEvent Changed()
    End Sub

#End Region
End Class
