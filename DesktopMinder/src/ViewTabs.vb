' Shows a tab strip whose first tab always carries a title, and whose other tabs are view modes,
' write-ups or both, with each tab's Tag telling which. Offer, OfferFacets and OfferBoth rebuild
' the other tabs through Clear. Mark and MarkFacet select tabs quietly, while a user's choice
' raises ModeChosen or FacetChosen. The Marking flag separates these two paths. In the mixed
' layout from OfferBoth, one mode tab and one facet tab can both be drawn as chosen.
Option Strict On
Option Explicit On

Imports System.ComponentModel

''' <summary>
''' The row of tabs along the top of a document window. The first tab carries
''' the document's title; the others offer the ways to view the document and
''' its write-ups.
''' </summary>
<DesignerCategory("Code")>
Friend Class ViewTabs
    Inherits TabControl

    ''' <summary>
    ''' Longer titles are cut to 59 characters plus an ellipsis, so the title tab shows at most 60
    ''' characters.
    ''' </summary>
    Private Const LongestShown As Integer = 60

    Public Event ModeChosen(ByVal Mode As DocumentMode)
    Public Event FacetChosen(Key As String)
    ''' <summary>
    ''' Where is in control coordinates; an empty Key means the click was off the tabs.
    ''' </summary>
    Public Event FacetMenuAsked(Key As String, Where As Point)

    ''' <summary>
    ''' Shared by every instance; Chosen is also the control's own font, so tabs are sized for bold
    ''' text.
    ''' </summary>
    Private Shared ReadOnly Plain As New Font("Segoe UI", CType(9, Single), FontStyle.Regular)
    Private Shared ReadOnly Chosen As New Font("Segoe UI", CType(9, Single), FontStyle.Bold)
    Private Shared ReadOnly Titled As New Font("Segoe UI", CType(9, Single), FontStyle.Bold Or FontStyle.Italic)

    ''' <summary>
    ''' The title tab, created once and kept at the front; Clear removes every other tab but never
    ''' this one.
    ''' </summary>
    Private ReadOnly NameTab As New TabPage("")
    Private FullTitle As String = ""

    ''' <summary>
    ''' True while this code changes tabs or the selection itself. OnSelecting and
    ''' OnSelectedIndexChanged check it, so such changes raise no event and may select the title
    ''' tab.
    ''' </summary>
    Private Marking As Boolean = False
    ''' <summary>
    ''' Set by OfferBoth. When true, drawing highlights MarkedMode and MarkedFacet rather than the
    ''' selected tab, and ShowsFacets compares only the facet tabs.
    ''' </summary>
    Private Mixed As Boolean = False
    ''' <summary>
    ''' The last mode tab and facet tab marked or chosen, kept separately so both can stay
    ''' highlighted in the mixed layout.
    ''' </summary>
    Private MarkedMode As TabPage = Nothing
    Private MarkedFacet As TabPage = Nothing

    Public Sub New()
        ' Owner drawing hands each tab to OnDrawItem, which chooses its font and background.
        DrawMode = TabDrawMode.OwnerDrawFixed
        ShowToolTips = True
        Padding = New Point(10, 3)
        Font = Chosen
        TabPages.Add(NameTab)
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        ' Puts the bold font back in case it was changed after construction, and fixes the tab
        ' height at 24 pixels.
        If Not Chosen.Equals(Font) Then Font = Chosen
        ItemSize = New Size(0, 24)
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Title() As String
        Get
            Return FullTitle
        End Get
        Set(ByVal value As String)
            ' Null becomes empty. Title returns the full text while the tab shows the shortened
            ' form; a 75-character title shows its first 59 characters and an ellipsis.
            FullTitle = If(value, "")
            NameTab.Text = If(FullTitle.Length > LongestShown, FullTitle.Substring(0, LongestShown - 1) & "…", FullTitle)
            Invalidate()
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Tip() As String
        Get
            Return If(NameTab.ToolTipText, "")
        End Get
        Set(ByVal value As String)
            NameTab.ToolTipText = If(value, "")
        End Set
    End Property

    ''' <summary>Lay out the tabs, one per way to see the document, without choosing one</summary>
    Public Sub Offer(ByVal Modes As IEnumerable(Of DocumentMode), ByVal Wording As Func(Of DocumentMode, String))
        ' Clears first, so a null list leaves only the title tab. Marking stays set while tabs are
        ' added, so no ModeChosen is raised even if the selection moves.
        Clear()
        If Modes Is Nothing Then Return
        Marking = True
        Try
            For Each Mode In Modes
                TabPages.Add(New TabPage(Wording(Mode)) With {.Tag = Mode})
            Next
        Finally
            Marking = False
        End Try
    End Sub

    ''' <summary>Lay out the document's visible write-ups, one tab per Facet, not choosing one</summary>
    Public Sub OfferFacets(ByVal Facets As IEnumerable(Of Facet))
        ' Each tab's Tag is its Facet, which lets MarkFacet, ShowsFacets and the right-click menu
        ' find it again.
        Clear()
        If Facets Is Nothing Then Return
        Marking = True
        Try
            For Each Fact In Facets
                TabPages.Add(New TabPage(Fact.Caption) With {.Tag = Fact, .ToolTipText = Fact.Tip})
            Next
        Finally
            Marking = False
        End Try
    End Sub

    ''' <summary>Lay out the Modes AND the document's visible Facets in one shelf.</summary>
    Public Sub OfferBoth(ByVal Modes As IEnumerable(Of DocumentMode), ByVal Wording As Func(Of DocumentMode, String),
                         ByVal Facets As IEnumerable(Of Facet))
        ' Mode tabs come before facet tabs. Mixed is set even when both lists are null, and Clear
        ' resets it at the next rebuild.
        Clear()
        Marking = True
        Try
            If Modes IsNot Nothing Then
                For Each Mode In Modes
                    TabPages.Add(New TabPage(Wording(Mode)) With {.Tag = Mode})
                Next
            End If
            If Facets IsNot Nothing Then
                For Each Fact In Facets
                    TabPages.Add(New TabPage(Fact.Caption) With {.Tag = Fact, .ToolTipText = Fact.Tip})
                Next
            End If
            Mixed = True
        Finally
            Marking = False
        End Try
    End Sub

    ''' <summary>
    ''' Resets Mixed and both marks, then removes and disposes every tab but the title. The list is
    ''' copied first because removal changes TabPages.
    ''' </summary>
    Public Sub Clear()
        Marking = True
        Try
            Mixed = False
            MarkedMode = Nothing
            MarkedFacet = Nothing
            For Each Page In TabPages.Cast(Of TabPage).Where(Function(P) Not P Is NameTab).ToList()
                TabPages.Remove(Page)
                Page.Dispose()
            Next
        Finally
            Marking = False
        End Try
    End Sub

    ''' <summary>Show a Mode's tab as the one that is on</summary>
    Public Sub Mark(ByVal Mode As DocumentMode)
        ' Selects the first tab whose Tag is this mode; with no such tab nothing changes.
        ' Selection happens under Marking, so no ModeChosen is raised.
        For Each Page As TabPage In TabPages
            If TypeOf Page.Tag Is DocumentMode AndAlso CInt(Page.Tag) = Mode Then
                Marking = True
                Try
                    SelectedTab = Page
                    MarkedMode = Page
                Finally
                    Marking = False
                End Try
                ' A redraw is needed because in the mixed layout the highlight follows MarkedMode,
                ' not the selection.
                Invalidate()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Is this row already the row for these write-ups?</summary>
    Public Function ShowsFacets(ByVal Facets As IList(Of Facet)) As Boolean
        ' Compares, in order, the tabs other than the title (only the facet tabs in the mixed
        ' layout) with Facets: Keys ignoring case, Captions exactly. A mode tab in an unmixed row
        ' fails the check. Null returns False, and an empty list matches a row holding only the
        ' title.
        If Facets Is Nothing Then Return False
        Dim Pages = TabPages.Cast(Of TabPage).Where(Function(P) Not P Is NameTab AndAlso (Not Mixed OrElse TypeOf P.Tag Is Facet)).ToList()
        If Pages.Count <> Facets.Count Then Return False
        For I = 0 To Pages.Count - 1
            Dim Fact = TryCast(Pages(I).Tag, Facet)
            If Fact Is Nothing OrElse
               Not String.Equals(Fact.Key, Facets(I).Key, System.StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(Fact.Caption, Facets(I).Caption, System.StringComparison.Ordinal) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Show a write-up's tab as the one that is on - for instance when the code put it there</summary>
    Public Sub MarkFacet(ByVal Key As String)
        ' The first facet whose Key matches, ignoring case, is selected under Marking, so no
        ' FacetChosen is raised; an unknown key changes nothing.
        For Each Page As TabPage In TabPages
            Dim Fact = TryCast(Page.Tag, Facet)
            If Fact IsNot Nothing AndAlso String.Equals(Fact.Key, Key, System.StringComparison.OrdinalIgnoreCase) Then
                Marking = True
                Try
                    SelectedTab = Page
                    MarkedFacet = Page
                Finally
                    Marking = False
                End Try
                Invalidate()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Every tab as one line, divided by bars - so that a caller can tell whether it changed.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Offered() As String
        Get
            ' The title tab is left out, so a row with only the title gives an empty string; two
            ' tabs captioned A and B give A|B.
            Return String.Join("|", TabPages.Cast(Of TabPage).Where(Function(P) Not P Is NameTab).Select(Function(P) P.Text))
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Lit() As String
        Get
            ' Empty when nothing or only the title is selected.
            Dim Page As TabPage = SelectedTab
            If Page Is Nothing OrElse Page Is NameTab Then Return ""
            Return Page.Text
        End Get
    End Property

    ''' <summary>Choose the tab with these words, if there is one</summary>
    Public Function Choose(ByVal Words As String) As Boolean
        ' Matches tab text ignoring case and skips the title. Unlike Mark, it selects without
        ' Marking, so a change of selection raises ModeChosen or FacetChosen.
        For Each Page As TabPage In TabPages
            If Not Page Is NameTab AndAlso String.Equals(Page.Text, Words, System.StringComparison.OrdinalIgnoreCase) Then
                SelectedTab = Page
                Return True
            End If
        Next
        Return False
    End Function

    Protected Overrides Sub OnSelecting(ByVal e As TabControlCancelEventArgs)
        ' The user cannot pick the title tab while other tabs exist; under Marking, or when it is
        ' the only tab, it may be selected.
        If Not Marking AndAlso e.TabPage Is NameTab AndAlso TabPages.Count > 1 Then
            e.Cancel = True
        Else
            MyBase.OnSelecting(e)
        End If
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        ' Only changes made outside Marking reach here, and a tab without a Tag, such as the
        ' title, raises nothing.
        If Not Marking Then
            Dim Page As TabPage = SelectedTab
            If Not Page Is Nothing AndAlso Page.Tag IsNot Nothing Then
                If TypeOf Page.Tag Is Facet Then
                    MarkedFacet = Page
                    RaiseEvent FacetChosen(CType(Page.Tag, Facet).Key)
                ElseIf TypeOf Page.Tag Is DocumentMode Then
                    MarkedMode = Page
                    RaiseEvent ModeChosen(CType(Page.Tag, DocumentMode))
                End If
                Invalidate()
            End If
        End If
    End Sub

    ' A right-click on a write-up's tab asks for that write-up's menu
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Acts only when the row holds at least one facet tab. A right-click on a mode tab or the
        ' title tab raises nothing, and one on a facet tab raises that facet's key.
        If e.Button = MouseButtons.Right AndAlso
           TabPages.Cast(Of TabPage).Any(Function(P) TypeOf P.Tag Is Facet) Then
            For I As Integer = 0 To TabPages.Count - 1
                ' e.Location and GetTabRect both use control coordinates, so the point is passed
                ' on unchanged.
                If GetTabRect(I).Contains(e.Location) Then
                    Dim Fact As Facet = TryCast(TabPages(I).Tag, Facet)
                    If Fact Is Nothing Then Return
                    RaiseEvent FacetMenuAsked(Fact.Key, e.Location)
                    Return
                End If
            Next
            RaiseEvent FacetMenuAsked("", e.Location) ' A right-click off the tabs asks for the bar's own menu
        End If
    End Sub

    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
        If e.Index >= 0 AndAlso e.Index < TabPages.Count Then
            Dim Page As TabPage = TabPages(e.Index)
            Dim Title As Boolean = Page Is NameTab
            ' In the mixed layout a mode tab and a facet tab can both be highlighted, because each
            ' kind keeps its own mark; otherwise only the selected tab is. The title tab is never
            ' highlighted but is drawn in bold italics.
            Dim IsChosen As Boolean = (If(Mixed, Page Is MarkedMode OrElse Page Is MarkedFacet, e.Index = SelectedIndex)) AndAlso Not Title
            Dim R As Rectangle = e.Bounds
            Using B As New SolidBrush(If(IsChosen, SystemColors.Window, SystemColors.Control))
                e.Graphics.FillRectangle(B, R)
            End Using
            ' NoPrefix makes an ampersand in a caption show as written rather than underline the
            ' next letter.
            TextRenderer.DrawText(e.Graphics, Page.Text,
                If(Title, Titled, If(IsChosen, Chosen, Plain)), R, SystemColors.ControlText,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
        End If
    End Sub

End Class
