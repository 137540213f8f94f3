Imports System.IO

''' <summary>A plan for which MIDI fonts are played with which track connected to which font and preset.</summary>
Public NotInheritable Class MidiFontPlan

    ''' <summary>The score for which this plan applies.</summary>
    Public Property Score As MidiScore

    ''' <summary>The primary soundfont to use if nothing has been specified for a track and channel.</summary>
    Public Property Usual As String = ""

    ''' <summary>The soundfonts specified to make the music sound, or if empty, the primary soundfont.</summary>
    Public ReadOnly Groups As New List(Of KeyValuePair(Of String, List(Of Integer)))

    ''' <summary>The names of the soundfonts specified that aren't there.</summary>
    Public ReadOnly Missing As New List(Of String)

    Public Property Chooses As Boolean

    ''' <summary>A text to briefly say who was not found and what is there instead, if successful.</summary>
    Public Function MissingText() As String
        If Missing.Count = 0 Then Return ""
        ' Example: "a.sf2, b.sf2 were not found, so c.sf2 plays instead." An empty Usual reads
        ' "nothing".
        Return String.Join(", ", Missing) & If(Missing.Count = 1, " was", " were") &
            " not found, so " & If(Usual = "", "nothing", IO.Path.GetFileName(Usual)) & " plays instead."
    End Function

    ''' <summary>A string that describes this plan with details.</summary>
    Public Function Describe() As String
        ' Each font's file name is followed by its numbers, as in "piano.sf2: 1,2".
        Return String.Join("; ", Groups.Select(Function(G) Path.GetFileName(G.Key) & ": " & String.Join(",", G.Value)))
    End Function

    ''' <summary>A stamp that quickly tells whether two plans warrant different font players.</summary>
    Friend Function Stamp() As String
        Dim L As New List(Of String)

        For Each G In Groups
            Dim N As Long = 0L

            Try
                ' The size makes a same-named file with a different length give a different stamp.
                ' A missing or unreadable file counts as 0 instead of throwing.
                N = New FileInfo(G.Key).Length
            Catch ex As Exception
            End Try

            ' Only the lowercased file name is used, so the folder and letter case do not change
            ' the stamp.
            L.Add(Path.GetFileName(G.Key).ToLowerInvariant & ":" & N & ":" & String.Join(",", G.Value))
        Next

        Return String.Join(";", L)
    End Function

End Class
