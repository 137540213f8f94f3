Imports FenreVel

''' <summary>The sidebar's state — which panel is open, how wide the column stands, the panels' order and which have been taken
''' off the strip — drawn from and written back to the Registry, so the whole set survives a relaunch.</summary>
Public NotInheritable Class Sidebar_Settings

    ''' <summary>
    ''' Each stored value lives under its own registry name; renaming one loses what users already
    ''' have saved.
    ''' </summary>
    Const KeyOpen As String = "Sidebar_Open"      'The open panels' captions
    Const KeyExtent As String = "Sidebar_Extent"  'The column's width
    Const KeyOrder As String = "Sidebar_Order"     'The panels' order — the top section then the end section, joined by "||"; empty when uncustomised
    Const KeyHidden As String = "Sidebar_Hidden"  'The panels taken off the strip — "|"-joined; "" when all present

    Private Shared Opened As String = ""   'the open panels' captions — "Name|Name|…"; "" when closed
    Private Shared Wide As Integer = 0     'the column's width — 0 until known
    Private Shared Ordered As String = ""  'the panels' order — "Top|Top||Strip|Strip"; "" when the captions own their order
    Private Shared Away As String = ""     'the panels off the strip — "|"-joined; "" when all present
    Private Shared Loaded As Boolean = False
    Public Shared Property Persisting As Boolean = True

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property OpenPanel As String
        Get
            Load()
            ' Only the first open caption is returned; an empty Opened splits to one empty entry,
            ' so this gives "" when nothing is open.
            Return Opened.Split("|"c)(0)
        End Get
    End Property

    Public Shared ReadOnly Property Extent As Integer
        Get
            Load()
            Return Wide
        End Get
    End Property

    Private Shared Sub Load()
        If Loaded Then Exit Sub

        ' Set before the Persisting check and the Try, so the registry is read at most once, even
        ' when that read throws.
        Loaded = True
        If Not Persisting Then Exit Sub
        Try
            Using The_Key As New SystemRegistry
                Opened = The_Key.Value(KeyOpen)
                Wide = The_Key.IntValue(KeyExtent)
                Ordered = The_Key.Value(KeyOrder)
                Away = The_Key.Value(KeyHidden)
            End Using
            'Drop the Viewer panel from the stored lists as they load, and write them back when that changed them.
            Dim Seen As String = Opened & "~" & Ordered & "~" & Away
            Opened = Pruned(Opened)
            Ordered = Pruned(Ordered)
            Away = Pruned(Away)
            ' Written back only when pruning altered a list. The "~" joins let one comparison
            ' cover all three lists.
            If Opened & "~" & Ordered & "~" & Away <> Seen Then Save()
        Catch
        End Try
    End Sub

    ''' <summary>A panel list with the Viewer panel and empty entries dropped from each of its "||"-separated sections; "" when
    ''' every section is left empty.</summary>
    Public Shared Function Pruned(List As String) As String
        ' Nothing is treated as "". Example: "Viewer|A||B" gives "A||B", while "Viewer||" gives ""
        ' because both sections end up empty.
        Dim [Each] = If(List, "").Split({"||"}, StringSplitOptions.None)
        For It = 0 To [Each].Length - 1
            [Each](It) = String.Join("|", [Each](It).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(C) Not String.Equals(C, "Viewer", StringComparison.OrdinalIgnoreCase)))
        Next
        Return If([Each].All(Function(Part) Part = ""), "", String.Join("||", [Each]))
    End Function

    Private Shared Sub Save()
        If Not Persisting Then Exit Sub
        Try
            Using The_Key As New SystemRegistry
                The_Key.Value(KeyOpen) = Opened
                The_Key.SetValue(KeyExtent, Wide)
                The_Key.Value(KeyOrder) = Ordered
                The_Key.Value(KeyHidden) = Away
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>Stores what a strip shows — its open panels, its width and, when it has been arranged, the order and
    ''' removals — so the sidebar reopens as it was left. Nothing is written when nothing has changed.</summary>
    Public Shared Sub Take(Strip As SlideBox)
        If Strip Is Nothing Then Exit Sub

        Load()
        Try
            'The open are read as captions — an index held past a Remove would land on the wrong panel.
            Dim Open As New List(Of String)
            For Each index In Strip.OpenIndices
                If index >= 0 AndAlso index < Strip.Panels.Count Then Open.Add(Strip.Panels(index).Caption)
            Next
            Dim Opens = String.Join("|", Open)
            Dim Width = Strip.PanelExtent
            ' An unarranged strip keeps the order already stored rather than clearing it.
            Dim Order As String = If(Strip.IsArranged, String.Join("|", Strip.TopCaptions()) & "||" & String.Join("|", Strip.EndCaptions()), Ordered)
            Dim Above = Strip.Panels.Select(Function(P) P.Caption).ToList()
            Dim OnStrip = Strip.Panels.Where(Function(P) Not P.OnStrip).Select(Function(P) P.Caption).ToList()
            ' Stored hidden captions that match no panel on this strip are kept, so panels this
            ' strip lacks stay hidden.
            Dim HaveOn = Away.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(C) Not Above.Contains(C, StringComparer.OrdinalIgnoreCase))
            ' Merged case-insensitively, so a caption already listed is not added twice.
            Dim LeftOut = String.Join("|", HaveOn.Concat(OnStrip).Distinct(StringComparer.OrdinalIgnoreCase))
            ' Unchanged state returns here, before any registry write.
            If Opens = Opened AndAlso Width = Wide AndAlso Order = Ordered AndAlso LeftOut = Away Then Exit Sub

            Opened = Opens
            ' A width of 0 or less never replaces a known width.
            If Width > 0 Then Wide = Width
            Ordered = Order
            Away = LeftOut
            Save()
        Catch
        End Try
    End Sub

    ''' <summary>Restores a sidebar's state to a strip — its width, off-strip panels, order, and open panels — so it reopens as it was left.</summary>
    Public Shared Sub ApplyTo(Strip As SlideBox)
        If Strip Is Nothing Then Exit Sub

        Load()
        Try
            ' A Wide of 0 means no width was ever stored, so the strip keeps its own.
            If Wide > 0 Then Strip.PanelExtent = Wide
            Dim Gone = Away.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
            'Set which panels are on the strip and their order before any is opened.
            For Each P In Strip.Panels
                P.OnStrip = Not Gone.Contains(P.Caption, StringComparer.OrdinalIgnoreCase)
            Next
            If Ordered <> "" Then
                ' A stored order with no "||" yields one section; the end section then becomes
                ' empty.
                Dim Lines = Ordered.Split({"||"}, StringSplitOptions.None)
                Strip.Arrange(Lines(0).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries), If(Lines.Length > 1, Lines(1).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries), Array.Empty(Of String)))
            End If
            'Each remembered open is matched to its panel by caption, so it is found wherever the Arrange above put it.
            Dim Open As New List(Of Integer)
            For Each Name In Opened.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                For Found = 0 To Strip.Panels.Count - 1
                    ' Only the first panel whose caption matches, ignoring case, is opened for
                    ' each remembered name.
                    If String.Equals(Strip.Panels(Found).Caption, Name, StringComparison.OrdinalIgnoreCase) Then Open.Add(Found) : Exit For
                Next
            Next
            ' When no remembered caption matches a panel, the strip is collapsed.
            If Open.Count = 0 Then Strip.Collapse() Else Strip.OpenOnly(Open)
        Catch
        End Try
    End Sub

End Class
