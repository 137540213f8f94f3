''' <summary>
''' <para>
''' <see cref="TagClipboard"/> holds the tags and cover of one or more files, so they can be pasted onto other files;
''' loudness gain fields are never carried over.
''' </para>
''' </summary>
Public NotInheritable Class TagClipboard

    ' One copied file - where it came from, its tag fields and its cover, if it had one
    Private NotInheritable Class Sheet
        Public Source As String = ""
        ''' <summary>
        ''' Case-insensitive keys, so "title" and "TITLE" in one file end up as a single field.
        ''' </summary>
        Public Fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Cover As TagFields.Cover = Nothing
    End Class

    ' Fields that a target keeps when it already has a value for them
    Private Shared ReadOnly Ones() As String = {"TITLE", "TRACK"}

    ' The copied files, in copy order; Nothing when nothing is held
    Private Shared Sheets As List(Of Sheet) = Nothing

    ''' <summary>
    ''' Only shared members; no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' <para>
    ''' <see cref="TagClipboard.HasTags"/> says whether any tags are held.
    ''' </para>
    ''' </summary>
    Public Shared ReadOnly Property HasTags As Boolean
        Get
            ' Nothing and an empty list both mean nothing is held; Copy never stores an empty
            ' list.
            Return (Sheets IsNot Nothing) AndAlso (Sheets.Count > 0)
        End Get
    End Property

    ''' <summary>
    ''' <para>
    ''' The number of files whose tags are held.
    ''' </para>
    ''' </summary>
    Public Shared ReadOnly Property Count As Integer
        Get
            Return If(Sheets Is Nothing, 0, Sheets.Count)
        End Get
    End Property

    ''' <summary>
    ''' <para>
    ''' The path of the first copied file, or empty.
    ''' </para>
    ''' </summary>
    Public Shared ReadOnly Property CopiedFrom As String
        Get
            Return If(HasTags, Sheets(0).Source, "")
        End Get
    End Property

    ''' <summary>
    ''' <para>
    ''' The tags of the first copied file.
    ''' </para>
    ''' </summary>
    Public Shared ReadOnly Property Held As IReadOnlyDictionary(Of String, String)
        Get
            Return HeldAt(0)
        End Get
    End Property

    ''' <summary>
    ''' <para>
    ''' The tags of the copied file at Index; empty when there is none.
    ''' </para>
    ''' </summary>
    Public Shared Function HeldAt(ByVal Index As Integer) As IReadOnlyDictionary(Of String, String)

        ' None held
        If (Sheets Is Nothing) OrElse (Index < 0) OrElse (Index >= Sheets.Count) Then Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' This is the held dictionary itself, typed read-only, not a copy.
        Return Sheets(Index).Fields

    End Function

    ''' <summary>
    ''' <para>
    ''' Says whether a field name is a loudness gain field.
    ''' </para>
    ''' </summary>
    Public Shared Function IsGain(ByVal Name As String) As Boolean

        ' ReplayGain_ and R128_ fields, in any case
        Dim Top As String = If(Name, "").Trim().ToUpperInvariant()
        ' " replaygain_track_gain" matches after trimming; a Nothing name is treated as empty and
        ' gives False.
        Return Top.StartsWith("REPLAYGAIN_") OrElse Top.StartsWith("R128_")

    End Function

    ' READ --------------------------------------------------------------------------------------------

    ''' <summary>
    ''' <para>
    ''' Copies the tags of one file.
    ''' </para>
    ''' </summary>
    Public Shared Function Copy(ByVal FullPath As String) As Boolean
        ' True when the one path had tags.
        Return Copy({FullPath}) > 0
    End Function

    ''' <summary>
    ''' <para>
    ''' Copies the tags and covers of many files; returns how many files were copied.
    ''' </para>
    ''' </summary>
    Public Shared Function Copy(ByVal Paths As IEnumerable(Of String)) As Integer

        Dim Hand As New List(Of Sheet)()
        ' A Nothing sequence is treated as empty.
        For Each Path As String In If(Paths, Array.Empty(Of String)())

            ' Files without tags are skipped
            Dim Carry As Dictionary(Of String, String) = TagFields.Read(Path)
            ' Read may give Nothing, and that is treated like no tags.
            If (Carry Is Nothing) OrElse (Carry.Count = 0) Then Continue For

            Dim Sheet As New Sheet With {.Source = Path, .Cover = TagFields.CoverOf(Path)}
            For Each Field As KeyValuePair(Of String, String) In Carry
                ' Gain fields are dropped at copy time; a later key differing only in case
                ' overwrites the earlier value.
                If Not IsGain(Field.Key) Then Sheet.Fields(Field.Key) = Field.Value
            Next

            Hand.Add(Sheet)
        Next

        ' Nothing copied - the held tags stay as they were
        If Hand.Count = 0 Then Return 0

        ' The whole held set is replaced only when at least one file was copied.
        Sheets = Hand
        Return Hand.Count

    End Function

    ' WRITE -------------------------------------------------------------------------------------------

    ''' <summary>
    ''' <para>
    ''' Pastes onto one file.
    ''' </para>
    ''' </summary>
    Public Shared Function Paste(ByVal FullPath As String) As Integer

        ' Returns the number of failed writes, not files written.
        Return Paste(New String() {FullPath})

    End Function

    ''' <summary>
    ''' <para>
    ''' Pastes the held tags onto the given files, the first copied file onto the first path and so on; returns the
    ''' number of failed writes.
    ''' </para>
    ''' </summary>
    Public Shared Function Paste(ByVal Paths As IEnumerable(Of String), Optional ByVal Progress As Action(Of Integer, String) = Nothing, Optional ByVal Reasons As List(Of String) = Nothing) As Integer

        ' There is nothing to do
        If Not HasTags Then Return 0

        ' The target paths, empty ones dropped
        Dim Waiting As List(Of String) = If(Paths, Array.Empty(Of String)()) _
            .Where(Function(P) Not String.IsNullOrEmpty(P)) _
            .ToList()

        Dim Missed As Integer = 0
        ' Pairs up to the shorter list: 3 held files and 5 paths write only the first 3 paths.
        ' Empty paths were dropped first, so {"a", "", "b"} pairs "b" with the second held file.
        Dim Over As Integer = Math.Min(Waiting.Count, Sheets.Count)
        Dim Done As New List(Of String)()

        For At As Integer = 0 To Over - 1
            If Progress IsNot Nothing Then
                ' A throwing progress callback must not stop the paste. The position is one-based.
                Try
                    Progress(At + 1, IO.Path.GetFileName(Waiting(At)))
                Catch
                End Try
            End If

            ' Reset per file, so each entry in Reasons belongs to one file; an entry may be empty
            ' when ReasonOf finds nothing worth showing.
            Dim Broken As String = ""
            Dim Wrote As Boolean = False
            Dim Bad As Integer = Pasted(Sheets(At), Waiting(At), Broken, Wrote)
            ' A file can add up to 2 failures here, one for the fields and one for the cover.
            Missed += Bad
            If (Bad > 0) AndAlso (Reasons IsNot Nothing) Then Reasons.Add(Broken)
            ' A file is told of when something was written to it, even if another write failed.
            If Wrote Then Done.Add(Waiting(At))
        Next

        ' Tell listeners which files had their tags changed
        Announce(Done)

        Return Missed

    End Function

    ''' <summary>
    ''' <para>
    ''' The reason worth showing for a failed write, or empty.
    ''' </para>
    ''' </summary>
    Public Shared Function ReasonOf(ByVal Failure As Exception, ByVal FullPath As String) As String

        If Failure Is Nothing Then Return ""
        If TypeOf Failure Is MatroskaTagException Then Return Failure.Message

        ' A FormatException is shown only for files written as Matroska; other failures give no reason
        If TypeOf Failure Is FormatException AndAlso TagFields.WritesAsMatroska(FullPath) Then Return Failure.Message
        Return ""

    End Function

    ''' <summary>
    ''' <para>
    ''' Writes one copied file's tags onto a target: the target's gain fields are cleared, and TITLE and TRACK are only
    ''' written where the target has no value for them; the cover is set when one was copied. Returns the number of
    ''' failed writes, sets Why to the first reason and Wrote when the fields or the cover were written.
    ''' </para>
    ''' </summary>
    Private Shared Function Pasted(ByVal Held_ As Sheet, ByVal FullPath As String, ByRef Why As String, ByRef Wrote As Boolean) As Integer

        Dim Missed As Integer = 0

        ' The fields to write
        Dim ToWrite As New List(Of KeyValuePair(Of String, String))()

        Dim Broken As Exception = Nothing

        ' The target's gain fields are cleared
        Dim Existing As Dictionary(Of String, String) = If(TagFields.Read(FullPath), New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
        ' The key list is copied before the loop. Gain keys come first in the list, the copied
        ' fields after them.
        For Each Gone As String In Existing.Keys.Where(Function(K) IsGain(K)).ToList()

            ToWrite.Add(New KeyValuePair(Of String, String)(Gone, ""))
        Next

        For Each Field As KeyValuePair(Of String, String) In Held_.Fields
            Dim Had As String = ""

            ' TITLE and TRACK only when the target has none
            If Not (Ones.Contains(Field.Key, StringComparer.OrdinalIgnoreCase) AndAlso Existing.TryGetValue(Field.Key, Had) AndAlso (Had.Trim() <> "")) Then ToWrite.Add(Field)
        Next

        ' Write is skipped when nothing needs writing. Write fills Broken when it fails.
        If (ToWrite.Count > 0) AndAlso Not TagFields.Write(FullPath, ToWrite, Broken) Then

            Missed += 1

            ' Only the first reason is kept.
            If Why = "" Then Why = ReasonOf(Broken, FullPath)
        ElseIf ToWrite.Count > 0 Then
            Wrote = True
        End If

        ' The cover
        If (Held_.Cover IsNot Nothing) AndAlso (Held_.Cover.Data IsNot Nothing) AndAlso (Held_.Cover.Data.Length > 0) Then
            If TagFields.SetCover(FullPath, Held_.Cover.Data, Held_.Cover.Mime) Then
                Wrote = True
            Else
                ' A cover failure counts but gives no reason.
                Missed += 1
            End If
        End If

        Return Missed

    End Function

    ' ANNOUNCE ----------------------------------------------------------------------------------------

    ''' <summary>
    ''' <para>
    ''' Raised with the paths of files whose tags were changed.
    ''' </para>
    ''' </summary>
    Public Shared Event Changed(ByVal Paths As IReadOnlyList(Of String))

    Public Shared Sub Announce(ByVal Paths As IEnumerable(Of String))

        ' A failing listener is ignored
        Try
            ' Nothing becomes an empty list. With several listeners, one that throws also stops
            ' those after it.
            RaiseEvent Changed(If(Paths, Array.Empty(Of String)()).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList())
        Catch
        End Try

    End Sub

    ' CLEAR -------------------------------------------------------------------------------------------

    ''' <summary>
    ''' <para>
    ''' Lets go of the held tags.
    ''' </para>
    ''' </summary>
    Public Shared Sub Clear()

        ' Nothing means the same as an empty held set for every property.
        Sheets = Nothing

    End Sub

End Class
