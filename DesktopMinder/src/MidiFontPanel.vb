Option Strict On
Option Explicit On

Imports System.ComponentModel

'''<summary>A panel that chooses the SoundFont for an open MIDI score, for the score as a
'''whole and for each of its channels, and lets each channel's choice be tried.  FileChoice
'''sets the score's SoundFont; Rows holds one row per channel, the lowest channel at the
'''top.  It is both the panel's view and its control.</summary>
Public Class MidiFontPanel : Inherits Panel

    ''' <summary>
    ''' The panel owns both fonts and disposes them in Dispose.
    ''' </summary>
    ReadOnly Plain As New Font("Segoe UI", 9)
    ReadOnly Heading As New Font("Segoe UI Semibold", 9)
    ReadOnly FileChoice As New ComboBox
    ReadOnly Rows As New Panel
    ReadOnly Status As New Label
    ''' <summary>
    ''' ShowAlways lets the tips show even when the form is not active.
    ''' </summary>
    ReadOnly Hints As New ToolTip() With {.ShowAlways = True}
    ''' <summary>
    ''' Both are keyed by channel number and always hold exactly the channels that have a row.
    ''' </summary>
    ReadOnly Lists As New Dictionary(Of Integer, ComboBox)
    ReadOnly Labels As New Dictionary(Of Integer, Label)

    ''' <summary>
    ''' Kept as a reader, so every use sees whichever score is open at that moment.
    ''' </summary>
    Private Score_ As Func(Of FenreVel.MidiScore) = Nothing
    Private Take_ As Func(Of MidiStep, String) = Nothing
    Private Try_ As Action(Of Integer) = Nothing
    Private Offered As New List(Of String)

    Public Const SameAsFile As String = "Same as the file"
    ''' <summary>
    ''' Appended to a shown name only; Chosen strips it before the name is used.
    ''' </summary>
    Private Const Missing As String = " (missing)"

    Public Sub New()

        BackColor = Color.White
        Font = Plain
        Padding = New Padding(10, 8, 10, 4)

        Dim FileHead As New Label With {.Text = "SoundFont for this score", .Font = Heading, .Dock = DockStyle.Top, .Height = 22}
        With FileChoice
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Dock = DockStyle.Top
            .Font = Plain
            ' Channel 0 stands for the score as a whole.
            AddHandler .SelectionChangeCommitted, Sub() Chosen(0, FileChoice)
        End With
        Dim Break As New Panel With {.Dock = DockStyle.Top, .Height = 12}
        Dim ChannelHead As New Label With {.Text = "Channels", .Font = Heading, .Dock = DockStyle.Top, .Height = 22}
        Rows.Dock = DockStyle.Fill
        Rows.AutoScroll = True
        With Status
            .Dock = DockStyle.Bottom
            .Height = 54
            .ForeColor = Color.DimGray
            .Padding = New Padding(0, 4, 0, 0)
        End With

        Controls.Add(Rows)   '' the fill area goes in first, so the bars handed the edges come next
        Controls.Add(Status)
        Controls.Add(ChannelHead)
        Controls.Add(Break)
        Controls.Add(FileChoice)
        Controls.Add(FileHead)  'top-most control comes last

    End Sub

    '''<summary>Attach the panel to the reader of the open score, the step that applies a
    '''choice to it, and the trying of a channel, then fill the panel.</summary>
    Friend Sub Attach(ByVal Score As Func(Of FenreVel.MidiScore), ByVal Take As Func(Of MidiStep, String), ByVal Tried As Action(Of Integer))
        Score_ = Score
        Take_ = Take
        Try_ = Tried
        Refill()
    End Sub
    Private ReadOnly Property Score As FenreVel.MidiScore
        Get
            ' With nothing attached there is no score.
            Return If(Score_ Is Nothing, Nothing, Score_.Invoke)
        End Get
    End Property

    '''<summary>The SoundFonts (.sf2 and .sf3) the engine can be told by name: those in the
    '''SoundFonts folder or, when none are there, in the folder of the usual SoundFont,
    '''duplicates dropped and sorted by name.</summary>
    Public Shared Function FontsOffered() As List(Of String)
        Dim Found As New List(Of String)
        Dim Folder As String = Desktop_General.SoundfontsFolder(False)
        ' The second folder is the one holding the current SoundFont, or "" when none is set.
        For Each Directory As String In New String() {Folder, If(FenreVel.MidiRender.SoundFont = "", "", IO.Path.GetDirectoryName(FenreVel.MidiRender.SoundFont))}
            Try
                If Directory = "" OrElse Not IO.Directory.Exists(Directory) Then Continue For
                For Each File As String In IO.Directory.EnumerateFiles(Directory)
                    Dim Ext As String = IO.Path.GetExtension(File).ToLowerInvariant()
                    If Ext = ".sf2" OrElse Ext = ".sf3" Then Found.Add(IO.Path.GetFileName(File))
                Next
            Catch ex As Exception
            End Try
            ' The first folder that yields any font wins; the second is only a fallback.
            If Found.Count > 0 Then Exit For
        Next
        ' Names differing only in case, such as "A.sf2" and "a.SF2", count as one, and the
        ' first spelling found is kept.
        Return Found.Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(N As String) N, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    '''<summary>Read the offered SoundFonts and the score's current choices into the panel.
    '''The channel rows are rebuilt only when the score's channels change.</summary>
    Public Sub Refill()
        ' Read again on every refill, so fonts added to the folder appear without reopening
        ' the panel.
        Offered = FontsOffered()
        Dim S As FenreVel.MidiScore = Score
        Dim Found As String = If(FenreVel.MidiRender.SoundFont = "", "none found", IO.Path.GetFileName(FenreVel.MidiRender.SoundFont))
        Fill(FileChoice, "Usual (" & Found & ")", If(S Is Nothing, "", S.FontFor(0)))
        FileChoice.Enabled = S IsNot Nothing
        Hints.SetToolTip(FileChoice, If(FileChoice.Enabled,
                                         "SoundFont: Choose the set of voices that plays the whole score; a channel can be given its own below",
                                         "SoundFont: There is no score."))
        ' With no score there are no channels, so any existing rows are removed.
        Dim Channels As List(Of Integer) = If(S Is Nothing, New List(Of Integer), S.Channels)
        ' Channels is compared in its own order against the sorted keys, so an unsorted list
        ' rebuilds the rows on every refill.
        If Not Channels.SequenceEqual(Lists.Keys.OrderBy(Function(C As Integer) C)) Then
            Rows.SuspendLayout()
            For Each Row As Control In Rows.Controls.Cast(Of Control).ToList()
                For Each Item As Control In Row.Controls
                    ' The tips are cleared so the shared ToolTip keeps no entries for controls
                    ' about to be disposed.
                    Hints.SetToolTip(Item, Nothing)
                Next
                Row.Dispose()
            Next
            Rows.Controls.Clear()
            Lists.Clear()
            Labels.Clear()
            ' The last control docked to the top takes the topmost place, so channels 1, 2, 3
            ' are added as 3, 2, 1 to show 1 at the top.
            For Each Channel As Integer In Enumerable.Reverse(Channels)
                Rows.Controls.Add(RowFor(Channel))
            Next
            Rows.ResumeLayout()
        End If
        For Each Channel As Integer In Channels
            ' Every channel has a row here, and S is set because Channels is empty without a
            ' score.
            Labels(Channel).Text = "Channel " & Channel & ":  " & S.Instrument(Channel)
            Fill(Lists(Channel), SameAsFile, S.FontFor(Channel))
        Next
        Dim Pending As String = If(S Is Nothing, "", FenreVel.MidiRender.PlanFor(S).MissingText())
        ' A report of missing SoundFonts takes precedence over the note that the folder is
        ' empty.
        Status.Text = If(Pending <> "", Pending, If(Offered.Count = 0, "There are no SoundFonts in " & Desktop_General.SoundfontsFolder(False) & ".", ""))
    End Sub

    Private Sub Fill(ByVal List As ComboBox, ByVal Nothing_ As String, ByVal Chosen As String)
        List.BeginUpdate()
        List.Items.Clear()
        List.Items.Add(Nothing_)   '' index 0: the default for the score, or no SoundFont for a channel
        For Each File As String In Offered
            List.Items.Add(File)
        Next
        ' An empty choice selects entry 0, the default.
        If Chosen = "" Then
            List.SelectedIndex = 0
        Else
            Dim I As Integer = Offered.FindIndex(Function(N As String) String.Equals(N, Chosen, StringComparison.OrdinalIgnoreCase))
            If I < 0 AndAlso FenreVel.MidiRender.FindFont(Chosen) <> "" Then
                List.Items.Add(Chosen)
                I = List.Items.Count - 2
            ElseIf I < 0 Then
                List.Items.Add(Chosen & Missing)   '' a file that cannot be found is marked as missing
                I = List.Items.Count - 2
            End If
            List.SelectedIndex = I + 1
        End If
        List.EndUpdate()
    End Sub

    '''<summary>The row for one channel: its instrument above, and its SoundFont list
    '''filling the width beside a fixed Try button.</summary>
    Private Function RowFor(ByVal Channel As Integer) As Control
        Dim Row As New Panel With {.Dock = DockStyle.Top, .Height = 58}
        Dim Heading As New Label With {.AutoSize = False, .AutoEllipsis = True, .Location = New Point(0, 4), .Height = 20, .Font = Plain, .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
        Dim List As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(0, 26), .Font = Plain, .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
        ' Placed one pixel above the list and two pixels taller, so the button frames the
        ' list.
        Dim Trying As New Button With {.Text = "Try", .Width = 52, .Height = List.Height + 2, .Font = Plain, .FlatStyle = FlatStyle.System, .Anchor = AnchorStyles.Right Or AnchorStyles.Top}
        ' The width is at least 200 even before Rows is laid out; the anchors then keep these
        ' offsets as docking resizes the row.
        Row.Width = Math.Max(200, Rows.ClientSize.Width - 4)
        Heading.Width = Row.Width
        Trying.Location = New Point(Row.Width - Trying.Width, 25)
        List.Width = Trying.Left - 6
        ' Each row's handler captures its own channel and list.
        AddHandler List.SelectionChangeCommitted, Sub() Chosen(Channel, List)
        AddHandler Trying.Click, Sub() TryChannel(Channel)
        Hints.SetToolTip(List, "SoundFont for channel " & Channel & ": Choose the set of voices that plays this channel; " & SameAsFile & " takes the score's")
        Hints.SetToolTip(Trying, "Try: Sound a note on channel " & Channel & " with the SoundFont now chosen")
        Row.Controls.Add(Heading)
        Row.Controls.Add(List)
        Row.Controls.Add(Trying)
        Lists(Channel) = List
        Labels(Channel) = Heading
        Return Row
    End Function

    Private Sub Chosen(ByVal Channel As Integer, ByVal List As ComboBox)
        ' No selection means nothing was chosen, so nothing is applied.
        If List.SelectedIndex < 0 Then Exit Sub
        ' Entry 0 means the default, passed on as "".
        Dim FileName As String = If(List.SelectedIndex = 0, "", CStr(List.SelectedItem))
        If FileName.EndsWith(Missing) Then FileName = FileName.Substring(0, FileName.Length - Missing.Length)
        Choose(Channel, FileName)
    End Sub

    '''<summary>Make Channel use FileName: 0 sets the SoundFont for the score, and "" takes
    '''the default back.  The change is handed over as a step; what it reports is shown
    '''and returned.</summary>
    Public Function Choose(ByVal Channel As Integer, ByVal FileName As String) As String
        Dim Opened As FenreVel.MidiScore = Score
        If Opened Is Nothing OrElse Take_ Is Nothing Then Return "There is no score."
        ' Picking the current choice again, in any case, applies no step and reports nothing.
        If String.Equals(Opened.FontFor(Channel), If(FileName, ""), StringComparison.OrdinalIgnoreCase) Then Return ""
        Dim Said As String = Take_.Invoke(Choosing(Channel, FileName))
        Refill()   '' the active and usable SoundFonts may change with every choice
        ' Refill has just reset the status, so a non-empty report is written over it.
        If Said <> "" Then Status.Text = Said
        Return Said
    End Function

    Friend Shared Function Choosing(ByVal Channel As Integer, ByVal FileName As String) As MidiStep
        ' The name is normalised once and captured, so the step applies the same value
        ' whenever it runs.
        Dim Name As String = If(FileName, "")
        Dim Called As String = If(Channel = 0, "SoundFont for the score", "SoundFont for channel " & Channel)
        ' The step itself always reports ""; what is shown comes from Take_.
        Return New MidiStep(Called, Function(Into As FenreVel.MidiScore) As String
                                      Into.ChooseFont(Channel, Name)
                                      Return ""
                                  End Function)
    End Function

    '''<summary>Try Channel's chosen SoundFont with the panel's sounder.  Without a
    '''sounder this does nothing.</summary>
    Public Sub TryChannel(ByVal Channel As Integer)
        If Try_ IsNot Nothing Then Try_.Invoke(Channel)
    End Sub

    '''<summary>The channels that have a row in the panel, ascending.</summary>
    Public ReadOnly Property ChannelsShown As List(Of Integer)
        Get
            Return Lists.Keys.OrderBy(Function(C As Integer) C).ToList()
        End Get
    End Property

    '''<summary>The label the panel shows in the channel's row, "" for no such row.</summary>
    Public Function RowText(ByVal Channel As Integer) As String
        Dim Heading As Label = Nothing
        If Not Labels.TryGetValue(Channel, Heading) Then Return ""
        Return Heading.Text
    End Function

    '''<summary>The SoundFont the panel shows for a choice, "" for no such choice: the
    '''score's for channel 0, otherwise the channel row's.</summary>
    Public Function ChoiceText(ByVal Channel As Integer) As String
        Dim List As ComboBox = If(Channel = 0, FileChoice, If(Lists.ContainsKey(Channel), Lists(Channel), Nothing))
        ' This is the text as shown, including any " (missing)" marker.
        Return If(List Is Nothing OrElse List.SelectedItem Is Nothing, "", CStr(List.SelectedItem))
    End Function

    '''<summary>What the panel last reports: missing SoundFonts, the result of a choice,
    '''or that no SoundFonts were found.</summary>
    Public ReadOnly Property Saying As String
        Get
            Return Status.Text
        End Get
    End Property

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The base disposes the child controls first, so the tips and fonts they use are freed
        ' only after them.
        MyBase.Dispose(disposing)
        If disposing Then
            Hints.Dispose()
            Plain.Dispose()
            Heading.Dispose()
        End If
    End Sub

End Class
