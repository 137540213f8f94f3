Imports FenreVel
Imports NAudio.CoreAudioApi

Public NotInheritable Class QuietSounds

    ''' <summary>The registry value that notes that the system sounds
    ''' are switched off. It is <c>"1"</c> while they are off and empty
    ''' once they are back. A copy that is killed before it can put the
    ''' sounds back leaves the value set, and
    ''' <see cref="RestoreLeftover"/> puts the sounds back at the next
    ''' start.</summary>
    Private Const KeyMuted As String = "SystemSoundsMuted"

    Private ReadOnly Finder As New MMDeviceEnumerator()
    Private ReadOnly Devices As New List(Of MMDevice)()
    Private ReadOnly Muted As New List(Of SimpleAudioVolume)()
    Private Done As Boolean = False

    ''' <summary>The copies that have switched the system sounds off and
    ''' have not put them back yet. The registry note is cleared when the
    ''' last of them lets go.</summary>
    Private Shared ReadOnly Active As New List(Of QuietSounds)()
    Private Shared Hooked As Boolean = False

    Private Sub New()
    End Sub

    ''' <summary>The number of system sound sessions this copy switched
    ''' off.</summary>
    Public ReadOnly Property Count As Integer
        Get
            Return Muted.Count
        End Get
    End Property

    ''' <summary>Switches off the system sounds on the default speakers
    ''' and, for a loopback <paramref name="Source"/>, on the device it
    ''' captures. Returns Nothing, and leaves the registry alone, for a
    ''' program source or when nothing was switched off.</summary>
    Public Shared Function Begin(ByVal Source As AudioInput) As QuietSounds

        ' A program source is left alone
        If Source IsNot Nothing AndAlso Source.IsProgram Then Return Nothing

        Dim Sound As New QuietSounds()
        Try
            ' A failure part-way keeps what was already switched off in Muted, so that much is
            ' still restored.
            Sound.Silence(Source)
        Catch Ex As Exception
        End Try

        ' Nothing was switched off, so no note is written and no copy is kept. The enumerator is
        ' given back here because the caller never gets a copy to restore.
        If Sound.Muted.Count = 0 Then
            Sound.Release()
            Return Nothing
        End If

        ' The note goes in before the copy is listed, so a kill at any later point leaves "1"
        ' behind for RestoreLeftover.
        Marked("1")

        SyncLock Active
            Active.Add(Sound)
            ' One handler serves every copy for the life of the process; it is never removed.
            If Hooked = False Then
                Hooked = True
                AddHandler Application.ApplicationExit, AddressOf RestoreAll
            End If
        End SyncLock

        Return Sound

    End Function

    ''' <summary>Switches off every system sound session on the default
    ''' speakers and on the device a loopback <paramref name="Source"/>
    ''' captures; a session that was off already is left alone so that it
    ''' is not switched on when the program stops.</summary>
    Private Sub Silence(ByVal Source As AudioInput)

        Dim Heard As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Listening As New List(Of MMDevice)()

        Try
            Listening.Add(Finder.GetDefaultAudioEndpoint(DataFlow.Render, Role.Console))
        Catch Ex As Exception
        End Try

        Try
            If Source IsNot Nothing AndAlso Source.IsLoopback Then
                Dim Played = Source.Device()
                If Played IsNot Nothing Then Listening.Add(Played)
            End If
        Catch Ex As Exception
        End Try

        For Each Listened In Listening

            Devices.Add(Listened)
            ' The loopback device is often the default speakers themselves. The second visit is
            ' skipped so its sessions are walked once, though the device still sits in Devices
            ' until Release.
            If Heard.Add(Listened.ID) = False Then Continue For

            Try

                Dim Sessions = Listened.AudioSessionManager.Sessions

                For Counter = 0 To Sessions.Count - 1

                    Dim Session = Sessions(Counter)
                    If Session.IsSystemSoundsSession = False Then Continue For

                    Dim Volume = Session.SimpleAudioVolume
                    If Volume.Mute = False Then
                        Volume.Mute = True
                        Muted.Add(Volume)
                    End If

                Next

            Catch Ex As Exception
            End Try

        Next

    End Sub

    ''' <summary>Puts the system sounds back the way they were when
    ''' they were switched off, once, and takes the copy out of the
    ''' active list so that the last one to finish removes the note of
    ''' the mute state from the registry.</summary>
    Public Sub Restore()

        ' Restore can run twice, from the caller and from RestoreAll at exit; the second call does
        ' nothing.
        If Done = True Then Return
        Done = True

        For Each Volume In Muted
            Try
                Volume.Mute = False
            Catch Ex As Exception
            End Try
        Next
        Muted.Clear()

        SyncLock Active
            Active.Remove(Me)
            ' While another copy still holds sounds off, the note stays until the last one is
            ' gone.
            If Active.Count = 0 Then Marked("")
        End SyncLock

        Release()

    End Sub

    ''' <summary>Gives back the devices and the endpoint enumerator that
    ''' were borrowed for the work.</summary>
    Private Sub Release()
        Try
            For Each Listened In Devices
                Try
                    Listened.Dispose()
                Catch Ex As Exception
                End Try
            Next
            Devices.Clear()
            Finder.Dispose()
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Restores every copy that still has sounds off when the
    ''' program exits.</summary>
    Private Shared Sub RestoreAll()

        Dim Copies As List(Of QuietSounds)
        SyncLock Active
            ' Restore removes each copy from Active, so the list is copied first; walking Active
            ' itself would change it mid-loop.
            Copies = Active.ToList()
        End SyncLock

        For Each Copy In Copies
            Copy.Restore()
        Next

    End Sub

    ''' <summary>Writes the note of the mute state to the registry; the
    ''' value is empty once the sounds are back on.</summary>
    Private Shared Sub Marked(ByVal Value As String)
        Try
            Using Layout As New SystemRegistry("", Nothing)
                Layout.Value(KeyMuted) = Value
            End Using
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Puts the system sounds back on, at a start of the
    ''' program, when a copy that was killed or crashed switched them off
    ''' and never had the chance to switch them back; the note in the
    ''' registry is there for that. While a copy in this program keeps
    ''' the sounds off, nothing is touched.</summary>
    Public Shared Sub RestoreLeftover()

        Try

            Dim Note As String = ""
            Using Layout As New SystemRegistry("", Nothing)
                Note = Layout.Value(KeyMuted)
            End Using
            If Note <> "1" Then Return

            SyncLock Active
                ' A live copy owns the current mute and will undo it itself; switching the sounds
                ' on here would defeat it.
                If Active.Count > 0 Then Return
            End SyncLock

            ' What the killed copy switched off is not known, so every system sounds session on
            ' every active render device is switched on.
            Walk(True)
            Marked("")

        Catch Ex As Exception
        End Try

    End Sub

    ''' <summary>Lists the state of the system sounds on every render
    ''' device right now.</summary>
    Public Shared Function Moods() As List(Of String)
        Return Walk(False)
    End Function

    Private Shared Function Walk(ByVal Unmute As Boolean) As List(Of String)

        Dim Reading As New List(Of String)()
        Try

            Using Layout As New MMDeviceEnumerator()

                For Each Listener In Layout.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)

                    Try

                        Dim Sessions = Listener.AudioSessionManager.Sessions

                        For Counter = 0 To Sessions.Count - 1

                            Using Session = Sessions(Counter)
                                If Session.IsSystemSoundsSession = False Then Continue For

                                Dim Volume = Session.SimpleAudioVolume
                                ' The line written reads the state after any switching on.
                                If Unmute AndAlso Volume.Mute Then Volume.Mute = False
                                Reading.Add(Listener.FriendlyName & ": " & If(Volume.Mute, "off", "on"))
                            End Using

                        Next

                    Catch Ex As Exception
                    Finally
                        Listener.Dispose()
                    End Try

                Next
            End Using

        Catch Ex As Exception
        End Try

        Return Reading

    End Function

End Class
