Imports System.IO
Imports FenreVel

''' <summary>
''' Shared <see cref="MusicLibrary"/> instances per media-library root.
''' <para>
''' <see cref="For_"/> hands out the same instance for a root to every caller, so only one
''' instance works with a given library file. <see cref="Release"/> drops and disposes the
''' instance held for a root; the next <see cref="For_"/> opens it fresh.
''' </para>
''' </summary>
Public NotInheritable Class Libraries

    Private Sub New()
    End Sub

    ''' <summary>
    ''' One cached library, with the copy path it was opened from, that copy's write time, and when
    ''' it was last validated.
    ''' </summary>
    Private Class Held
        Public Book As MusicLibrary
        Public Copy As String
        Public Written As Date
        Public Checked As Date
    End Class

    Private Shared ReadOnly Opened As New Dictionary(Of String, Held)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Gate As New Object

    ''' <summary>
    ''' How long a resolved library copy is trusted before it is checked again. Within this window a
    ''' root's library resolves straight from the cache; once the window lapses the copy is
    ''' revalidated and re-opened only if it changed. Defaults to an hour.
    ''' </summary>
    Public Shared Property Patience As TimeSpan = TimeSpan.FromHours(1)

    ''' <summary>
    ''' The shared <see cref="MusicLibrary"/> for a media-library root, opened at most once per
    ''' root-within-<see cref="Patience"/>, so every caller that touches the same library shares ONE
    ''' instance. Once the window has lapsed the copy is revalidated: a local copy that is unchanged
    ''' is kept, a remote one is re-opened only if its modification time moved. Callers treat
    ''' <c>Nothing</c> as "not hosted here / no library".
    ''' </summary>
    Public Shared Function For_(ByVal Root As String) As MusicLibrary
        If String.IsNullOrWhiteSpace(Root) Then Return Nothing
        ' Trailing separators are dropped so "X\" and "X" share one entry. Case is ignored by the
        ' dictionary comparer.
        Dim key = Root.TrimEnd(Path.DirectorySeparatorChar)
        ' Lookup, revalidation and reopening all run under one lock, so two callers cannot open
        ' the same root twice.
        SyncLock Gate
            Dim entry As Held = Nothing
            Opened.TryGetValue(key, entry)

            ' Within Patience the held instance is returned without touching the disk.
            If entry IsNot Nothing AndAlso Date.UtcNow - entry.Checked < Patience Then
                Return entry.Book
            End If

            Dim FilePath = MusicLibrary.At(Root)

            ' With no library file, the old instance is kept. Checked is not renewed, so the next
            ' call checks again.
            If Not File.Exists(FilePath) Then Return If(entry Is Nothing, Nothing, entry.Book)

            ' Ask the library file which copy should be read right now; it can change over time,
            ' so the first one found isn't cached forever. This is only done once the cache is no
            ' longer trusted.

            Dim Mirror = MusicLibrary.Mirror(FilePath)

            If Mirror = "" Then Return If(entry Is Nothing, Nothing, entry.Book)

            Dim Written = Date.MinValue
            Try
                ' If reading the time throws, Written stays MinValue and is compared as is.
                Written = File.GetLastWriteTimeUtc(Mirror)
            Catch ex As Exception
            End Try

            ' Same copy on a local disk: keep the loaded instance and trust it for another window.

            If entry IsNot Nothing AndAlso entry.Copy.Equals(Mirror, StringComparison.OrdinalIgnoreCase) AndAlso Not MusicLibrary.IsRemote(Mirror) Then
                entry.Written = Written
                entry.Checked = Date.UtcNow

                Return entry.Book
            End If

            ' Same copy with the same modification time: nothing changed.

            If entry IsNot Nothing AndAlso entry.Copy.Equals(Mirror, StringComparison.OrdinalIgnoreCase) AndAlso entry.Written = Written Then
                entry.Checked = Date.UtcNow

                Return entry.Book
            End If

            Try
                ' The new instance is built before the old one is disposed, so a failed open
                ' leaves the held one in place.
                Dim fresh As New MusicLibrary(Mirror, False) With {.ViewedFrom = Root}

                If entry IsNot Nothing Then
                    Try
                        entry.Book.Dispose()
                    Catch ex As Exception
                    End Try
                End If

                ' The new entry replaces the old one and starts a new Patience window.
                Opened(key) = New Held With {.Book = fresh, .Copy = Mirror, .Written = Written, .Checked = Date.UtcNow}

                Return fresh
            Catch ex As Exception
                ' Opening failed; fall back to the held instance, if any.

                Return If(entry Is Nothing, Nothing, entry.Book)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' End this root's sharing: an instance held for it is removed and disposed.
    ''' The next <see cref="For_"/> simply opens fresh.
    ''' </summary>
    Public Shared Sub Release(ByVal Root As String)
        If String.IsNullOrWhiteSpace(Root) Then Return
        Dim key = Root.TrimEnd(Path.DirectorySeparatorChar)
        SyncLock Gate
            Dim entry As Held = Nothing

            If Not Opened.TryGetValue(key, entry) Then Return

            ' The entry is removed before disposal, so a failing Dispose still leaves the root
            ' clear.
            Opened.Remove(key)
            Try
                entry.Book.Dispose()
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Private Shared ReadOnly Known As New Dictionary(Of String, KeyValuePair(Of Boolean, Date))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Drops the cached root-ness answer for a folder.
    ''' </summary>
    Public Shared Sub Forget(ByVal Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then Return
        ' This uses the same key trimming as IsRoot.
        SyncLock Known
            Known.Remove(Folder.TrimEnd(Path.DirectorySeparatorChar))
        End SyncLock
    End Sub

    ''' <summary>
    ''' A (possibly slow) root-ness check, cached per library folder for a minute.
    ''' </summary>
    Public Shared Function IsRoot(ByVal Folder As String) As Boolean
        If String.IsNullOrWhiteSpace(Folder) Then Return False

        Dim key = Folder.TrimEnd(Path.DirectorySeparatorChar)

        SyncLock Known
            Dim v As KeyValuePair(Of Boolean, Date) = Nothing

            ' An answer is reused for one minute after it was stored.
            If Known.TryGetValue(key, v) AndAlso Date.UtcNow - v.Value < TimeSpan.FromMinutes(1) Then
                Return v.Key
            End If
        End SyncLock

        ' The slow check runs outside the lock. Two callers may both run it, and the later write
        ' wins.
        Dim answer = MusicLibrary.Exists(Folder)

        SyncLock Known
            ' Past 4096 entries the whole cache is cleared rather than trimmed one by one.
            If Known.Count > 4096 Then Known.Clear()

            Known(key) = New KeyValuePair(Of Boolean, Date)(answer, Date.UtcNow)
        End SyncLock

        Return answer
    End Function

End Class
