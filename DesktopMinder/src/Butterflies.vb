Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports FenreVel

'''<summary>Carries a Butterfly across its desktop's last closing.</summary>
'''<remarks>
''' A virtual Butterfly's bytes are the only record of what it was, so they
''' are written to a single local note kept until the next launch, which
''' reads the note to revive the Butterfly. The note holds the user's own
''' text, protected with DPAPI so that it is readable only by the same
''' Windows user on the same machine.
'''</remarks>
Public NotInheritable Class Butterflies

    ''' <summary>
    ''' The note is written first under this name plus ".part", then moved into place.
    ''' </summary>
    Private Const NoteName As String = "Kept.butterfly"
    ''' <summary>
    ''' 32 * 1024 * 1024 = 33,554,432 bytes. As Base64 in the JSON, this grows to about 44.7
    ''' million characters.
    ''' </summary>
    Public Const MostBytes As Long = 32 * 1024 * 1024

    '''<summary>One virtual Butterfly carried across a desktop's closing.</summary>
    Public NotInheritable Class Note
        Public Property Desktop As String = ""
        Public Property Name As String = ""
        Public Property Origin As String = ""
        Public Property Changed As Boolean = False
        Public Property Beneath As String = ""
        Public Property Bytes As Byte() = Nothing
    End Class

    ''' <summary>
    ''' Shared members only; no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Property Folder As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Desktop Minder", "Butterflies")

    '''<summary>Keeps a Butterfly's bytes in the note for the next launch.</summary>
    '''<remarks>
    ''' Any failure is logged and reported as false.
    '''</remarks>
    Public Shared Function Keep(Held As Document_Base, DesktopTitle As String, Beneath As String) As Boolean
        Try
            ' Anything that is not a Butterfly is refused without touching an existing note.
            If Held Is Nothing OrElse Not Held.IsButterfly Then Return False
            Return Save(New Note With {.Desktop = If(DesktopTitle, ""),
                              .Name = Held.ButterflyName,
                              .Origin = Held.Origin,
                              .Changed = Held.IsChanged,
                              .Beneath = If(Beneath, ""),
                              .Bytes = Held.Snapshot()})
        Catch E As Exception
            Logged("could not keep the Butterfly: " & E.Message)
            Return False
        End Try
    End Function

    '''<summary>Writes the note atomically; returns true when it holds.</summary>
    ''' <remarks>
    '''The note is DPAPI-protected JSON in UTF-8, readable only by the current
    '''Windows user on this machine; an empty or oversized note clears the note.
    ''' </remarks>
    Public Shared Function Save(Made As Note) As Boolean
        Try
            ' Missing bytes or an empty name clear any older note, so a stale Butterfly is not
            ' revived at the next launch.
            If Made Is Nothing OrElse Made.Bytes Is Nothing OrElse
               String.IsNullOrEmpty(Made.Name) Then
                Clear()
                Return False
            End If
            If Made.Bytes.Length > MostBytes Then
                Logged("the Butterfly is too large to keep (" & Made.Bytes.Length.ToString & " bytes)")
                Clear()
                Return False
            End If

            Dim Box As String = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
                {"Version", 1},
                {"Desktop", Made.Desktop},
                {"Name", Made.Name},
                {"Origin", Made.Origin},
                {"Changed", Made.Changed},
                {"Beneath", Made.Beneath},
                {"Data", Convert.ToBase64String(Made.Bytes)}
            })
            ' Take must unprotect with the same CurrentUser scope and no entropy, or
            ' decryption fails.
            Dim Locked() As Byte = ProtectedData.Protect(Encoding.UTF8.GetBytes(Box), Nothing,
                                                         DataProtectionScope.CurrentUser)
            Directory.CreateDirectory(Folder)
            Dim At As String = Path.Combine(Folder, NoteName)
            Dim PartAt As String = At & ".part"
            ' A failure while writing leaves only the ".part" file. Any note already in place
            ' stays whole until the move replaces it.
            File.WriteAllBytes(PartAt, Locked)
            FenreVel.Net48.MoveFile(PartAt, At, True)
            Return True
        Catch E As Exception
            Logged("could not write the Butterfly: " & E.Message)
            Return False
        End Try
    End Function

    '''<summary>Deletes the note: whatever it held, or nothing, has been dealt with.</summary>
    Public Shared Sub Clear()
        Try
            ' Leftover ".part" files are removed too. Errors are swallowed, so Clear never
            ' throws.
            For Each F As String In {NoteName, NoteName & ".part"}
                Dim At As String = Path.Combine(Folder, F)
                If File.Exists(At) Then File.Delete(At)
            Next
        Catch
        End Try
    End Sub

    '''<summary>Seizes the note, returning the kept Butterfly or nothing.</summary>
    ''' <remarks>
    '''The note is deleted the moment it is taken, before the return,
    '''so a second launch never takes the same note twice.
    ''' </remarks>
    Public Shared Function Take() As Note
        Dim At As String = Path.Combine(Folder, NoteName)
        Try
            If Not File.Exists(At) Then Return Nothing
            Dim Locked() As Byte = File.ReadAllBytes(At)
            ' The note is cleared straight after reading and before decrypting. A note that
            ' cannot be decrypted or parsed is therefore not retried on every launch.
            Clear()
            Using Box As JsonDocument = JsonDocument.Parse(
                      Encoding.UTF8.GetString(ProtectedData.Unprotect(Locked, Nothing,
                                               DataProtectionScope.CurrentUser)))
                Dim Item As JsonElement = Box.RootElement
                Return New Note With {
                    .Desktop = Text(Item, "Desktop"),
                    .Name = Text(Item, "Name"),
                    .Origin = Text(Item, "Origin"),
                    .Beneath = Text(Item, "Beneath"),
                    .Changed = Flag(Item, "Changed"),
                    .Bytes = Convert.FromBase64String(Text(Item, "Data"))
                }
            End Using
        Catch E As Exception
            ' This covers failures before the Clear above, such as a failed read.
            Clear()
            Logged("could not read the kept Butterfly: " & E.Message)
            Return Nothing
        End Try
    End Function

    Private Shared Function Flag(Where As JsonElement, Called As String) As Boolean
        Dim F As JsonElement = Nothing
        ' A missing or non-boolean value reads as False.
        Return Where.TryGetProperty(Called, F) AndAlso F.ValueKind = JsonValueKind.True
    End Function

    Private Shared Function Text(Where As JsonElement, Called As String) As String
        Dim T As JsonElement = Nothing
        ' A missing, non-string or null value reads as "". A missing "Data" therefore yields
        ' an empty array, not Nothing.
        Return If(Where.TryGetProperty(Called, T) AndAlso T.ValueKind = JsonValueKind.String,
                 If(T.GetString, ""), "")
    End Function

    '''<summary>Turns a kept Butterfly back into a document.</summary>
    Public Shared Function Revive(Kept As Note) As Document_Base
        Try
            If Kept Is Nothing OrElse Kept.Bytes Is Nothing Then Return Nothing
            Dim Held As Document_Base = Document_Type_Registry.CreateForButterfly(Kept.Name)
            ' Nothing when the registry has no document type for this name.
            If Held Is Nothing Then Return Nothing
            Held.Becomes(Kept.Name, Kept.Bytes, Kept.Origin)
            Held.RemainsChanged = Kept.Changed
            Return Held
        Catch E As Exception
            Logged("could not revive the Butterfly: " & E.Message)
            Return Nothing
        End Try
    End Function

    Public Shared Sub Logged(What As String)
        Try
            ' Logging failures are swallowed, so callers inside Catch blocks cannot throw
            ' again.
            File.AppendAllText(Busy.Log, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") &
                "  butterfly, " & What & Environment.NewLine)
        Catch
        End Try
    End Sub

End Class
