Imports System.IO
Imports System.Text
Imports System.Text.Json

''' <summary>The quiet save of the user's small choices: the colours picked, the
''' preferred canvas, and the rule words written for each letter of the script.
''' Each choice is kept, so the next session starts with the look already chosen
''' instead of asking again.</summary>
Public NotInheritable Class MemeMemory

    ' One lock for the save. The options page and the idea box may both try to
    ' keep the choices at once; this lock lets one in at a time.
    Private Shared ReadOnly Gate = New Object
    ''' <summary>
    ''' Nothing until the first Choices call, and again after Forget; once set, every caller shares
    ''' this one instance.
    ''' </summary>
    Private Shared Have As MemeChoices = Nothing

    ''' <summary>The folder that holds the choices save, set by the app. Empty until
    ''' the app sets it; until then choices are simply not written, never a crash.</summary>
    Public Shared Property Folder As String = ""

    ''' <summary>The place of the choices save, or empty when no folder was set.</summary>
    Private Shared Function Where_() As String
        If Folder = "" Then Return ""
        Return Path.Combine(Folder, "Choices.json")
    End Function

    Private Shared ReadOnly Layouts As String() = {"font-size", "text-align", "margin", "margin-top", "margin-right", "margin-bottom", "margin-left", "padding", "position", "z-index", "max-width", "width", "height", "float", "display"}

#Region " Choices "

    ''' <summary>The choices made before, read once from the save and then kept here.
    ''' The very first time, or when the save can not be read, this starts with a new,
    ''' empty set of choices.</summary>
    Public Shared Function Choices() As MemeChoices
        ' RememberLook and RememberLetters call this while already holding Gate; SyncLock is
        ' re-entrant on the same thread, so the nested lock does not block.
        SyncLock Gate
            If Have IsNot Nothing Then Return Have
            ' Set before the read so a missing or malformed save still leaves an empty set in
            ' place.
            Have = New MemeChoices()
            Try
                Dim there = Where_()
                If there <> "" AndAlso File.Exists(there) Then
                    ' A save holding only JSON null deserializes to Nothing, so a new set takes
                    ' its place.
                    Have = If(JsonSerializer.Deserialize(Of MemeChoices)(File.ReadAllText(there)), New MemeChoices())
                    If Have.Letters Is Nothing Then Have.Letters = New Dictionary(Of String, String)()
                End If
            Catch ex As Exception
                ' The next Keep then writes this empty set over the unreadable save.
                Have = New MemeChoices()
            End Try
            Return Have
        End SyncLock
    End Function

    ''' <summary>Forgets the choices already read, so the next call reads them from the
    ''' save again.</summary>
    Public Shared Sub Forget()
        SyncLock Gate
            Have = Nothing
        End SyncLock
    End Sub

    ''' <summary>Writes the choices to the save. A save that can not be written is
    ''' skipped; the app must never break for want of a remembered choice.</summary>
    Private Shared Sub Keep()
        ' Keep takes no lock of its own; both callers hold Gate around it.
        Try
            Dim there = Where_()
            If there = "" Then Return
            Directory.CreateDirectory(Path.GetDirectoryName(there))
            File.WriteAllText(there, JsonSerializer.Serialize(Have), New UTF8Encoding(False))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Remembers the colours and the canvas of the chosen look, so the same
    ''' ones come first the next time.</summary>
    Public Shared Sub RememberLook(Look As MemeLook)
        If Look Is Nothing Then Return
        SyncLock Gate
            Dim C = Choices()
            C.Colors = True
            C.Color1 = If(Look.Color1, "")
            C.Color2 = If(Look.Color2, "")
            C.Gradient = Look.Gradient
            ' Only these three canvases are kept; picture or any other value leaves the saved
            ' canvas as it was, while the colours are still kept.
            If Look.Canvas = "tall" OrElse Look.Canvas = "square" OrElse Look.Canvas = "wide" Then C.Canvas = Look.Canvas
            Keep()
        End SyncLock
    End Sub

    ''' <summary>Remembers the rule words written for the script, under the key they
    ''' name, skipping layout keys and unsafe values. Nothing is written when the
    ''' rules are unchanged.</summary>
    Public Shared Sub RememberLetters(Rule As IDictionary(Of String, String))
        If Rule Is Nothing Then Return
        SyncLock Gate
            Dim got As New Dictionary(Of String, String)()
            For Each p In Rule
                ' Keys equal after trimming collapse to one, and the later value wins.
                If Not String.IsNullOrWhiteSpace(p.Key) AndAlso Not String.IsNullOrWhiteSpace(p.Value) _
                   AndAlso Not Layouts.Contains(p.Key.Trim(), StringComparer.OrdinalIgnoreCase) _
                   AndAlso Clean(p.Value) Then
                    got(p.Key.Trim()) = p.Value.Trim()
                End If
            Next
            Dim C = Choices()
            ' The save is not rewritten when the count matches and every entry is present with the
            ' same value. Keys compare case-sensitively.
            If got.Count = C.Letters.Count AndAlso got.All(Function(P) C.Letters.ContainsKey(P.Key) _
               AndAlso C.Letters(P.Key) = P.Value) Then Return
            ' The whole set is replaced, so keys absent from Rule are dropped from the save.
            C.Letters = got
            Keep()
        End SyncLock
    End Sub

    ''' <summary>A rule value is accepted when it holds none of the marks that could
    ''' break out of a rule or bring in foreign markup.</summary>
    Public Shared Function Clean(Value As String) As Boolean
        Return Value IsNot Nothing AndAlso Value.IndexOfAny({"{"c, "}"c, "<"c, ">"c, ControlChars.Cr, ControlChars.Lf}) < 0
    End Function

    ''' <summary>Lays the remembered canvas over a fresh look, and the remembered
    ''' colours too when the look uses a coloured background and colours were ever
    ''' saved.</summary>
    Public Shared Sub Apply(Look As MemeLook, UsesBackground As Boolean)
        ' Look must not be Nothing. An empty saved Canvas means none was kept, and the look keeps
        ' its own.
        Dim C = Choices()
        If C.Canvas <> "" Then Look.Canvas = C.Canvas
        ' Colors turns True after any RememberLook, even with empty colours; an empty Color1 then
        ' clears the look's background.
        If UsesBackground AndAlso C.Colors Then
            Look.Color1 = C.Color1 : Look.Color2 = C.Color2 : Look.Gradient = C.Gradient
        End If
    End Sub

#End Region

End Class
