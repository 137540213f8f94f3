Imports System.IO
Imports System.Threading

Public NotInheritable Class Reach

    ''' <summary>How long, in milliseconds, a question about a location
    ''' on another computer is waited for before the location counts as
    ''' silent.</summary>
    Public Shared Patience As Integer = 1500

    ''' <summary>How long, in milliseconds, a location that did not
    ''' answer is left alone before it is asked again, so that its queue
    ''' does not fill up.</summary>
    Public Shared Forgiving As Integer = 60000

    ''' <summary>The test that tells a folder from a file; it is
    ''' replaceable so that the timeout and the silence can be exercised
    ''' without a drive to time out from.</summary>
    Public Shared Asker As Func(Of String, Found) = AddressOf Direct

    ''' <summary>The test of whether a drive letter is mapped to a share
    ''' on another computer; it is replaceable for the same reason.
    ''' </summary>
    Public Shared DriveIsNetwork As Func(Of Char, Boolean) = AddressOf MappedToShare

    ''' <summary>What a location was found to be;
    ''' <see cref="Unreachable"/> when the computer it is on did not
    ''' answer in time. <see cref="Look"/> never waits longer than
    ''' <see cref="Patience"/>.</summary>
    Public Enum Found
        Nothing_
        AFile
        AFolder
        Unreachable
    End Enum

    Private Shared ReadOnly Gate As New Object()
    Private Shared ReadOnly Silent As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Per computer, the questions given up on whose threads are still running.
    ''' </summary>
    Private Shared ReadOnly Hung As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Pending As New Dictionary(Of String, Question)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Raised by Forget. A thread whose question carries an older number records its answer in its
    ''' own Question only.
    ''' </summary>
    Private Shared Generation As Integer = 0

    Private Sub New()
    End Sub

    ''' <summary>A question in the air about one computer; it is kept
    ''' under the one lock together with the counts of what is hung, so
    ''' that a reset cannot lose them.</summary>
    Private NotInheritable Class Question
        Public Host As String
        Public Generation As Integer
        Public Started As Long = FenreVel.Net48.TickCount64
        Public Result As Found = Found.Unreachable
        Public Finished As Boolean = False
        Public Abandoned As Boolean = False
        Public ReadOnly Done As New ManualResetEventSlim(False)
    End Class

    ''' <summary>Whether something exists. A location on this computer is
    ''' asked directly; a location on another computer is asked in the
    ''' background and waited for no longer than <see cref="Patience"/>,
    ''' and a computer that did not answer is not asked again for
    ''' <see cref="Forgiving"/>.</summary>
    Public Shared Function Look(ByVal FullPath As String) As Found

        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return Found.Nothing_

            Dim Host = NetworkHost(FullPath)

            ' A location on this computer is asked and its answer given
            If Host = "" Then

                Dim Local = Direct(FullPath)
                ' A location on this computer is never written off, so a network error there
                ' counts as nothing found.
                Return If(Local = Found.Unreachable, Found.Nothing_, Local)

            End If

            Dim Asking As Question = Nothing
            Dim Awaiting As Question = Nothing
            Dim Lost As Long
            SyncLock Gate
                If Silent.TryGetValue(Host, Lost) Then
                    If FenreVel.Net48.TickCount64 - Lost < Forgiving Then Return Found.Unreachable
                    ' Left alone long enough: it is asked again in the
                    ' background, unless a question is still hung there
                    Silent(Host) = FenreVel.Net48.TickCount64
                    ' The time was renewed just above, so a written-off computer is retried at
                    ' most once per Forgiving. No retry starts while an older question there is
                    ' still hung, so stuck threads do not pile up.
                    If Not Hung.ContainsKey(Host) OrElse Hung(Host) = 0 Then Retry(Host, FullPath)
                    ' The retry's answer is not waited for; if it answers, it clears the write-off
                    ' for later calls.
                    Return Found.Unreachable
                End If
                If Not Pending.TryGetValue(Host, Awaiting) OrElse Awaiting.Finished Then
                    ' No question is in the air for this location, so one
                    ' is asked
                    Awaiting = Nothing
                    Asking = New Question() With {.Host = Host, .Generation = Generation}
                    Pending(Host) = Asking
                End If
            End SyncLock

            ' A question already in the air is waited for, for what is
            ' left of its patience
            If Awaiting IsNot Nothing Then

                ' Waits only for what is left of the first asker's patience. With Patience 1500
                ' and a question started 400 ms ago, that is 1100 ms; after 2000 ms it is zero.
                ' Math.Min keeps CInt from overflowing on a very old question.
                Dim PatienceLeft = Math.Max(0, Patience - CInt(Math.Min(Integer.MaxValue, FenreVel.Net48.TickCount64 - Awaiting.Started)))
                If Awaiting.Done.Wait(PatienceLeft) = False Then Return Found.Unreachable
                If Awaiting.Result = Found.Unreachable Then Return Found.Unreachable
                ' The computer answers, so this location is asked about
                ' in its own right
                Return Look(FullPath)

            End If

            ' A thread that never started never signals Done. Its entry must leave Pending, or
            ' later callers would wait on it until their patience runs out.
            If Start(Asking, FullPath) = False Then

                SyncLock Gate
                    ' Forget may have cleared Pending and another caller put its own question
                    ' there; only this question is removed.
                    If Pending.ContainsKey(Host) AndAlso Object.ReferenceEquals(Pending(Host), Asking) Then Pending.Remove(Host)
                End SyncLock
                Return Found.Unreachable

            End If

            If Asking.Done.Wait(Patience) Then Return Asking.Result

            SyncLock Gate
                ' The thread sets Finished under this lock before it signals Done, so an answer
                ' recorded after the wait ended is still used.
                If Asking.Finished Then Return Asking.Result ' It answered just before the waiting ended
                ' The question is given up on and the computer written
                ' off; the question counts as hung until it answers
                If Asking.Generation = Generation Then
                    Asking.Abandoned = True
                    Silent(Host) = FenreVel.Net48.TickCount64
                    Hung(Host) = If(Hung.ContainsKey(Host), Hung(Host), 0) + 1
                    If Pending.ContainsKey(Host) AndAlso Object.ReferenceEquals(Pending(Host), Asking) Then Pending.Remove(Host)
                End If
            End SyncLock
            Return Found.Unreachable

        Catch Ex As Exception
            ' Any failure counts as nothing found rather than unreachable.
            Return Found.Nothing_
        End Try

    End Function

    ''' <summary>Whether a file is known to exist, without waiting on a
    ''' computer that does not answer.</summary>
    Public Shared Function FileExists(ByVal FullPath As String) As Boolean
        Return Look(FullPath) = Found.AFile
    End Function

    ''' <summary>The folder counterpart of <see cref="FileExists"/>.
    ''' </summary>
    Public Shared Function FolderExists(ByVal FullPath As String) As Boolean
        Return Look(FullPath) = Found.AFolder
    End Function

    ''' <summary>Whether the location is on another computer that is
    ''' written off at the moment; false for a location on this computer.
    ''' </summary>
    Public Shared Function IsSilent(ByVal FullPath As String) As Boolean
        Dim Host = NetworkHost(FullPath)
        Return If(Host = "", False, WrittenOff(Host))
    End Function

    ''' <summary>Whether the computer of this name did not answer within
    ''' the last <see cref="Forgiving"/> milliseconds.</summary>
    Public Shared Function WrittenOff(ByVal Host As String) As Boolean
        SyncLock Gate
            Dim Lost As Long
            Return Silent.TryGetValue(Host, Lost) AndAlso FenreVel.Net48.TickCount64 - Lost < Forgiving
        End SyncLock
    End Function

    ''' <summary>Forgets what is known about every location, so that all
    ''' are asked afresh; the answers to questions already in the air are
    ''' discarded.</summary>
    Public Shared Sub Forget()
        SyncLock Gate
            Generation += 1
            Silent.Clear()
            Hung.Clear()
            Pending.Clear()
        End SyncLock
    End Sub

    ''' <summary>Asks the question on a background thread of its own,
    ''' which records the answer under the lock and then signals it.
    ''' Returns false when the thread cannot be started.</summary>
    Private Shared Function Start(ByVal Asking As Question, ByVal FullPath As String) As Boolean

        ' Taken before the thread starts, so replacing Asker meanwhile does not change the test
        ' this question runs.
        Dim Ask = Asker
        Try

            Dim Breather As New Thread(
                Sub()

                    Dim Verdict As Found = Found.Nothing_
                    Try
                        Verdict = Ask(FullPath)
                    Catch Ex As Exception
                    End Try

                    SyncLock Gate

                        Asking.Result = Verdict
                        Asking.Finished = True

                        If Asking.Generation = Generation Then

                            If Pending.ContainsKey(Asking.Host) AndAlso Object.ReferenceEquals(Pending(Asking.Host), Asking) Then Pending.Remove(Asking.Host)

                            If Asking.Abandoned Then
                                If Hung.ContainsKey(Asking.Host) AndAlso Hung(Asking.Host) > 0 Then Hung(Asking.Host) -= 1
                                ' An abandoned question that answers shows the computer is back;
                                ' Retry questions come this way too.
                                If Verdict <> Found.Unreachable Then Silent.Remove(Asking.Host) ' It answers again
                            ElseIf Verdict = Found.Unreachable Then
                                ' An answer in time that was still a network error writes the
                                ' computer off at once.
                                Silent(Asking.Host) = FenreVel.Net48.TickCount64
                            End If

                        End If

                    End SyncLock

                    ' Set after the lock, once Result and Finished are recorded, so every waiter
                    ' reads the final answer.
                    Asking.Done.Set()

                End Sub) With {
                .IsBackground = True,
                .Name = "Reach"
            }
            Breather.Start()
            Return True
        Catch Ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>Asks a written-off computer again in the background; the
    ''' question counts as hung until it answers.</summary>
    Private Shared Sub Retry(ByVal Host As String, ByVal FullPath As String)
        Dim Asking As New Question()
        Asking.Host = Host
        Asking.Generation = Generation
        ' Nobody waits for a retry, so it counts as abandoned from the start and is kept out of
        ' Pending. It is called under Gate, which guards Hung.
        Asking.Abandoned = True
        Hung(Host) = If(Hung.ContainsKey(Host), Hung(Host), 0) + 1
        ' A retry that never started would otherwise leave the computer counted as hung, and it
        ' would never be retried.
        If Not Start(Asking, FullPath) Then Hung(Host) -= 1
    End Sub

    ''' <summary>Asks the operating system what the location is: a
    ''' folder, a file, nothing, or unreachable when the failure was a
    ''' network error.</summary>
    Private Shared Function Direct(ByVal FullPath As String) As Found

        Try
            If (File.GetAttributes(FullPath) And FileAttributes.Directory) <> 0 Then Return Found.AFolder
            ' The path exists but is not a folder. A trailing separator asks for a folder, so it
            ' counts as nothing.
            Dim Ending = FullPath.TrimEnd()(FullPath.TrimEnd().Length - 1)
            Return If(Ending = "\"c OrElse Ending = "/"c, Found.Nothing_, Found.AFile)
        Catch Ex As Exception
            ' A network error means the location could not be asked, not
            ' that nothing is there
            Return If(IsNetworkError(Ex) = True, Found.Unreachable, Found.Nothing_)
        End Try

    End Function

    ''' <summary>Whether the error says that a connection to another
    ''' computer is not there.</summary>
    Private Shared Function IsNetworkError(ByVal Ex As Exception) As Boolean
        If TypeOf Ex Is TimeoutException Then Return True

        ' Net errors
        Select Case Ex.HResult And &HFFFF
            Case 53, 54, 64, 67, 121, 1203, 1219, 1222, 1225, 1231, 1232
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>Whether a drive letter is mapped to a share on another
    ''' computer; no when that cannot be told.</summary>
    Private Shared Function MappedToShare(ByVal Letter As Char) As Boolean
        Try
            Return New DriveInfo(Letter).DriveType = DriveType.Network
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The name of the computer a location is on, in lower
    ''' case, or "drive:" and the letter for a mapped network drive; the
    ''' empty string for a location on this computer.</summary>
    Public Shared Function NetworkHost(ByVal FullPath As String) As String

        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return ""

            Dim Spec = FullPath.Trim().Replace("/"c, "\"c)

            ' An extended-length path names the same place the long way
            ' round
            If Spec.StartsWith("\\?\UNC\", StringComparison.OrdinalIgnoreCase) OrElse
               Spec.StartsWith("\\.\UNC\", StringComparison.OrdinalIgnoreCase) Then
                ' "\\?\UNC\srv\share" becomes "\\srv\share"; 8 is the length of the prefix.
                Spec = "\\" & Spec.Substring(8)
            ElseIf Spec.StartsWith("\\?\", StringComparison.Ordinal) OrElse
                   Spec.StartsWith("\\.\", StringComparison.Ordinal) Then
                ' "\\?\C:\x" becomes "C:\x" and is then checked as a drive.
                Spec = Spec.Substring(4)
            End If

            If Spec.StartsWith("\\", StringComparison.Ordinal) Then

                Dim Parts = Spec.Substring(2).Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
                ' "\\Srv\share\a" gives "srv"; "\\" alone gives "", taken as this computer.
                Return If(Parts.Length > 0, Parts(0).ToLowerInvariant(), "")

            End If

            If Spec.Length >= 2 AndAlso Spec(1) = ":"c AndAlso Char.IsLetter(Spec(0)) Then

                Dim Letter = Char.ToUpperInvariant(Spec(0))
                ' A mapped drive is keyed on its letter, so it is written off apart from the
                ' server name behind it.
                Return If(DriveIsNetwork(Letter), "drive:" & Letter, "")

            End If

        Catch Ex As Exception
        End Try

        Return ""

    End Function

End Class
