''' <summary>
''' Modal form that asks for a new search engine's name and results-page address. It is built in
''' code with fixed positions. Every edit to either box runs Judge, which asks WhyNot for the first
''' problem, shows it under the boxes, and enables Create only when there is none. Callers go
''' through the shared Asker delegate. By default it shows the form and returns a draft holding the
''' trimmed name and the normalized address, or Nothing when the form is cancelled. DialogControl
''' and DialogTipOf find controls, and their tooltips, by control name.
''' </summary>
Public NotInheritable Class SearchEngineDialog
    Inherits Form


    Private ReadOnly txt_Name As TextBox
    Private ReadOnly txt_Address As TextBox
    Private ReadOnly lbl_Why As Label
    Private ReadOnly cmd_Create As Button
    Private ReadOnly cmd_Cancel As Button
    Private ReadOnly Tips As ToolTip


    Public Sub New()
        Dim NewFont As New Font("Segoe UI", 9)
        Text = "New Search Engine"
        Font = NewFont
        AutoScaleMode = AutoScaleMode.Font
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(480, 206)

        ' AutoPopDelay is in milliseconds, so each tip stays up for twenty seconds, long enough to
        ' read the longer hints.
        Tips = New ToolTip With {.AutoPopDelay = 20000}

        Dim NameLabel As New Label With {
            .Text = "Name",
            .AutoSize = True,
            .Location = New Point(12, 17)}

        txt_Name = New TextBox With {
            .Name = "se_NameBox",
            .Location = New Point(112, 14),
            .Size = New Size(356, 24)}

        Dim AddressLabel As New Label With {
            .Text = "Web address",
            .AutoSize = True,
            .Location = New Point(12, 51)}

        txt_Address = New TextBox With {
            .Name = "se_AddressBox",
            .Location = New Point(112, 48),
            .Size = New Size(356, 24)}

        Dim Hint As New Label With {
            .Name = "se_Hint",
            .Text = "Put {searchTerms} where the words go, for example https://www.mojeek.com/search?q={searchTerms}",
            .AutoSize = False,
            .Size = New Size(356, 48),
            .Font = New Font("Segoe UI", 8.5F),
            .ForeColor = Color.DimGray,
            .Location = New Point(112, 78)}

        lbl_Why = New Label With {
            .Name = "se_Why",
            .AutoSize = False,
            .Size = New Size(456, 34),
            .ForeColor = Color.DimGray,
            .Location = New Point(12, 134)}

        cmd_Create = New Button With {
            .Name = "se_Create",
            .Text = "Create",
            .Size = New Size(84, 28),
            .Location = New Point(296, 170),
            .DialogResult = DialogResult.OK,
            .UseVisualStyleBackColor = True}

        cmd_Cancel = New Button With {
            .Name = "se_Cancel",
            .Text = "Cancel",
            .Size = New Size(84, 28),
            .Location = New Point(384, 170),
            .DialogResult = DialogResult.Cancel,
            .UseVisualStyleBackColor = True}

        Controls.AddRange(New Control() {NameLabel, txt_Name, AddressLabel, txt_Address, Hint, lbl_Why, cmd_Create, cmd_Cancel})

        AcceptButton = cmd_Create
        CancelButton = cmd_Cancel

        Tips.SetToolTip(txt_Name, "What you call this search engine. It becomes the name of its file in your Search Engines folder.")
        Tips.SetToolTip(txt_Address, "The address of the engine's results page, with {searchTerms} where the words you search for go.")
        Tips.SetToolTip(Hint, "Open the engine's own site, search for a word, and copy the address it shows; then put {searchTerms} in place of the word.")
        Tips.SetToolTip(lbl_Why, "What is still wrong with the name or the address.")
        Tips.SetToolTip(cmd_Cancel, "Close without making a search engine.")

        AddHandler txt_Name.TextChanged, Sub() Judge()
        AddHandler txt_Address.TextChanged, Sub() Judge()

        ' Judging once here makes the message and the Create button match the empty boxes. Without
        ' it, Create would stay enabled until the first keystroke.
        Judge()
    End Sub


    Public Shared Function WhyNot(Name As String, Address As String) As String
        Dim NameProblem As String = SearchEngines.NameProblem((If(Name, "")).Trim)
        If NameProblem <> "" Then Return NameProblem
        Dim A As String = (If(Address, "")).Trim
        If Not A.StartsWith("https://", StringComparison.OrdinalIgnoreCase) AndAlso Not A.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then Return "The web address must begin with https:// or http://."
        If Not SearchRules.HasPlaceholder(A) Then Return "The web address needs {searchTerms} where the words go."
        Dim U As Uri = Nothing
        ' The parse runs on the address SearchRules.QueryAddress builds with the sample text
        ' "words", not on the raw template, and a result without a host is refused too.
        If Not Uri.TryCreate(SearchRules.QueryAddress(A, "words"), UriKind.Absolute, U) OrElse U.Host = "" Then Return "That is not a web address."
        Return ""
    End Function


    ''' <summary>
    ''' Whatever function is assigned here answers every request for a new search engine; the
    ''' default, AskPerson, shows this dialog. The attributes keep the designer from showing or
    ''' saving the property.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Shared Property Asker As Func(Of IWin32Window, SearchEngineDraft) = AddressOf AskPerson


    Private Shared Function AskPerson(Owner As IWin32Window) As SearchEngineDraft
        Using Box As New SearchEngineDialog
            ' Any result other than OK, including Escape through CancelButton, gives Nothing.
            ' Draft is read before the Using block disposes the form, while the text boxes still
            ' hold their text.
            If Box.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
            Return Box.Draft
        End Using
    End Function


    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Draft As SearchEngineDraft
        Get
            ' The draft is built again on each read. The name is trimmed just as WhyNot trims it,
            ' and the address goes through SearchRules.Normalized.
            Return New SearchEngineDraft(txt_Name.Text.Trim, SearchRules.Normalized(txt_Address.Text))
        End Get
    End Property

    Public Function DialogControl(Name As String) As Control
        ' Controls.Find rejects an empty or missing key, so such names return Nothing before the
        ' search.
        If String.IsNullOrEmpty(Name) Then Return Nothing
        ' The search goes through nested controls too, and gives the first match or Nothing.
        Return Controls.Find(Name, True).FirstOrDefault
    End Function

    Public Function DialogTipOf(Name As String) As String
        Dim C As Control = DialogControl(Name)
        If C IsNot Nothing Then Return Tips.GetToolTip(C)
        ' An unknown name yields an empty string, the same as a control with no tip.
        Return ""
    End Function

    Private Sub Judge()
        Dim Why As String = WhyNot(txt_Name.Text, txt_Address.Text)
        lbl_Why.Text = Why
        cmd_Create.Enabled = (Why = "")
        ' Create's tooltip repeats the current problem, or describes the button when there is
        ' none.
        Tips.SetToolTip(cmd_Create, If(Why = "", "Make the search engine.", Why))
    End Sub

End Class
