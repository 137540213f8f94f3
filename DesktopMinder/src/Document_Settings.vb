' Builds the settings page and keeps it in step with the stored preferences. Furnish lays down
' fourteen folding sections in a CollapsibleStack: Fold points Body at each section in turn while
' that section's Furnish method adds its controls. Settle then copies the stored preferences into
' those controls. Each control's handler writes its own value the moment the control changes, and
' the Settling and SearchSettling flags stop a value set by code from being written back. Changes
' raised elsewhere (plug-ins, themes, search engines, helper fetches, the port timer) reach the
' sheet's thread through BeginInvoke, and handlers on outside events come off when the sheet is
' disposed.
Imports FenreVel

''' <summary>The settings document: every preference of the program, in folding sections, each written the moment its
''' control changes.</summary>
''' <remarks>The document is never itself dirty: there is nothing to save in it, only a preference to write every time
''' a control is changed.</remarks>
<OpensFiles>
Partial Public Class Document_Settings
    Inherits Document_Base

    ''' <summary>
    ''' lst_Engines and the buttons below it stay Nothing until FurnishSearch builds them;
    ''' FillEngines tests the list for that before touching it.
    ''' </summary>
    Private lst_Engines As ListView
    Private cmd_NewEngine As Button
    Private cmd_DeleteEngine As Button
    Private cmd_EngineFolder As Button
    Private cmd_RestoreStarters As Button
    Private lbl_EngineNote As Label

    ' The tips of the Search section, asked by SearchTipOf.
    Private SearchTips As ToolTip

    ' True while the Search controls are being set to show the chosen engine, which must not write a preference in turn
    ' by way of the very change that shows the engine.
    Private SearchSettling As Boolean = False

    ''' <summary>Opens the Search Engines folder, when the owner takes that on. Without one, the folder is opened inline
    ''' in the desktop that holds the settings.</summary>
    Public Shared Property SearchFolderOpener As Action(Of String)

    ''' <summary>Asks whether an engine named in a Delete prompt is to be deleted.</summary>
    Public Shared Property SearchAsks As Func(Of IWin32Window, String, Boolean) = AddressOf AskedYes

    ''' <summary>Says why a Delete or a Create could not be done, to the window standing over the settings.</summary>
    Public Shared Property SearchTells As Action(Of IWin32Window, String) = AddressOf Told

    ' What is asked before an engine is deleted.
    Private Shared Function AskedYes(Owner As IWin32Window, Question As String) As Boolean
        ' MessageBoxDefaultButton.Button2 makes No the default, so pressing Enter keeps the
        ' engine; only an explicit Yes returns True.
        Return MessageBox.Show(Owner, Question, "Search",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) =
               DialogResult.Yes
    End Function

    ' What is said, when a Delete or a Create cannot be done.
    Private Shared Sub Told(Owner As IWin32Window, Words As String)
        ' An OK-only box that returns nothing, so callers carry on the same way whatever the user
        ' does with it.
        MessageBox.Show(Owner, Words, "Search",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>The control of the settings with its Name in Name, or Nothing when nothing stands by that Name. The
    ''' controls stand a section deep each, so the search goes through every level.</summary>
    Public Function SearchControl(Name As String) As Control
        ' Sheet is Nothing until Furnish has run, and Controls.Find throws on a Nothing or empty
        ' key, so both cases give Nothing before any search is made.
        If Sheet Is Nothing OrElse String.IsNullOrEmpty(Name) Then Return Nothing
        ' Find with True searches every nested level, so a control inside a HelpPanel inside a
        ' section body is still found; FirstOrDefault takes the first match in the order Find
        ' returns them.
        Return Sheet.Controls.Find(Name, True).FirstOrDefault
    End Function

    ''' <summary>The words of the tip beside the control Name is, or the empty string when there is none.</summary>
    Public Function SearchTipOf(Name As String) As String
        ' The lookup spans the whole sheet, but only SearchTips is asked for the words:
        ' SearchTipOf("dl_Port") finds the port counter yet returns the empty string, because that
        ' counter's tip lives in Tips.
        Dim Target = SearchControl(Name)
        If Target IsNot Nothing AndAlso SearchTips IsNot Nothing Then Return SearchTips.GetToolTip(Target)
        Return ""
    End Function

    ''' <summary>Lays down Search, the thirteenth of the sections: the search engine the Search tab uses, and the
    ''' engines whence one is picked. A search engine is a web shortcut in the Search Engines folder; its name is the
    ''' stem of its .url and its address the URL inside, whose {searchTerms} is where the words go. An engine with no
    ''' {searchTerms} in its URL cannot search and is shown so.</summary>
    Private Sub FurnishSearch(Plain As Font)
        ' AutoPopDelay is in milliseconds, so each tip of this section stays up for 20 seconds.
        SearchTips = New ToolTip() With {.AutoPopDelay = 20000}

        ' Every part of this section is placed 28 pixels low and raised by the loop below, so this
        ' lead ends at y 0, the top of the panel.
        Dim Lead As New Label() With {.Text = "Search with:", .Name = "se_Lead", .AutoSize = True, .Font = Plain,
                                      .Location = New Point(0, 28)}

        ' With MultiSelect off, SelectedItems holds at most one row, which ChosenEngine takes as
        ' the chosen engine; HideSelection off keeps that row highlighted after the list loses
        ' focus.
        lst_Engines = New ListView() With {
            .Name = "se_List", .View = View.Details, .FullRowSelect = True, .MultiSelect = False,
            .HideSelection = False, .HeaderStyle = ColumnHeaderStyle.Nonclickable, .ShowItemToolTips = False,
            .Font = Plain, .Location = New Point(0, 50), .Size = New Size(520, 150)}
        ' The two columns total 140 + 350 = 490 pixels, inside the list's width of 520.
        lst_Engines.Columns.Add("Name", 140)
        lst_Engines.Columns.Add("Web Address", 350)

        ' The four buttons share the row at y 208, each starting 8 pixels after the last one ends:
        ' 0 + 80 + 8 = 88, 88 + 80 + 8 = 176, 176 + 100 + 8 = 284.
        cmd_NewEngine = SearchButton("se_New", "New...", New Point(0, 208), 80, Plain)
        cmd_DeleteEngine = SearchButton("se_Delete", "Delete", New Point(88, 208), 80, Plain)
        cmd_EngineFolder = SearchButton("se_Folder", "Open Folder", New Point(176, 208), 100, Plain)
        cmd_RestoreStarters = SearchButton("se_Restore", "Restore Starters", New Point(284, 208), 120, Plain)

        ' Placed at y 246, it moves to 218 after the shift, and its 52 pixels end at 270, inside
        ' the 276-pixel panel.
        lbl_EngineNote = New Label() With {.Name = "se_Note",
                                           .Text = "The engines are web shortcuts (.url files) in your Search Engines folder, in your home folder. The one chosen here is the one the Search tab on the right uses. To make one by hand, put {searchTerms} in its address where the words go.",
                                           .AutoSize = False, .Size = New Size(520, 52),
                                           .Font = New Font("Segoe UI", 8.5!), .ForeColor = Color.DimGray,
                                           .Location = New Point(18, 246)}
        ' These tips are set once here; only the Restore Starters tip is rewritten later, by
        ' SettleEngineButtons, to say whether any starter is missing.
        SearchTips.SetToolTip(lst_Engines, "Choose the search engine the Search tab uses. Your choice takes effect at once.")
        SearchTips.SetToolTip(cmd_NewEngine, "Make a search engine from its name and web address.")
        SearchTips.SetToolTip(cmd_DeleteEngine, "Put the chosen search engine's file in the Recycle Bin.")
        SearchTips.SetToolTip(cmd_EngineFolder, "Open the Search Engines folder in the View. A .url file put there is a search engine.")
        SearchTips.SetToolTip(cmd_RestoreStarters, "Put back the search engines Desktop Minder came with that are not in the folder.")
        SearchTips.SetToolTip(lbl_EngineNote, "Where the search engines are kept, and how to make one by hand.")

        ' The HelpPanel carries the help topic for everything placed in it; its height of 276
        ' holds the lowest part once every part is raised by 28.
        Dim Panel As New HelpPanel() With {.Name = "se_Section", .Location = New Point(0, 0), .Size = New Size(540, 276),
                                           .Topic = "Settings#Search"}
        Dim Parts As Control() = {Lead, lst_Engines, cmd_NewEngine, cmd_DeleteEngine, cmd_EngineFolder,
                                  cmd_RestoreStarters, lbl_EngineNote}
        ' Subtracting 28 moves the lead from 28 to 0, the list from 50 to 22 and the button row
        ' from 208 to 180.
        For Each C In Parts
            C.Top -= 28
        Next
        Panel.Controls.AddRange(Parts)
        ' Body is the section body that Fold set for this section and is Nothing outside Fold, so
        ' this method must run inside its Fold call.
        Body.Controls.Add(Panel)

        ' Selection changes write the chosen engine as current, unless FillEngines has
        ' SearchSettling set.
        AddHandler lst_Engines.SelectedIndexChanged, AddressOf Engines_SelectedIndexChanged
        AddHandler cmd_NewEngine.Click, AddressOf NewEngine_Click
        AddHandler cmd_DeleteEngine.Click, AddressOf DeleteEngine_Click
        AddHandler cmd_EngineFolder.Click, AddressOf EngineFolder_Click
        AddHandler cmd_RestoreStarters.Click, AddressOf RestoreStarters_Click
        ' The list is read again every time the panel is shown, so engines changed while it was
        ' hidden appear.
        AddHandler Panel.VisibleChanged, Sub() If Panel.Visible Then FillEngines()
        ' Changes to the engines made outside this page reach the list through
        ' SearchEnginesChanged. The handler comes off when the sheet is disposed, so no fill is
        ' queued for a sheet that is gone.
        AddHandler SearchEngines.Changed, AddressOf SearchEnginesChanged
        AddHandler Sheet.Disposed, Sub() RemoveHandler SearchEngines.Changed, AddressOf SearchEnginesChanged

        ' Filled once straight away, so the list is right before the panel is first shown.
        FillEngines()
    End Sub

    ' A button for the engines list, sized as the others here are.
    Private Shared Function SearchButton(Name As String, Words As String, At As Point, Width As Integer,
                                         Plain As Font) As Button
        ' AutoSize off with a fixed height of 26 keeps every button in the row the same height
        ' whatever its words; only the width varies.
        Return New Button() With {.Name = Name, .Text = Words, .AutoSize = False, .Font = Plain, .Location = At,
                                  .Size = New Size(Width, 26), .UseVisualStyleBackColor = True}
    End Function

    ''' <summary>Fills the engines list from SearchEngines.All, selecting the one SearchEngines.Current names, at once
    ''' and without writing a preference in turn.</summary>
    Private Sub FillEngines()
        ' A fill queued by SearchEnginesChanged can run after the list is disposed; then nothing
        ' is done.
        If lst_Engines Is Nothing OrElse lst_Engines.IsDisposed Then Exit Sub
        ' The old value is saved and put back at the end rather than cleared, so a fill started
        ' while the flag is already set leaves it set for its caller.
        Dim Was = SearchSettling
        SearchSettling = True
        Try
            ' Each is read once here, and the same readings are used for every row and for the
            ' selection.
            Dim All = SearchEngines.All
            Dim Current = SearchEngines.Current
            ' BeginUpdate holds off painting while rows are cleared and added. The Finally makes
            ' EndUpdate run even if reading an engine throws, so the list never stays frozen.
            lst_Engines.BeginUpdate()
            Try
                lst_Engines.Items.Clear()
                For Each Engine In All
                    ' Tag holds the SearchEngine itself, which ChosenEngine reads back.
                    ' UseItemStyleForSubItems off is what lets the address cell take its own gray
                    ' color below.
                    Dim Row = New ListViewItem(Engine.Name) With {.Tag = Engine, .UseItemStyleForSubItems = False}
                    If Engine.CanSearch Then
                        Row.SubItems.Add(Engine.Template)
                    Else
                        ' An engine that cannot search keeps its row, but its address is marked
                        ' and grayed: an address "x" shows as "x (no {searchTerms})". The row can
                        ' still be selected.
                        Row.SubItems.Add(Engine.Template & " (no {searchTerms})").ForeColor = Color.Gray
                    End If
                    lst_Engines.Items.Add(Row)
                    ' Names match without regard to case in the current culture, so a current
                    ' engine named "web" selects the row "Web". SearchSettling is set, so
                    ' selecting the row here does not write CurrentName back.
                    If Current IsNot Nothing AndAlso
                       String.Equals(Engine.Name, Current.Name, StringComparison.CurrentCultureIgnoreCase) Then
                        Row.Selected = True
                        ' Focused puts the focus rectangle on the same row, so the arrow keys move
                        ' on from the current engine.
                        Row.Focused = True
                    End If
                Next
            Finally
                lst_Engines.EndUpdate()
            End Try
            ' This runs after EndUpdate, so the list has laid out its rows before it scrolls to
            ' the selected one; with no current engine nothing is selected and nothing scrolls.
            If lst_Engines.SelectedItems.Count > 0 Then lst_Engines.SelectedItems(0).EnsureVisible()
            ' The buttons are set with the list already refilled, so Delete follows the new
            ' selection.
            SettleEngineButtons()
        Finally
            ' Restored in a Finally, so an exception while reading engines cannot leave
            ' SearchSettling on; if it stayed on, every later choice in the list would be ignored.
            SearchSettling = Was
        End Try
    End Sub

    ''' <summary>
    ''' Sets Delete from the list's selection and Restore Starters from
    ''' SearchEngines.MissingStarters. It reads lst_Engines and SearchTips directly, so it may run
    ''' only after FurnishSearch has built them.
    ''' </summary>
    Private Sub SettleEngineButtons()
        cmd_DeleteEngine.Enabled = lst_Engines.SelectedItems.Count > 0

        ' Restore Starters is enabled only while at least one starter engine is missing from the
        ' folder; its tip is swapped so a disabled button still says why.
        Dim Starters = SearchEngines.MissingStarters.Count > 0
        cmd_RestoreStarters.Enabled = Starters
        SearchTips.SetToolTip(cmd_RestoreStarters,
                              If(Starters,
                                 "Put back the search engines Desktop Minder came with that are not in the folder.",
                                 "Every search engine Desktop Minder came with is in the folder."))
    End Sub

    ''' <summary>
    ''' Gives Nothing when the list is not built or no row is selected; a row whose Tag is not a
    ''' SearchEngine also gives Nothing, through TryCast.
    ''' </summary>
    Private Function ChosenEngine() As SearchEngine
        If lst_Engines Is Nothing OrElse lst_Engines.SelectedItems.Count = 0 Then Return Nothing
        Return TryCast(lst_Engines.SelectedItems(0).Tag, SearchEngine)
    End Function

    ''' <summary>
    ''' Runs for the user's choices and for every selection made by code; the SearchSettling test
    ''' leaves selections made by code to FillEngines.
    ''' </summary>
    Private Sub Engines_SelectedIndexChanged(sender As Object, e As EventArgs)
        If SearchSettling Then Exit Sub
        ' Moving from one row to another raises this event twice, once with nothing selected. That
        ' pass only disables Delete, and leaves CurrentName as it was because Chosen is Nothing.
        cmd_DeleteEngine.Enabled = lst_Engines.SelectedItems.Count > 0
        Dim Chosen = ChosenEngine()
        ' Writing CurrentName is what makes the choice take effect at once; it is the only write
        ' this handler makes.
        If Chosen IsNot Nothing Then SearchEngines.CurrentName = Chosen.Name
    End Sub

    Private Sub NewEngine_Click(sender As Object, e As EventArgs)
        ' FindForm gives the form the sheet stands in, which is used as the owner of the dialog
        ' and of any message that follows.
        Dim Window As IWin32Window = Sheet.FindForm
        Dim Made = SearchEngineDialog.Asker(Window)
        ' Nothing from Asker means no engine came back from the dialog; nothing is created or
        ' changed.
        If Made Is Nothing Then Exit Sub
        Dim Said = ""
        ' Create returns the empty string on failure and puts the reason in Said, which is then
        ' shown. On failure the current engine and the list are left untouched.
        If SearchEngines.Create(Made.Name, Made.Template, Said) = "" Then
            SearchTells.Invoke(Window, Said)
            Exit Sub
        End If
        ' The new engine is made current before the fill, so FillEngines selects its row by name.
        SearchEngines.CurrentName = Made.Name
        FillEngines()
    End Sub

    Private Sub DeleteEngine_Click(sender As Object, e As EventArgs)
        Dim Chosen = ChosenEngine()
        ' The button is disabled with no selection, but this check also covers a click that
        ' arrives anyway.
        If Chosen Is Nothing Then Exit Sub
        Dim Window As IWin32Window = Sheet.FindForm
        ' The question depends on ShellFiles.Recyclable: when the engine's file cannot go to the
        ' Recycle Bin, the user is warned that it would be removed for good.
        Dim Question = If(ShellFiles.Recyclable(Chosen.Pathname),
                          "Delete " & Chosen.Name & "? It goes to the Recycle Bin.",
                          "There is no Recycle Bin on that drive, so " & Chosen.Name & " would be gone for good. Delete it?")
        ' SearchAsks is Shared and can be replaced; whatever stands in it decides, and any answer
        ' but True leaves the engine alone.
        If Not SearchAsks(Window, Question) Then Exit Sub
        Dim Said = ""
        ' A failed Delete reports its reason through SearchTells. Either way the list is filled
        ' again, so it shows what the folder holds now.
        If Not SearchEngines.Delete(Chosen, Said) Then SearchTells.Invoke(Window, Said)
        FillEngines()
    End Sub

    ''' <summary>Opens the Search Engines folder: by SearchFolderOpener where the owner gave one, or else inline in the
    ''' desktop that holds the settings, or in the one chosen in the main window.</summary>
    Private Sub EngineFolder_Click(sender As Object, e As EventArgs)
        ' Ready gives the folder's path, or the empty string when the folder could not be made; in
        ' that case the user is told and nothing is opened.
        Dim Folder = SearchEngines.Ready
        If Folder = "" Then
            SearchTells.Invoke(Sheet.FindForm, "The Search Engines folder could not be made.")
            Exit Sub
        End If
        ' The Shared property is read once into Opener, so the test and the call use the same
        ' value.
        Dim Opener = SearchFolderOpener
        If Opener IsNot Nothing Then
            Opener(Folder)
            Exit Sub
        End If
        ' The inline opening is handed to Later, and all of it is wrapped in a Try, so any failure
        ' there is swallowed rather than reaching the click.
        Later(Sub()
                  Try
                      ' The desktop that owns the sheet is tried first. Failing that, the desktop
                      ' on the selected tab of the first open Frame is used; failing both, nothing
                      ' opens.
                      Dim Desktop = Desktop_General.Owning(Sheet)
                      If Desktop Is Nothing Then
                          Dim Front = Application.OpenForms.OfType(Of Frame).FirstOrDefault
                          Desktop = TryCast(Front?.Desktops.SelectedTab, Desktop_General)
                      End If
                      If Desktop Is Nothing Then Exit Sub
                      Desktop.TryOpenInline(New FileItem(Folder))
                  Catch
                  End Try
              End Sub)
    End Sub

    Private Sub RestoreStarters_Click(sender As Object, e As EventArgs)
        ' The list is filled right after, so restored starters appear and Restore Starters is set
        ' again from what is now missing.
        SearchEngines.RestoreStarters()
        FillEngines()
    End Sub

    ' The engines may change outside the settings; the list is filled again on the window's own thread.
    Private Sub SearchEnginesChanged()
        ' BeginInvoke needs a window handle, hence the IsHandleCreated test. The Try swallows the
        ' case of a sheet disposed between the test and the call.
        Try
            Dim Present As Control = Sheet
            If Present Is Nothing OrElse Present.IsDisposed OrElse Not Present.IsHandleCreated Then Exit Sub
            ' FillEngines runs later, on the sheet's thread, not within this call.
            Present.BeginInvoke(New Action(AddressOf FillEngines))
        Catch
        End Try
    End Sub

    ''' <summary>Whether FullPath names the preferences file itself, which this document stands for.</summary>
    Public Shared Function ClaimsFile(FullPath As String) As Boolean
        ' Any path that GetFullPath rejects, such as one with illegal characters, makes this False
        ' instead of throwing.
        Try
            If String.IsNullOrEmpty(FullPath) Then Return False
            ' Both paths are made full first, so a relative path or one with ".." still matches:
            ' "C:\a\..\b\p" and "C:\b\p" compare equal. The ordinal comparison ignores case.
            Return String.Equals(System.IO.Path.GetFullPath(FullPath),
                                 System.IO.Path.GetFullPath(Preferences.FilePath),
                                 StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ' The sections, and the section being furnished now.
    Private Sheet As CollapsibleStack
    ''' <summary>
    ''' Body is set only while Fold runs a Furnish method and is Nothing otherwise, so event
    ''' handlers must reach controls through fields or Sheet, never through Body.
    ''' </summary>
    Private Body As Control

    ''' <summary>
    ''' Fields declared WithEvents are hooked to their Handles clauses when a Furnish method assigns
    ''' them, so Settle's settings reach these handlers only after Furnish has run.
    ''' </summary>
    Private WithEvents chk_Extensions As CheckBox
    Private WithEvents chk_Archives As CheckBox
    Private WithEvents chk_Films As CheckBox
    Private WithEvents chk_NormLossless As CheckBox
    Private WithEvents chk_NormLimit As CheckBox
    Private WithEvents chk_NormCompressed As CheckBox
    Private WithEvents chk_NormTags As CheckBox
    ''' <summary>
    ''' The slider's range is -26 to -10, set in FurnishAudio. Settle puts
    ''' Preferences.NormalizeLevel here, which must lie in that range because TrackBar.Value throws
    ''' outside it.
    ''' </summary>
    Private WithEvents trk_NormLevel As TrackBar
    Private lbl_NormLevel As Label
    Private WithEvents cmb_Numbering As ComboBox
    Private WithEvents chk_Startup As CheckBox
    Private WithEvents chk_Shell As CheckBox
    Private WithEvents cmb_Theme As ComboBox
    Private lbl_Extensions As Label
    ''' <summary>
    ''' Each item is a PlugInRow, and its tick shows whether the preferences have the plug-in
    ''' enabled.
    ''' </summary>
    Private WithEvents lst_PlugIns As CheckedListBox
    Private lbl_PlugInNote As Label

    ' True while the controls are being set to show the preferences, which must not write them in turn.
    Private Settling As Boolean = False

    ''' <summary>
    ''' Passed to the stack as SectionWidth; the controls of the sections are 520 to 560 pixels wide
    ''' and fit inside it.
    ''' </summary>
    Private Const SheetWidth As Integer = 580
    ''' <summary>
    ''' Serves as both key and caption of the first section, and is the only section that is open by
    ''' default when no preference says otherwise.
    ''' </summary>
    Private Const FirstSection As String = "Folders"

    ' True while the sections are laid down, when a section's opening is not the user's doing.
    Private Furnishing As Boolean = False

    ''' <summary>
    ''' These three are keyed by a helper's Key and hold its verdict label, Get button and Browse
    ''' button. A helper that is not fetchable has no entry in HelperGets, and one that is not
    ''' choosable has none in HelperPoints.
    ''' </summary>
    Private ReadOnly HelperSays As New Dictionary(Of String, Label)
    Private ReadOnly HelperGets As New Dictionary(Of String, Button)
    Private ReadOnly HelperPoints As New Dictionary(Of String, Button)
    ''' <summary>
    ''' Not Nothing only while a fetch runs; together with FetchingKey it records which helper is
    ''' being fetched, so a second Get is refused and the same Get stops the fetch.
    ''' </summary>
    Private Fetching As System.Threading.CancellationTokenSource
    Private FetchingKey As String = ""

    ''' <summary>
    ''' Keyed by a DesktopColors name: the swatch that shows the color and its Default button.
    ''' Settle paints the swatches and enables the Default buttons.
    ''' </summary>
    Private ReadOnly Swatches As New Dictionary(Of String, Button)
    Private ReadOnly Defaults As New Dictionary(Of String, Button)

    ''' <summary>A plug-in here: its folder's entry in PlugIns.Found, and the switch that loads it or keeps it out.</summary>
    Private Sub lst_PlugIns_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lst_PlugIns.ItemCheck
        ' The Settling test drops any ItemCheck raised while Settle refills the list with each
        ' plug-in's stored state.
        If Settling Then Exit Sub
        Dim Row = TryCast(lst_PlugIns.Items(e.Index), PlugInRow)
        If Row Is Nothing Then Exit Sub
        ' Setting NewValue back to CurrentValue cancels the change, so a plug-in that could not
        ' load stays as it was shown.
        If Not Row.Info.Loadable Then
            ' Nothing stands to be switched on: one that could not load from its folder will not the next time either.
            e.NewValue = e.CurrentValue
            Exit Sub
        End If

        ' ItemCheck fires before the box changes, so the new state is read from e.NewValue, not
        ' from the list.
        Dim Turning = e.NewValue = CheckState.Checked
        ' The preference is written for every loadable plug-in, theme or not; only for a theme
        ' does anything more happen at once.
        Preferences.SetPlugInEnabled(Row.Info.Folder, Turning, Row.Info.Shipped)

        If Row.Info.IsTheme Then
            ' Taking is true only when a theme is switched off while it is the active one.
            ' Switching off the theme in use applies the theme named in the call below; switching
            ' off a theme not in use changes no theme.
            Dim Taking = Not Turning AndAlso String.Equals(
                AppTheme.Active.Name, Row.Info.Name, StringComparison.OrdinalIgnoreCase)
            ' Enabled is set on the info before any theme is applied, so the plug-in's new state
            ' is already in place when the themes are read again.
            Row.Info.Enabled = Turning
            If Taking Then AppTheme.Apply(AppTheme.Named("Gingerbread"))
            Dim Present As Panel = Sheet
            ' Settle clears and refills this very list, so it is queued with BeginInvoke to run
            ' after this ItemCheck has finished and the box has taken its new state.
            If Present IsNot Nothing AndAlso Not Present.IsDisposed Then Present.BeginInvoke(
                Sub()
                    Settle()
                End Sub)
        End If
    End Sub

    ''' <summary>A theme chosen in the Theme section: applied at once.</summary>
    Private Sub cmb_Theme_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb_Theme.SelectedIndexChanged
        ' SelectedItem is Nothing while the box is empty or cleared. The Settling test skips the
        ' changes Settle makes when it rebuilds the list.
        If Settling OrElse cmb_Theme.SelectedItem Is Nothing Then Exit Sub
        ' Each item is a theme's name, as Settle fills them, and AppTheme.Named turns the name
        ' back into a theme.
        AppTheme.Apply(AppTheme.Named(CStr(cmb_Theme.SelectedItem)))
        ' Settle afterwards shows on the swatches the colors the theme set, and rebuilds the theme
        ' list.
        Settle()
    End Sub

    ' A theme of a plug-in may come or go with any plug-in this session, and the theme may change elsewhere. PlugIns and
    ' AppTheme raise this then; the settings are settled again on the window's own thread.
    Private Sub PlugInsChanged()
        ' Called for both PlugIns.Changed and AppTheme.Changed. Nothing is queued before the sheet
        ' has a handle or after it is disposed, and the Try swallows a disposal between the test
        ' and the call.
        Try
            Dim Present As Panel = Sheet
            If Present Is Nothing OrElse Present.IsDisposed OrElse Not Present.IsHandleCreated Then Exit Sub
            Present.BeginInvoke(Sub() Settle())
        Catch
        End Try
    End Sub

    ''' <summary>The control of the downloads section with its Name in Name, or Nothing when nothing stands by that
    ''' Name.</summary>
    Public Function DownloadControl(Name As String) As Control
        ' The same whole-sheet search as SearchControl; only its pairing with DownloadTipOf ties
        ' it to the downloads section.
        If Sheet Is Nothing OrElse String.IsNullOrEmpty(Name) Then Return Nothing
        Return Sheet.Controls.Find(Name, True).FirstOrDefault
    End Function

    ''' <summary>The words of the tip beside the downloads control Name is, or the empty string when there is none.</summary>
    Public Function DownloadTipOf(Name As String) As String
        Dim Target = DownloadControl(Name)
        ' Only Tips, the downloads section's own ToolTip, is asked, so a control of another
        ' section yields the empty string.
        If Target IsNot Nothing AndAlso Tips IsNot Nothing Then Return Tips.GetToolTip(Target)
        Return ""
    End Function

    ''' <summary>Lays down the sheet and every section in it, each open or folded as it was left.</summary>
    Private Sub Furnish()
        ' The sheet is created before any section, because Fold adds each section to it and some
        ' Furnish methods attach handlers to its Disposed event.
        Sheet = New CollapsibleStack() With {.Location = New Point(16, 12), .SectionWidth = SheetWidth,
                                             .BackColor = Color.Transparent}
        ' Attached before any section is added; the Furnishing flag, not the order of these lines,
        ' keeps the first openings from being remembered.
        AddHandler Sheet.SectionOpenChanged, AddressOf Sheet_SectionOpenChanged
        Dim Plain As New Font("Segoe UI", 9.0!)
        ' Furnishing spans every Fold, and the Finally clears it even if a section fails to build.
        Furnishing = True
        Try
            ' The order of these Fold calls is the order of the sections on the sheet and in
            ' SectionKeys: Folders first, Search thirteenth, Windows fourteenth.
            Fold(FirstSection, FirstSection, Sub() FurnishFolders(Plain))
            Fold("PlugIns", "Plug-ins", Sub() FurnishPlugIns(Plain))
            Fold("Theme", "Theme", Sub() FurnishTheme(Plain))
            Fold("Colors", "Colors", Sub() FurnishColors(Plain))
            Fold("Compressed", "Compressed files", Sub() FurnishArchives(Plain))
            Fold("Films", "Films", Sub() FurnishFilms(Plain))
            Fold("Audio", "Audio", Sub() FurnishAudio(Plain))
            Fold("Numbering", "Numbering files", Sub() FurnishNumbering(Plain))
            Fold("Updates", "Updates", Sub() FurnishUpdates(Plain))
            Fold("Downloads", "Downloads", Sub() FurnishDownloads(Plain))
            Fold("Helpers", "Helpers", Sub() FurnishHelpers(Plain))
            Fold("Passwords", "Passwords", Sub() FurnishPasswords(Plain))
            Fold("Search", "Search", Sub() FurnishSearch(Plain))
            Fold("Windows", "Windows", Sub() FurnishWindows(Plain))
        Finally
            Furnishing = False
        End Try
    End Sub

    ' Adds a section, has Fill lay down its controls in Body, and seats it in the sheet.
    Private Sub Fold(Key As String, Caption As String, Fill As Action)
        ' The section opens as last remembered under its key. The default passed is open only for
        ' the first section, so Search with no stored state starts folded.
        Dim Section = Sheet.AddSection(Key, Caption, Preferences.SettingsSectionOpen(Key, Key = FirstSection))
        ' Body points at this section's body for the Fill call alone, so every Furnish method can
        ' add its controls through Body.Controls.
        Body = Section.Body
        Try
            Fill()
            ' Seat runs after Fill, once the section holds all its controls.
            Sheet.Seat(Section)
        Finally
            ' Cleared in a Finally, so a failed Fill cannot leave Body pointing at a section that
            ' was never seated.
            Body = Nothing
        End Try
    End Sub

    ' A section opened or folded by the user is remembered, and one opened is scrolled into view.
    Private Sub Sheet_SectionOpenChanged(sender As Object, e As SectionEventArgs)
        ' Sections opened or folded during Furnish or Settle were not opened or folded by the
        ' user, so they are not remembered.
        If Settling OrElse Furnishing Then Exit Sub
        ' The third argument is the default, true only for the first section, as in Fold.
        Preferences.SetSettingsSectionOpen(e.Key, e.Section.Open, e.Key = FirstSection)
        If e.Section.Open Then
            Dim Section = e.Section
            ' The scroll is handed to Later with the section captured; the section may be disposed
            ' by the time it runs, which is tested before scrolling.
            Later(Sub()
                      ' The sheet's parent is the scrolling surface built in BuiltDisplay; if the
                      ' parent is not a ScrollableControl, nothing scrolls.
                      Dim Scroller = TryCast(Sheet?.Parent, ScrollableControl)
                      If Scroller IsNot Nothing AndAlso Not Section.IsDisposed Then Scroller.ScrollControlIntoView(Section)
                  End Sub)
        End If
    End Sub

    ''' <summary>Opens every section, without remembering it.</summary>
    Public Sub OpenAllSections()
        ' With no sheet yet, there is nothing to open.
        If Sheet IsNot Nothing Then Sheet.SetAllOpenQuietly(True)
    End Sub

    ''' <summary>The section with the key Key, or Nothing.</summary>
    Public Function SectionOf(Key As String) As FoldSection
        ' Gives Nothing while the sheet is not built.
        If Sheet IsNot Nothing Then Return Sheet.SectionKeyed(Key)
        Return Nothing
    End Function

    ''' <summary>The keys of the sections, in their order.</summary>
    Public Function SectionKeys() As List(Of String)
        If Sheet IsNot Nothing Then
            Dim Sections = Sheet.Sections
            ' Each section's Tag is converted with CStr and returned as its key, in the order of
            ' Sheet.Sections.
            Return Sections.Select(Function(S) CStr(S.Tag)).ToList
        End If
        ' An empty list, not Nothing, before the sheet is built.
        Return New List(Of String)
    End Function

    Private Sub FurnishFolders(Plain As Font)
        ' chk_Extensions is the first control made, and Settle takes its being Nothing to mean
        ' that no section is built yet.
        chk_Extensions = New CheckBox()
        lbl_Extensions = New Label()
        With chk_Extensions
            .Text = "Show extensions"
            .AutoSize = True
            .Font = Plain
            .Location = New Point(0, 0)
        End With
        With lbl_Extensions
            .Text = "What a folder does when it has not chosen for itself. A folder's own View menu can choose differently, and keeps its choice. An extension that neither Desktop Minder nor Windows recognizes is always shown, since it is the only thing saying what the file is."
            .AutoSize = False
            .Size = New Size(520, 60)
            .Font = New Font("Segoe UI", 8.5!)
            .ForeColor = Color.DimGray
            .Location = New Point(18, 26)
        End With
        Body.Controls.AddRange({chk_Extensions, lbl_Extensions})
    End Sub

    Private Sub FurnishPlugIns(Plain As Font)
        lst_PlugIns = New CheckedListBox()
        lbl_PlugInNote = New Label()
        ' CheckOnClick ticks a row with a single click instead of select then click.
        ' IntegralHeight off keeps the list at exactly 100 pixels.
        With lst_PlugIns
            .Font = Plain
            .Location = New Point(0, 0)
            .Size = New Size(520, 100)
            .CheckOnClick = True
            .IntegralHeight = False
            .HorizontalScrollbar = True
        End With
        ' Left without text here; Settle writes it according to whether any plug-ins were found.
        With lbl_PlugInNote
            .AutoSize = False
            .Size = New Size(520, 36)
            .Font = New Font("Segoe UI", 8.5!)
            .ForeColor = Color.DimGray
            .Location = New Point(0, 106)
        End With
        Body.Controls.AddRange({lst_PlugIns, lbl_PlugInNote})
    End Sub

    Private Sub FurnishTheme(Plain As Font)
        ' DropDownList allows only the listed themes. The items are filled by Settle, not here.
        cmb_Theme = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = Plain,
                                         .Location = New Point(0, 0), .Size = New Size(300, 24)}
        Dim Note As New Label() With {
            .Text = "A theme sets the colors below, and the icons for mail, as a starting point; change any color afterwards and it stays changed. Themes come from icon libraries made plug-ins above.",
            .AutoSize = False, .Size = New Size(520, 34), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(0, 28)}
        Body.Controls.AddRange({cmb_Theme, Note})
        ' Both events go to PlugInsChanged, because a plug-in coming or going can add or remove a
        ' theme, and a theme applied elsewhere must show in the box.
        AddHandler PlugIns.Changed, AddressOf PlugInsChanged
        AddHandler AppTheme.Changed, AddressOf PlugInsChanged
        ' Both come off when the sheet is disposed, so Settle is not sent to a document that is gone.
        AddHandler Sheet.Disposed,
            Sub()
                RemoveHandler PlugIns.Changed, AddressOf PlugInsChanged
                RemoveHandler AppTheme.Changed, AddressOf PlugInsChanged
            End Sub
    End Sub

    ''' <summary>
    ''' One row for each name in DesktopColors.Names, each 32 pixels below the last, starting at y
    ''' 26: the swatch, its meaning, and a Default button.
    ''' </summary>
    Private Sub FurnishColors(Plain As Font)
        Dim Note As New Label() With {
            .Text = "Until you choose one, each is what Windows uses. Click a swatch to choose another.",
            .AutoSize = False, .Size = New Size(520, 20), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(0, 0)}
        Body.Controls.Add(Note)
        Dim Y = 26
        For Each Key In DesktopColors.Names
            ' Flat style with UseVisualStyleBackColor off is what lets BackColor show the color.
            ' The Tag carries the color's key for Swatch_Click.
            Dim Swatch As New Button() With {.Tag = Key, .Size = New Size(48, 24), .Location = New Point(0, Y),
                                             .FlatStyle = FlatStyle.Flat, .UseVisualStyleBackColor = False,
                                             .TabStop = True}
            Swatch.FlatAppearance.BorderColor = Color.Gray
            Dim Meaning As New Label() With {.Text = DesktopColors.Meaning(Key), .AutoSize = False,
                                             .Size = New Size(340, 20), .Font = Plain, .Location = New Point(60, Y + 4)}
            ' Its Tag holds the same key, so Back_Click resets that color alone.
            Dim Back As New Button() With {.Text = "Default", .Tag = Key, .Size = New Size(72, 24),
                                           .Location = New Point(410, Y), .Font = Plain, .UseVisualStyleBackColor = True}
            AddHandler Swatch.Click, AddressOf Swatch_Click
            AddHandler Back.Click, AddressOf Back_Click
            Body.Controls.AddRange({Swatch, Meaning, Back})
            ' Kept by key, so Settle can paint each swatch and enable its Default button without
            ' searching the body.
            Swatches(Key) = Swatch
            Defaults(Key) = Back
            ' With three colors, the rows stand at y 26, 58 and 90.
            Y += 32
        Next
    End Sub

    ''' <summary>Lays down Helpers, the eleventh of the sections: a row for each program made by others that does some
    ''' of the work, saying what the copy on this computer can do, with a button to fetch it, its web page, or a
    ''' Browse to point at it.</summary>
    Private Sub FurnishHelpers(Plain As Font)
        ' The intro sits at y 24 and ends at 76; the first helper row starts at 82.
        Dim Intro As New Label() With {
            .Text = "Some things Desktop Minder does are done for it by free programs made by other people, which it does not carry inside itself: they are large, they bring their own licences, and they bring themselves up to date. Each row says what the program on this computer can actually do, not merely whether it is there.",
            .AutoSize = False, .Size = New Size(520, 52), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(0, 24)}
        Body.Controls.AddRange({Intro})
        Dim Y = 82
        ' Each row takes 146 pixels: title at Y, what it unlocks at Y+20, the verdict at Y+56, and
        ' the note at Y+90, ending at Y+136. The second row starts at 82 + 146 = 228.
        For Each Item As Helpers.Helper In Helpers.Known
            Dim Title As New Label() With {.Text = Item.Name, .AutoSize = True,
                                           .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold), .Location = New Point(0, Y)}
            Dim Unlocks As New Label() With {.Text = Item.Unlocks, .AutoSize = False, .Size = New Size(344, 34),
                                             .Font = New Font("Segoe UI", 8.5!), .ForeColor = Color.DimGray,
                                             .Location = New Point(0, Y + 20)}
            ' Reads "Looking..." until LookAtHelpers writes the verdict; HelperSays keeps this
            ' label so ShowHelper can find it.
            Dim Says As New Label() With {.Text = "Looking...", .AutoSize = False, .Size = New Size(520, 32),
                                          .Font = Plain, .ForeColor = Color.DimGray, .Location = New Point(0, Y + 56)}
            Dim Note As New Label() With {.Text = Item.Note, .AutoSize = False, .Size = New Size(520, 46),
                                          .Font = New Font("Segoe UI", 8.5!), .ForeColor = Color.DimGray,
                                          .Location = New Point(18, Y + 90)}
            Body.Controls.AddRange({Title, Unlocks, Says, Note})
            HelperSays(Item.Key) = Says
            ' Get and Web page share the place at x 356, and the two conditions keep them apart: a
            ' fetchable helper gets Get, and any other helper with a page gets Web page.
            If Item.Fetchable Then
                Dim GetButton As New Button() With {.Text = "Get", .Tag = Item.Key, .Size = New Size(72, 26),
                                                    .Location = New Point(356, Y), .Font = Plain,
                                                    .UseVisualStyleBackColor = True}
                AddHandler GetButton.Click, AddressOf Helper_Get_Click
                Body.Controls.Add(GetButton)
                HelperGets(Item.Key) = GetButton
            End If
            If Not Item.Fetchable AndAlso Item.Page <> "" Then
                Dim PageButton As New Button() With {.Text = "Web page", .Tag = Item.Page, .Size = New Size(72, 26),
                                                     .Location = New Point(356, Y), .Font = Plain,
                                                     .UseVisualStyleBackColor = True}
                AddHandler PageButton.Click, AddressOf Helper_Page_Click
                Body.Controls.Add(PageButton)
            End If
            If Item.Choosable Then
                ' Browse sits at x 436 and is kept in HelperPoints so Helper_Get_Click can disable
                ' it while that helper is being fetched.
                Dim BrowseButton As New Button() With {.Text = "Browse...", .Tag = Item.Key, .Size = New Size(84, 26),
                                                       .Location = New Point(436, Y), .Font = Plain,
                                                       .UseVisualStyleBackColor = True}
                AddHandler BrowseButton.Click, AddressOf Helper_Browse_Click
                Body.Controls.Add(BrowseButton)
                HelperPoints(Item.Key) = BrowseButton
            End If
            Y += 146
        Next
    End Sub

    ' Writes what a helper's row says, in the color of how far it can do its work.
    Private Sub ShowHelper(Key As String, Said As Helpers.Verdict)
        ' A key with no row, or a row already disposed, makes this do nothing, since LookAtHelpers
        ' may finish after the sheet is gone.
        Dim Row As Label = Nothing
        If HelperSays.TryGetValue(Key, Row) AndAlso Row IsNot Nothing AndAlso Not Row.IsDisposed Then
            Row.Text = Said.Says
            ' Absent shows red, Partly shows orange, and any other standing shows green.
            Select Case Said.How
                Case Helpers.Standing.Absent
                    Row.ForeColor = Color.Firebrick
                Case Helpers.Standing.Partly
                    Row.ForeColor = Color.DarkOrange
                Case Else
                    Row.ForeColor = Color.ForestGreen
            End Select
        End If
    End Sub

    ''' <summary>What the row of the helper Key says now, or the empty string when there is no such row.</summary>
    Public Function HelperRowSays(Key As String) As String
        Dim Row As Label = Nothing
        ' If(Key, "") keeps a Nothing key away from TryGetValue, which throws on a null key;
        ' Nothing then gives "" like any unknown key.
        If Not HelperSays.TryGetValue(If(Key, ""), Row) OrElse Row Is Nothing Then Return ""
        Return Row.Text
    End Function

    ''' <summary>The color of what the row of the helper Key says, or Color.Empty when there is no such row.</summary>
    Public Function HelperRowColor(Key As String) As Color
        Dim Row As Label = Nothing
        ' Color.Empty is the answer when there is no row, distinct from the three colors
        ' ShowHelper sets.
        If Not HelperSays.TryGetValue(If(Key, ""), Row) OrElse Row Is Nothing Then Return Color.Empty
        Return Row.ForeColor
    End Function

    ''' <summary>Looks at every helper again and writes its row anew.</summary>
    Public Sub HelperRowsAgain()
        ' LookAtHelpers is an Async Sub, so this returns at its first Await without waiting for
        ' the rows to be written.
        LookAtHelpers()
    End Sub

    Private Sub Helper_Page_Click(sender As Object, e As EventArgs)
        Try
            ' The Tag holds the page address set in FurnishHelpers.
            Dim Page = CStr(DirectCast(sender, Button).Tag)
            ' Only https addresses are handed to the shell; any other Tag is ignored, and any
            ' failure to start is swallowed.
            If Page.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                ' UseShellExecute has the shell open the address with its default handler.
                Process.Start(New ProcessStartInfo(Page) With {.UseShellExecute = True})
            End If
        Catch
        End Try
    End Sub

    Private Sub Helper_Browse_Click(sender As Object, e As EventArgs)
        ' The Tag is the helper's key. Helpers.Named gives the helper, and an unknown key or a
        ' helper with no Exe name brings up no picker.
        Dim Key = CStr(DirectCast(sender, Button).Tag)
        Dim Helper = Helpers.Named(Key)
        If Helper Is Nothing OrElse Helper.Exe = "" Then Exit Sub
        ' The filter offers the exact program name first, then any .exe: an Exe of "tool.exe"
        ' makes "tool.exe|tool.exe|Programs (*.exe)|*.exe". CheckFileExists refuses a name that is
        ' not there.
        Using Picker As New OpenFileDialog() With {.Title = "Where is " & Helper.Name & "?",
                                                   .Filter = Helper.Exe & "|" & Helper.Exe & "|Programs (*.exe)|*.exe",
                                                   .FileName = Helper.Exe, .CheckFileExists = True}
            If Picker.ShowDialog() <> DialogResult.OK Then Exit Sub
            ' The path is written only after OK. Forget is then called for the key, and every row
            ' is looked at again.
            Preferences.HelperPath(Key) = Picker.FileName
            Helpers.Forget(Key)
            LookAtHelpers()
        End Using
    End Sub

    Private Sub FurnishArchives(Plain As Font)
        ' ReplaceOriginals is the one preference behind this box; its handler writes it, and
        ' Settle reads it back.
        chk_Archives = New CheckBox() With {.Text = "Uncompress and Compress replace the original", .AutoSize = True,
                                            .Font = Plain, .Location = New Point(0, 28)}
        Dim Note As New Label() With {
            .Text = "Once everything has come out whole, Uncompress puts the .zip, .7z, .rar or other compressed file in the Recycle Bin and keeps the folder it made; Compress does the same with the folder once its .zip is made and checked. Nothing is replaced if anything went wrong, or where there is no Recycle Bin (a network or removable drive). Hold Ctrl when choosing either to keep the original; untick this to keep it always.",
            .AutoSize = False, .Size = New Size(520, 66), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(18, 54)}
        Body.Controls.AddRange({chk_Archives, Note})
    End Sub

    Private Sub FurnishAudio(Plain As Font)
        ' The group's controls are placed relative to the group, not to Body.
        Dim Group As New GroupBox() With {.Text = "Normalization", .Font = Plain, .Location = New Point(0, 24),
                                          .Size = New Size(560, 316)}
        chk_NormLossless = New CheckBox() With {
            .Text = "Normalize lossless waveforms (includes FLAC, ALAC, WAV, AIFF and WavPack)", .AutoSize = True,
            .Location = New Point(14, 26)}
        ' Indented to x 36, 22 pixels further in than the other boxes of the group.
        chk_NormLimit = New CheckBox() With {
            .Text = "Limit the peaks, so a boost is not cut short to keep them from clipping", .AutoSize = True,
            .Location = New Point(36, 52)}
        chk_NormCompressed = New CheckBox() With {.Text = "Adjust compressed audio gain frames (MP3 and Opus)",
                                                  .AutoSize = True, .Location = New Point(14, 78)}
        chk_NormTags = New CheckBox() With {.Text = "REPLAYGAIN tags", .AutoSize = True, .Location = New Point(14, 104)}
        Dim LevelLead As New Label() With {.Text = "Normalize to:", .AutoSize = True, .Location = New Point(14, 134)}
        ' The slider runs from -26 to -10 in steps of 1, with a tick every 2. It starts at -18
        ' until Settle puts the stored level.
        trk_NormLevel = New TrackBar() With {.Minimum = -26, .Maximum = -10, .TickFrequency = 2, .SmallChange = 1,
                                             .LargeChange = 2, .Value = -18, .AutoSize = False,
                                             .Size = New Size(300, 40), .Location = New Point(100, 124)}
        lbl_NormLevel = New Label() With {.AutoSize = False, .Size = New Size(150, 20), .Location = New Point(404, 134)}
        Dim LevelNote As New Label() With {
            .Text = "-18 is ReplayGain's standard, -23 is broadcast (EBU R128), and -14 is about what streaming services play at.",
            .AutoSize = False, .Size = New Size(532, 18), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(14, 166)}
        Dim Note As New Label() With {
            .Text = "Normalize Loudness listens to each track and brings it to the level. A file that one of the first two applies to is rewritten at that level -- a lossless file as it was but louder or quieter, an MP3 by the gain of each of its frames (as MP3Gain did, in steps of 1.5 dB), an Opus file by the gain in its header -- with its tags and cover kept, and it plays at the right level in any player. Only one applies to a file. The tags then say what is left, which is nothing for a lossless file and Opus, and under 0.75 dB for an MP3; with them off, none are written. A file neither applies to (Ogg Vorbis, M4A of AAC, and any with its tick off) is given the tags alone. The original is replaced, with nothing kept to undo it.",
            .AutoSize = False, .Size = New Size(532, 120), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(14, 190)}
        ' Writes the label for the starting value of -18, so the label is not empty before Settle
        ' runs.
        ShowLevel()
        Group.Controls.AddRange({chk_NormLossless, chk_NormLimit, chk_NormCompressed, chk_NormTags, LevelLead,
                                 trk_NormLevel, lbl_NormLevel, LevelNote, Note})
        Body.Controls.AddRange({Group})
    End Sub

    Private Sub chk_NormLossless_CheckedChanged(sender As Object, e As EventArgs) Handles chk_NormLossless.CheckedChanged
        ' As in every handler of this kind: nothing happens while Settle is setting values.
        ' Otherwise the preference is written at once, and Settle runs so the whole page shows
        ' things as they now stand.
        If Settling Then Exit Sub
        Preferences.NormalizeLossless = chk_NormLossless.Checked
        Settle()
    End Sub

    ' Writes the level chosen beside the slider, and what it is known as.
    Private Sub ShowLevel()
        ' Called from FurnishAudio, Settle and the slider's handler, and it does nothing until
        ' both the slider and its label exist.
        If trk_NormLevel Is Nothing OrElse lbl_NormLevel Is Nothing Then Exit Sub
        Dim Level = trk_NormLevel.Value
        ' Only three levels carry a name: -18 standard, -23 broadcast, -14 streaming. So -23 shows
        ' "-23 LUFS (broadcast)", and -20 shows just "-20 LUFS".
        Dim Known = If(Level = -18, " (standard)", If(Level = -23, " (broadcast)", If(Level = -14, " (streaming)", "")))
        lbl_NormLevel.Text = CStr(Level) & " LUFS" & Known
    End Sub

    Private Sub trk_NormLevel_ValueChanged(sender As Object, e As EventArgs) Handles trk_NormLevel.ValueChanged
        ' The label is updated before the Settling test, so it is right however the slider was
        ' moved.
        ShowLevel()
        If Settling Then Exit Sub
        ' The slider's whole-number value is stored as the level.
        Preferences.NormalizeLevel = trk_NormLevel.Value
        Settle()
    End Sub

    Private Sub chk_NormLimit_CheckedChanged(sender As Object, e As EventArgs) Handles chk_NormLimit.CheckedChanged
        If Settling Then Exit Sub
        ' Stored on its own, with no other normalization box changed by it here.
        Preferences.NormalizeLimit = chk_NormLimit.Checked
        Settle()
    End Sub

    Private Sub chk_NormCompressed_CheckedChanged(sender As Object, e As EventArgs) Handles chk_NormCompressed.CheckedChanged
        If Settling Then Exit Sub
        Preferences.NormalizeCompressed = chk_NormCompressed.Checked
        Settle()
    End Sub

    Private Sub chk_NormTags_CheckedChanged(sender As Object, e As EventArgs) Handles chk_NormTags.CheckedChanged
        If Settling Then Exit Sub
        Preferences.NormalizeTags = chk_NormTags.Checked
        Settle()
    End Sub

    Private Sub FurnishFilms(Plain As Font)
        chk_Films = New CheckBox() With {.Text = "Decode films with the processor, not the graphics chip",
                                         .AutoSize = True, .Font = Plain, .Location = New Point(0, 28)}
        Dim Note As New Label() With {
            .Text = "A film in a demanding format (10-bit HEVC is the usual one) can stall in the graphics chip's decoder, at the same stretch, on and off, where the processor would play it easily. Tick this if a film does that. It takes effect with the next film you open, and uses more of the processor while a film plays.",
            .AutoSize = False, .Size = New Size(520, 50), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(18, 54)}
        Body.Controls.AddRange({chk_Films, Note})
    End Sub

    Private Sub chk_Films_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Films.CheckedChanged
        If Settling Then Exit Sub
        ' Only the preference is written here; when it is used is left to whatever reads it.
        Preferences.DecodeFilmsOnProcessor = chk_Films.Checked
        Settle()
    End Sub

    Private Sub chk_Archives_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Archives.CheckedChanged
        If Settling Then Exit Sub
        Preferences.ReplaceOriginals = chk_Archives.Checked
        Settle()
    End Sub

    Private Sub FurnishNumbering(Plain As Font)
        Dim StyleLead As New Label() With {.Text = "Style", .AutoSize = True, .Font = Plain, .Location = New Point(0, 32)}
        cmb_Numbering = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = Plain,
                                             .Location = New Point(48, 28), .Size = New Size(96, 24)}
        ' The items are the labels of SequenceStyle.Standard, in its order, and the preference
        ' stores the label text, not an index.
        For Each Style In SequenceStyle.Standard
            cmb_Numbering.Items.Add(Style.Label())
        Next
        Dim Note As New Label() With {
            .Text = "Right-click what you have picked in a folder and choose Normalize, Filename to number it in the order shown (Sort, None keeps the order you drag the rows into). A folder whose first item is already numbered keeps that style; this is the style for any other. Numbers are padded with zeros so the names sort in order.",
            .AutoSize = False, .Size = New Size(520, 52), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(18, 58)}
        Body.Controls.AddRange({StyleLead, cmb_Numbering, Note})
    End Sub

    Private Sub cmb_Numbering_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb_Numbering.SelectedIndexChanged
        ' The label text is both what is stored and what Settle selects by.
        If Settling OrElse cmb_Numbering.SelectedItem Is Nothing Then Exit Sub
        Preferences.NumberingStyle = CStr(cmb_Numbering.SelectedItem)
        Settle()
    End Sub

#Region " Downloads "

    ''' <summary>The downloads section's controls, held here that the section need not find them by name. The port
    ''' status is written now and again by a timer of the section's own.</summary>
    Private nud_DownKB, nud_UpKB, nud_Port As NumericUpDown
    ''' <summary>
    ''' Like the counters declared above, these are made by Counter and are written back by
    ''' SettleDownloads.
    ''' </summary>
    Private nud_ShareRatio, nud_ShareHours As NumericUpDown
    ''' <summary>
    ''' Check boxes made by Tick; each one writes its own DownloadSettings value when it changes.
    ''' </summary>
    Private chk_KeepSharing, chk_ResumeUnfinished, chk_FindPeers, chk_Encrypt, chk_OpenPort As CheckBox
    Private lbl_PortStatus As Label
    ''' <summary>
    ''' The four RadioButtons share the Ways panel, which makes them one group, so checking one
    ''' unchecks the others.
    ''' </summary>
    Private rad_ShareRatio, rad_ShareHours, rad_ShareAlways, rad_ShareNever As RadioButton
    Private nud_AtOnce As NumericUpDown

    ''' <summary>Lays down Downloads, the tenth of the sections: the most received and sent a second, the port others
    ''' connect to, how long a finished torrent is shared, how many files of a new download are fetched at once, and
    ''' the connection downloads go only through.</summary>
    Private Sub FurnishDownloads(Plain As Font)
        ' Tips is this section's own ToolTip, also read by DownloadTipOf; its tips stay up for 20
        ' seconds.
        Tips = New ToolTip() With {.AutoPopDelay = 20000}
        Dim SmallText As New Font("Segoe UI", 8.5!)

        ' Counter sets Minimum before Maximum. For the port, a Minimum of 1024 is above the
        ' control's default Maximum of 100, so the control raises Maximum to 1024 first, and 65535
        ' is then set.
        nud_DownKB = Counter("dl_Down", 0, 10000000, 50, New Point(110, 26), 90)
        nud_UpKB = Counter("dl_Up", 0, 10000000, 50, New Point(110, 56), 90)
        nud_Port = Counter("dl_Port", 1024, 65535, 1, New Point(110, 86), 70)
        ' Made at (150, 418) here, then moved to (100, 462) further down, before the shift.
        nud_AtOnce = Counter("dl_AtOnce", 0, 999, 1, New Point(150, 418), 60)

        Dim DownLead As New Label() With {.Text = "Receive at most", .AutoSize = True, .Font = Plain,
                                          .Location = New Point(0, 30)}
        Dim UpLead As New Label() With {.Text = "Send at most", .AutoSize = True, .Font = Plain,
                                        .Location = New Point(0, 60)}
        Dim PortLead As New Label() With {.Text = "Port", .AutoSize = True, .Font = Plain, .Location = New Point(0, 90)}
        Dim DownUnit As New Label() With {.Text = "KB a second (0 is no limit)", .AutoSize = True, .Font = Plain,
                                          .Location = New Point(206, 30)}
        Dim UpUnit As New Label() With {.Text = "KB a second (0 is no limit)", .AutoSize = True, .Font = Plain,
                                        .Location = New Point(206, 60)}
        Dim PortNote As New Label() With {
            .Text = "The first time something downloads, Windows Firewall asks whether Desktop Minder may use this port. Say yes, or others cannot connect to you and downloads are slower.",
            .AutoSize = False, .Size = New Size(520, 32), .Font = SmallText, .ForeColor = Color.DimGray,
            .Location = New Point(18, 112)}
        ' Named so DownloadControl can find it. Its text is written by the port timer, by the Port
        ' and Open Port handlers, and by SettleDownloads.
        lbl_PortStatus = New Label() With {.Name = "dl_PortStatus", .AutoSize = False, .Size = New Size(520, 18),
                                           .Font = Plain, .Location = New Point(0, 148)}

        Dim SharingLead As New Label() With {.Text = "Share finished downloads", .AutoSize = True, .Font = Plain,
                                             .Location = New Point(0, 180)}
        ' The four ways get a panel of their own, so they form one radio group, apart from any
        ' other RadioButton on the sheet.
        Dim Ways As New Panel() With {.Location = New Point(18, 202), .Size = New Size(500, 112), .Name = "dl_Ways"}
        rad_ShareRatio = Way("dl_ShareRatio", "Until I have sent", New Point(0, 0), 120)
        rad_ShareHours = Way("dl_ShareHours", "For", New Point(0, 28), 120)
        rad_ShareAlways = Way("dl_ShareAlways", "As long as Desktop Minder is running", New Point(0, 56), 340)
        rad_ShareNever = Way("dl_ShareNever", "Not at all (download only; nothing is sent)", New Point(0, 84), 380)
        ' The ratio counter starts with Counter's whole-number range and is then given one decimal
        ' place, steps of 0.1 and a lowest value of 0.1, so it runs from 0.1 to 100.0.
        nud_ShareRatio = Counter("dl_Ratio", 0, 100, 0, New Point(124, 0), 64)
        nud_ShareRatio.DecimalPlaces = 1
        nud_ShareRatio.Increment = 0.1D
        nud_ShareRatio.Minimum = 0.1D
        ' Hours run from 1 to 8760, which is 365 × 24, one year.
        nud_ShareHours = Counter("dl_Hours", 1, 8760, 1, New Point(124, 28), 64)
        Dim RatioTail As New Label() With {.Text = "times what I downloaded", .AutoSize = True, .Font = Plain,
                                           .Location = New Point(196, 4)}
        Dim HoursTail As New Label() With {.Text = "hours after it finished", .AutoSize = True, .Font = Plain,
                                           .Location = New Point(196, 32)}
        Ways.Controls.AddRange({rad_ShareRatio, rad_ShareHours, rad_ShareAlways, rad_ShareNever, nud_ShareRatio,
                                 nud_ShareHours, RatioTail, HoursTail})

        chk_KeepSharing = Tick("dl_KeepSharing", "Keep sharing finished downloads after a restart",
                               New Point(0, 324), Plain)
        chk_ResumeUnfinished = Tick("dl_ResumeUnfinished", "Resume unfinished downloads when Desktop Minder starts",
                                    New Point(0, 350), Plain)
        chk_FindPeers = Tick("dl_FindPeers", "Find peers through the DHT and peer exchange", New Point(0, 376), Plain)
        chk_Encrypt = Tick("dl_Encrypt", "Prefer encrypted connections", New Point(0, 402), Plain)
        chk_OpenPort = Tick("dl_OpenPort", "Ask the router to open the port", New Point(0, 428), Plain)

        Dim VpnLead As New Label() With {.Text = "Download only through:", .AutoSize = True, .Font = Plain,
                                         .Location = New Point(0, 504)}
        cmb_Connection = New ComboBox() With {.Name = "dl_Connection", .DropDownStyle = ComboBoxStyle.DropDownList,
                                              .Font = Plain, .Location = New Point(150, 500), .Width = 320}
        lbl_Connection = New Label() With {.Name = "dl_ConnectionStatus", .AutoSize = False, .Size = New Size(520, 18),
                                           .Font = Plain, .Location = New Point(0, 530)}

        Dim AtOnceLead As New Label() With {.Text = "Files at once", .AutoSize = True, .Font = Plain,
                                            .Location = New Point(0, 466)}
        Dim AtOnceUnit As New Label() With {.Text = "for a new download (0 is all of them)", .AutoSize = True,
                                            .Font = Plain, .Location = New Point(176, 466)}
        ' Moved here, so after the shift of 26 it sits at y 436, beside its lead at 466 - 26 =
        ' 440.
        nud_AtOnce.Location = New Point(100, 462)

        Tips.SetToolTip(nud_DownKB, "The most this program takes in, in all, in kilobytes a second. Nothing limits it until you set one (0).")
        Tips.SetToolTip(nud_UpKB, "The most this program sends, in all, in kilobytes a second. Nothing limits it until you set one (0).")
        Tips.SetToolTip(nud_Port, "The port other computers connect to. Windows Firewall asks about it once. Changing it takes effect at once. It starts at 6881.")
        Tips.SetToolTip(lbl_PortStatus, "Whether your router opened the port, as your router said when it was asked. Nothing on the Internet is asked.")
        Tips.SetToolTip(rad_ShareRatio, "Share a finished download until you have sent this many times its size, then stop. This is the default, at 1.0.")
        Tips.SetToolTip(nud_ShareRatio, "How many times the size of the download you send before sharing stops. The default is 1.0.")
        Tips.SetToolTip(rad_ShareHours, "Share a finished download for this many hours after it finished, then stop.")
        Tips.SetToolTip(nud_ShareHours, "Hours after it finished that a download is shared. The default is 24.")
        Tips.SetToolTip(rad_ShareAlways, "Never stop sharing while Desktop Minder is running.")
        Tips.SetToolTip(rad_ShareNever, "Download only. Nothing is sent to anyone, which makes downloads slower. Pausing one download does the same for that download alone.")
        Tips.SetToolTip(chk_KeepSharing, "When Desktop Minder starts again, finished downloads that have not yet been shared as far as the choice above go on sharing, from where they were. Off unless ticked.")
        Tips.SetToolTip(chk_ResumeUnfinished, "When Desktop Minder starts, downloads that were not finished start again by themselves. Off unless ticked: they stay as they were, and you start one by choosing Download. If you have chosen a connection to download through, nothing starts while it is down, ticked or not.")
        Tips.SetToolTip(chk_FindPeers, "Finds more people to download from, without a tracker's help. On unless unticked.")
        Tips.SetToolTip(chk_Encrypt, "Tries an encrypted connection first and uses a plain one only when the other end cannot. On unless unticked.")
        Tips.SetToolTip(chk_OpenPort, "Asks your router (UPnP and NAT-PMP) to send connections for the port to this computer. On unless unticked.")
        Tips.SetToolTip(cmb_Connection, "Torrents download only while the connection chosen here is up. Any VPN lets them download while any VPN connection is up, whichever program or protocol makes it; choosing a connection by name lets them download only while that one is up. If it goes down, downloads stop at once and carry on by themselves when it is back; a magnet link is not looked up while it is down. Other programs are not affected. The default is Any connection.")
        Tips.SetToolTip(lbl_Connection, "Whether the connection chosen above is up now.")
        Tips.SetToolTip(nud_AtOnce, "How many files of a new download are fetched at the same time. Each download keeps its own number once made. The default is 3.")

        Dim SharingNote As New Label() With {
            .Text = "A torrent is shared while it downloads, as the protocol works. What you download is your own responsibility.",
            .AutoSize = False, .Size = New Size(520, 32), .Font = SmallText, .ForeColor = Color.DimGray,
            .Location = New Point(18, 560)}

        ' At 540 by 570 the panel holds every part after the shift: the lowest, the sharing note,
        ' moves from 560 to 534 and ends at 566.
        Dim Section As New HelpPanel() With {.Name = "dl_Section", .Location = New Point(0, 0), .Size = New Size(540, 570),
                                             .Topic = HelpPages.TorrentsPage}
        Dim Parts As Control() = {DownLead, nud_DownKB, DownUnit, UpLead, nud_UpKB, UpUnit, PortLead, nud_Port,
                                  PortNote, lbl_PortStatus, SharingLead, Ways, chk_KeepSharing, chk_ResumeUnfinished,
                                  chk_FindPeers, chk_Encrypt, chk_OpenPort, AtOnceLead, nud_AtOnce, AtOnceUnit,
                                  VpnLead, cmb_Connection, lbl_Connection, SharingNote}
        ' Every part was placed 26 pixels low; the shift moves the receive counter from 26 to 0
        ' and its lead from 30 to 4.
        For Each C In Parts
            C.Top -= 26
        Next
        ' The Ways panel moves as a single part, so the radio buttons and counters inside it keep
        ' their places.
        Section.Controls.AddRange(Parts)
        Body.Controls.Add(Section)

        ' Each of these handlers writes straight to DownloadSettings and, unlike the handlers of
        ' other sections, does not call Settle. The Settling test keeps SettleDownloads from
        ' writing back the values it puts.
        AddHandler nud_DownKB.ValueChanged, Sub() If Not Settling Then DownloadSettings.DownloadKBps = CInt(nud_DownKB.Value)
        AddHandler nud_UpKB.ValueChanged, Sub() If Not Settling Then DownloadSettings.UploadKBps = CInt(nud_UpKB.Value)
        AddHandler nud_Port.ValueChanged,
            Sub()
                If Settling Then Exit Sub
                ' The status label is refreshed at once for the new port, rather than waiting up
                ' to 2.5 seconds for the timer.
                DownloadSettings.Port = CInt(nud_Port.Value)
                lbl_PortStatus.Text = DownloadSettings.PortStatus
            End Sub
        AddHandler nud_ShareRatio.ValueChanged, Sub() If Not Settling Then DownloadSettings.ShareRatio = CDbl(nud_ShareRatio.Value)
        AddHandler nud_ShareHours.ValueChanged, Sub() If Not Settling Then DownloadSettings.ShareHours = CInt(nud_ShareHours.Value)
        AddHandler nud_AtOnce.ValueChanged, Sub() If Not Settling Then DownloadSettings.FilesAtOnce = CInt(nud_AtOnce.Value)
        ' CheckedChanged fires on the button being unchecked as well as on the one being checked;
        ' only the one now Checked writes the mode, so a change of way writes once.
        AddHandler rad_ShareRatio.CheckedChanged, Sub() If Not Settling AndAlso rad_ShareRatio.Checked Then DownloadSettings.ShareMode = DownloadSettings.ShareModes.Ratio
        AddHandler rad_ShareHours.CheckedChanged, Sub() If Not Settling AndAlso rad_ShareHours.Checked Then DownloadSettings.ShareMode = DownloadSettings.ShareModes.Hours
        AddHandler rad_ShareAlways.CheckedChanged, Sub() If Not Settling AndAlso rad_ShareAlways.Checked Then DownloadSettings.ShareMode = DownloadSettings.ShareModes.Always
        AddHandler rad_ShareNever.CheckedChanged, Sub() If Not Settling AndAlso rad_ShareNever.Checked Then DownloadSettings.ShareMode = DownloadSettings.ShareModes.Never
        AddHandler cmb_Connection.SelectedIndexChanged,
            Sub()
                If Settling OrElse cmb_Connection.SelectedItem Is Nothing Then Exit Sub
                ' StoredFor turns the shown choice into the stored form, and SettleConnection
                ' turns it back with ChoiceFor.
                DownloadSettings.RequiredConnection = DownloadSettings.StoredFor(CStr(cmb_Connection.SelectedItem))
                lbl_Connection.Text = DownloadSettings.ConnectionStatus
            End Sub
        ' The list is rebuilt from the connections standing now each time it drops down, so a
        ' connection that has come up since is offered.
        AddHandler cmb_Connection.DropDown, Sub() SettleConnection()
        AddHandler chk_KeepSharing.CheckedChanged, Sub() If Not Settling Then DownloadSettings.KeepSharing = chk_KeepSharing.Checked
        AddHandler chk_ResumeUnfinished.CheckedChanged, Sub() If Not Settling Then DownloadSettings.ResumeUnfinished = chk_ResumeUnfinished.Checked
        AddHandler chk_FindPeers.CheckedChanged, Sub() If Not Settling Then DownloadSettings.FindPeersWidely = chk_FindPeers.Checked
        AddHandler chk_Encrypt.CheckedChanged, Sub() If Not Settling Then DownloadSettings.PreferEncryption = chk_Encrypt.Checked
        AddHandler chk_OpenPort.CheckedChanged,
            Sub()
                If Settling Then Exit Sub
                ' Like a new port, switching this refreshes the port status at once.
                DownloadSettings.OpenThePort = chk_OpenPort.Checked
                lbl_PortStatus.Text = DownloadSettings.PortStatus
            End Sub

        ' Every 2.5 seconds the port and connection status labels are rewritten. The timer is
        ' stopped and disposed when the sheet is disposed.
        tmr_Port = New Timer() With {.Interval = 2500}
        AddHandler Sheet.Disposed,
            Sub()
                tmr_Port.Stop()
                tmr_Port.Dispose()
            End Sub
        tmr_Port.Start()
    End Sub

    Private cmb_Connection As ComboBox
    Private lbl_Connection As Label
    Private WithEvents tmr_Port As Timer

    ' The tips of the downloads section, asked by DownloadTipOf.
    Private Tips As ToolTip

    Private Sub tmr_Port_Tick(sender As Object, e As EventArgs) Handles tmr_Port.Tick
        Try
            ' Each label is tested before it is written and any error is swallowed, so a tick that
            ' arrives while the sheet is torn down does nothing.
            If lbl_PortStatus IsNot Nothing AndAlso Not lbl_PortStatus.IsDisposed Then lbl_PortStatus.Text = DownloadSettings.PortStatus
            If lbl_Connection IsNot Nothing AndAlso Not lbl_Connection.IsDisposed Then lbl_Connection.Text = DownloadSettings.ConnectionStatus
        Catch
        End Try
    End Sub

    Private Shared Function Counter(Name As String, Lowest As Integer, Highest As Integer, Step_ As Integer,
                                    At As Point, Width As Integer) As NumericUpDown
        ' The range is set in the order Minimum then Maximum; right alignment lines the digits up.
        Dim C As New NumericUpDown() With {.Name = Name, .Minimum = Lowest, .Maximum = Highest,
                                           .Increment = Step_, .Font = New Font("Segoe UI", 9.0!), .Location = At,
                                           .Size = New Size(Width, 24)}
        C.TextAlign = HorizontalAlignment.Right
        Return C
    End Function

    Private Shared Function Way(Name As String, Words As String, At As Point, Width As Integer) As RadioButton
        ' AutoSize off with a given width: the two ways with a counter beside them are 120 wide,
        ' leaving room for the counter at x 124.
        Return New RadioButton() With {.Name = Name, .Text = Words, .AutoSize = False, .Font = New Font("Segoe UI", 9.0!),
                                       .Location = At, .Size = New Size(Width, 24)}
    End Function

    ' A tick box that takes as much of the window as its words need.
    Private Shared Function Tick(Name As String, Words As String, At As Point, Plain As Font) As CheckBox
        Return New CheckBox() With {.Name = Name, .Text = Words, .AutoSize = True, .Font = Plain, .Location = At}
    End Function

    ''' <summary>Puts the preferences of the downloads section at its controls.</summary>
    Private Sub SettleDownloads()
        ' Does nothing when the downloads section was not built. It sets no flag of its own: its
        ' only caller, Settle, has Settling on, so none of the handlers above writes back. Each
        ' value must fit its counter's range, because NumericUpDown.Value throws outside it.
        If nud_DownKB Is Nothing Then Exit Sub
        nud_DownKB.Value = DownloadSettings.DownloadKBps
        nud_UpKB.Value = DownloadSettings.UploadKBps
        nud_Port.Value = DownloadSettings.Port
        nud_ShareRatio.Value = DownloadSettings.ShareRatio
        nud_ShareHours.Value = DownloadSettings.ShareHours
        nud_AtOnce.Value = DownloadSettings.FilesAtOnce
        ' Exactly one of the four is set true when ShareMode is one of the four modes.
        rad_ShareRatio.Checked = DownloadSettings.ShareMode = DownloadSettings.ShareModes.Ratio
        rad_ShareHours.Checked = DownloadSettings.ShareMode = DownloadSettings.ShareModes.Hours
        rad_ShareAlways.Checked = DownloadSettings.ShareMode = DownloadSettings.ShareModes.Always
        rad_ShareNever.Checked = DownloadSettings.ShareMode = DownloadSettings.ShareModes.Never
        chk_KeepSharing.Checked = DownloadSettings.KeepSharing
        chk_ResumeUnfinished.Checked = DownloadSettings.ResumeUnfinished
        chk_FindPeers.Checked = DownloadSettings.FindPeersWidely
        chk_Encrypt.Checked = DownloadSettings.PreferEncryption
        chk_OpenPort.Checked = DownloadSettings.OpenThePort
        ' Each counter can be changed only while its own way is chosen, and Keep Sharing after a
        ' restart is enabled only for the Ratio and Hours ways.
        nud_ShareRatio.Enabled = rad_ShareRatio.Checked
        nud_ShareHours.Enabled = rad_ShareHours.Checked
        chk_KeepSharing.Enabled = Not rad_ShareNever.Checked AndAlso Not rad_ShareAlways.Checked
        lbl_PortStatus.Text = DownloadSettings.PortStatus
        ' SettleConnection saves and restores Settling itself, so it can also be called from the
        ' DropDown handler, where the flag is off.
        SettleConnection()
    End Sub

    ''' <summary>Puts the choices of Download only through at the connections list, as the connections stand now, and
    ''' chooses the one kept.</summary>
    Private Sub SettleConnection()
        ' With no connections list built, there is nothing to fill.
        If cmb_Connection Is Nothing Then Exit Sub
        Dim Was = Settling
        Settling = True
        Try
            ' With choices A, B, C and the box already holding A, B, C in that order, nothing is
            ' rebuilt; if the box holds B, C or A, C, B, it is cleared and filled again.
            Dim Choices = DownloadSettings.ConnectionChoices
            ' The list is rebuilt only when it is not the very list standing, so the open list does not blink closed just
            ' for what is written into it.
            If Not (cmb_Connection.Items.Count = Choices.Count AndAlso
                    Enumerable.Range(0, Choices.Count).All(Function(I) CStr(cmb_Connection.Items(I)) = Choices(I))) Then
                cmb_Connection.Items.Clear()
                cmb_Connection.Items.AddRange(Choices.Cast(Of Object).ToArray)
            End If
            ' The connection whose name is kept, where one is: its place among the choices.
            Dim Required = DownloadSettings.RequiredConnection
            ' Index 0, the first choice, stands for having no kept connection.
            Dim At = 0
            If Required <> "" Then
                At = Choices.FindIndex(Function(C) String.Equals(C, DownloadSettings.ChoiceFor(Required), StringComparison.OrdinalIgnoreCase))
                ' A kept connection that is not connected now is among the choices under its own label.
                If At < 0 Then At = Choices.FindIndex(Function(C) String.Equals(C, DownloadSettings.NotConnectedLabel(Required), StringComparison.OrdinalIgnoreCase))
                ' A kept connection found under neither label falls back to the first choice; the
                ' stored RequiredConnection itself is not changed here.
                If At < 0 Then At = 0
            End If
            ' Set while Settling is on, so this selection does not write RequiredConnection back.
            cmb_Connection.SelectedIndex = At
            lbl_Connection.Text = DownloadSettings.ConnectionStatus
        Finally
            ' Restored rather than cleared, because Settle may be running with the flag on.
            Settling = Was
        End Try
    End Sub

#End Region

#Region " Updates "

    ''' <summary>The ways of being updated, in the order of Preferences.UpdateWays: the box's index is the way.</summary>
    Private Shared ReadOnly UpdateChoices As String() = {
        "Download updates quietly, and ask before restarting",
        "Ask me before downloading an update",
        "Never look unless I click Check for Updates"}

    ''' <summary>Lays down Updates, the ninth of the sections: a button to look for an update now, and how Desktop
    ''' Minder looks on its own.</summary>
    Private Sub FurnishUpdates(Plain As Font)
        ' AutoSize with padding lets the button fit its words with room around them.
        Dim LookButton As New Button() With {.Text = "Check for Updates", .AutoSize = True,
                                             .Padding = New Padding(8, 2, 8, 2), .Font = Plain,
                                             .Location = New Point(0, 26), .UseVisualStyleBackColor = True}
        AddHandler LookButton.Click, AddressOf CheckForUpdates_Click

        Dim AutoLead As New Label() With {.Text = "When Desktop Minder starts, and once a day:", .AutoSize = True,
                                          .Font = Plain, .Location = New Point(0, 66)}
        cmb_Updates = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = Plain,
                                           .Location = New Point(0, 88), .Width = 360}
        ' Added in the order of UpdateChoices, so index 0 is the first member of
        ' Preferences.UpdateWays.
        cmb_Updates.Items.AddRange(UpdateChoices)

        Dim UpdateNote As New Label() With {
            .Text = "Looking only reads a small file on the website. What is new is a few pieces of the program, each checked against the website's own list before it is used; nothing in Desktop Minder's folder changes until you restart to finish.",
            .AutoSize = False, .Size = New Size(520, 40), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(18, 118)}

        Body.Controls.AddRange({LookButton, AutoLead, cmb_Updates, UpdateNote})
    End Sub

    ''' <summary>Looks for an update at once, whatever the way of being updated.</summary>
    Private Sub CheckForUpdates_Click(sender As Object, e As EventArgs)
        ' CheckNow is given the sheet and runs whichever way of updating is chosen below.
        Updating.CheckNow(Sheet)
    End Sub

    Private WithEvents cmb_Updates As ComboBox

    Private Sub cmb_Updates_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb_Updates.SelectedIndexChanged
        ' An index of -1 means nothing is chosen, and nothing is written.
        If Settling OrElse cmb_Updates.SelectedIndex < 0 Then Exit Sub
        ' The index is cast to the enum, so index 2 becomes the third member of UpdateWays;
        ' UpdateChoices and UpdateWays must stay in the same order.
        Preferences.UpdateMode = CType(cmb_Updates.SelectedIndex, Preferences.UpdateWays)
        Settle()
    End Sub

#End Region

#Region " Passwords "

    ''' <summary>Lays down Passwords, the twelfth of the sections: a button that opens the passwords file.</summary>
    Private Sub FurnishPasswords(Plain As Font)
        Dim OpenButton As New Button() With {.Text = "Open Passwords", .AutoSize = True,
                                             .Padding = New Padding(8, 2, 8, 2), .Font = Plain,
                                             .Location = New Point(0, 26), .UseVisualStyleBackColor = True}
        AddHandler OpenButton.Click, AddressOf OpenPasswords_Click

        Dim Note As New Label() With {
            .Text = "Your logins, kept in one file in your home folder (Passwords.dmpass) that OneDrive carries to your other PCs. Their passwords are locked in it. Windows Hello opens it on each PC; the passphrase you choose is for a new or rebuilt PC.",
            .AutoSize = False, .Size = New Size(520, 40), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(18, 60)}

        Body.Controls.AddRange({OpenButton, Note})
    End Sub

    ''' <summary>Opens the Passwords file.</summary>
    Private Sub OpenPasswords_Click(sender As Object, e As EventArgs)
        ' The opening is handed to Later rather than done inside the click.
        Later(Sub() Desktop_General.OpenPasswordsHere())
    End Sub

#End Region

    Private Sub FurnishWindows(Plain As Font)
        chk_Startup = New CheckBox() With {.Text = "Start with Windows", .AutoSize = True, .Font = Plain,
                                           .Location = New Point(0, 28)}
        ' Indented 18 pixels under Start with Windows, and the two boxes are tied together in the
        ' handlers below.
        chk_Shell = New CheckBox() With {.Text = "Make Desktop Minder the Windows shell", .AutoSize = True,
                                         .Font = Plain, .Location = New Point(18, 54)}
        Dim Note As New Label() With {
            .Text = "The shell takes the place of Explorer's desktop and taskbar the next time you sign in. Untick it to have Explorer back at the next sign-in; if Desktop Minder will not start, Ctrl+Shift+Esc, Run new task, explorer.exe opens Explorer.",
            .AutoSize = False, .Size = New Size(520, 50), .Font = New Font("Segoe UI", 8.5!),
            .ForeColor = Color.DimGray, .Location = New Point(18, 80)}
        Body.Controls.AddRange({chk_Startup, chk_Shell, Note})
    End Sub

    Private Sub chk_Startup_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Startup.CheckedChanged
        If Settling Then Exit Sub
        ' Turning startup off also unregisters the shell, and Settle shows the shell box ticked
        ' only while startup is on.
        WindowsStartup.SetInStartup(chk_Startup.Checked)
        If Not chk_Startup.Checked Then ShellDetection.SetRegisteredShell(False)
        Settle()
    End Sub

    Private Sub chk_Shell_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Shell.CheckedChanged
        If Settling Then Exit Sub
        ' Ticking the shell first puts the program in startup. The shell is registered only if
        ' IsInStartup then reports true, so if startup could not be set, the shell stays
        ' unregistered and Settle unticks both boxes.
        If chk_Shell.Checked Then WindowsStartup.SetInStartup(True)
        ShellDetection.SetRegisteredShell(chk_Shell.Checked AndAlso WindowsStartup.IsInStartup())
        Settle()
    End Sub

    Private Sub Swatch_Click(sender As Object, e As EventArgs)
        Dim Key = CStr(DirectCast(sender, Button).Tag)
        ' The picker opens on the current color, and only OK changes it; Settle runs whichever
        ' button was pressed.
        Using Picker As New ColorDialog() With {.Color = DesktopColors.Current(Key), .FullOpen = True, .AnyColor = True}
            If Picker.ShowDialog() = DialogResult.OK Then DesktopColors.Change(Key, Picker.Color)
        End Using
        ' Settle repaints the swatch and sets its Default button from DesktopColors.IsChanged.
        Settle()
    End Sub

    Private Sub Back_Click(sender As Object, e As EventArgs)
        ' Only the color whose key is in the Tag is reset; Settle then sets its Default button
        ' from IsChanged.
        DesktopColors.Reset(CStr(DirectCast(sender, Button).Tag))
        Settle()
    End Sub

    Protected Overrides Function BuiltDisplay() As Control
        ' Furnish builds Sheet, which the scrolling surface then holds.
        Furnish()
        ' AutoScroll lets the sheet scroll when it is taller than the window;
        ' Sheet_SectionOpenChanged scrolls this same surface through Sheet.Parent.
        Dim Scroller As New DocumentSurface() With {.AutoScroll = True, .Dock = DockStyle.Fill}
        Scroller.Controls.Add(Sheet)
        ' Docked to the bottom and added after the scroller. Docking is laid out from the last
        ' control in the collection back to the first, so the foot takes its 40 pixels first and
        ' the filling scroller gets the rest.
        Dim Foot As New Panel() With {.Dock = DockStyle.Bottom, .Height = 40, .BackColor = Color.White}
        Dim Uninstall As New Button() With {.Text = "Uninstall Desktop Minder...", .AutoSize = True,
                                            .Dock = DockStyle.Right, .Padding = New Padding(8, 2, 8, 2),
                                            .Enabled = Uninstalling.UninstallerPath() <> "",
                                            .UseVisualStyleBackColor = True}
        AddHandler Uninstall.Click, AddressOf Uninstall_Click
        Foot.Controls.Add(Uninstall)
        If Not Uninstall.Enabled Then
            ' The tip, which says why the button is off, is set only when it is disabled.
            Call New ToolTip().SetToolTip(Uninstall, "This copy was not installed by Setup, so there is nothing to uninstall.")
        End If
        Dim Surface As New DocumentSurface()
        Surface.Controls.Add(Scroller)
        Surface.Controls.Add(Foot)
        Return Surface
    End Function

    Private Sub Uninstall_Click(sender As Object, e As EventArgs)
        ' The application exits only when Begin reports that it started.
        If Uninstalling.Begin() Then Application.Exit()
    End Sub

    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        ' Only a real file item is taken; Nothing or a shell item gives False.
        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return Task.FromResult(False)
        ' Settle puts the preferences at their controls. LookAtHelpers then starts checking each
        ' helper and returns at its first Await, so the load finishes without waiting for the
        ' rows.
        Settle()
        LookAtHelpers()
        ' There is nothing to read from the file, so the result is ready at once.
        Return Task.FromResult(True)
    End Function

    ''' <summary>Puts every preference at its control, without writing any of them in turn.</summary>
    Private Sub Settle()
        ' chk_Extensions is the first control Furnish makes; while it is Nothing no section
        ' exists, and nothing is settled.
        If chk_Extensions Is Nothing Then Exit Sub
        ' Each control set below would otherwise raise its handler, write the value it was just
        ' given, and run Settle again.
        Settling = True
        Try
            chk_Extensions.Checked = Preferences.ShowExtensions
            chk_Archives.Checked = Preferences.ReplaceOriginals
            chk_Films.Checked = Preferences.DecodeFilmsOnProcessor
            chk_NormLossless.Checked = Preferences.NormalizeLossless
            chk_NormLimit.Checked = Preferences.NormalizeLimit
            chk_NormCompressed.Checked = Preferences.NormalizeCompressed
            chk_NormTags.Checked = Preferences.NormalizeTags
            ' The stored level must lie within the slider's range of -26 to -10.
            trk_NormLevel.Value = Preferences.NormalizeLevel
            ShowLevel()
            ' Selects the item equal to the stored label text.
            cmb_Numbering.SelectedItem = Preferences.NumberingStyle
            ' The stored mode's number is used as the box index, so the second way gives index 1.
            cmb_Updates.SelectedIndex = CInt(Preferences.UpdateMode)
            SettleDownloads()
            chk_Startup.Checked = WindowsStartup.IsInStartup()
            ' The shell box shows ticked only when startup is on as well.
            chk_Shell.Checked = chk_Startup.Checked AndAlso ShellDetection.IsRegisteredShell()
            ' Only keys that have a swatch are painted, and Default is enabled only for a changed
            ' color.
            For Each Key In DesktopColors.Names
                If Swatches.ContainsKey(Key) Then
                    Swatches(Key).BackColor = DesktopColors.Current(Key)
                    Defaults(Key).Enabled = DesktopColors.IsChanged(Key)
                End If
            Next
            ' The theme list is rebuilt on every Settle, so themes that plug-ins add or remove
            ' appear.
            cmb_Theme.Items.Clear()
            For Each Theme In AppTheme.Available()
                cmb_Theme.Items.Add(Theme.Name)
            Next
            cmb_Theme.SelectedItem = AppTheme.Active().Name
            ' The plug-in list is rebuilt on every Settle, and each row is ticked from
            ' Preferences.IsPlugInEnabled.
            lst_PlugIns.Items.Clear()
            For Each Info In PlugIns.Found
                ' A theme named Ink with no Version and the load error E shows as "Ink (theme) --
                ' E"; with a Version V and no error it shows as "Ink V (theme)".
                Dim Said = Info.Name & If(Info.Version <> "", " " & Info.Version, "") & If(Info.IsTheme, " (theme)", "")
                If Info.LoadError <> "" Then Said = Said & " -- " & Info.LoadError
                lst_PlugIns.Items.Add(New PlugInRow(Info, Said), Preferences.IsPlugInEnabled(Info.Folder, Info.Shipped))
            Next
            ' The note depends only on whether any plug-in was found.
            lbl_PlugInNote.Text = If(lst_PlugIns.Items.Count = 0,
                                     "No plug-ins found. A plug-in is a folder holding a DLL of the same name, put in a Plugins folder beside Desktop Minder, or in Plugins under your Apps\Norbenia folder.",
                                     "A theme applies at once. Any other plug-in applies the next time Desktop Minder starts. A plug-in that could not load cannot be switched on.")
        Finally
            ' Cleared, not restored, in a Finally, so Settle always ends with the page taking the
            ' user's changes again.
            Settling = False
        End Try
    End Sub

    Private Sub chk_Extensions_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Extensions.CheckedChanged
        If Settling Then Exit Sub
        ' Written at once; there is no save step.
        Preferences.ShowExtensions = chk_Extensions.Checked
        Settle()
    End Sub

    Public Overrides Function TitleOf(Subject As FileItem) As String
        Return "Settings"
    End Function

    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            ' Each change is written by its handler as it happens, so nothing is left to save.
            Return False
        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean
        ' Reports success, because there is nothing to write.
        Return True
    End Function

    ' Looks at every helper in turn, and writes what each can do in its row.
    Private Async Sub LookAtHelpers()
        ' Helpers are looked at one after another, each awaited before the next. As an Async Sub,
        ' its callers do not wait for it.
        For Each Item As Helpers.Helper In Helpers.Known
            Dim Key = Item.Key
            Try
                ' ConfigureAwait(True) resumes on the sheet's thread, which ShowHelper needs in
                ' order to write the labels.
                Dim Said = Await Helpers.LookAsync(Key, Nothing).ConfigureAwait(True)
                ShowHelper(Key, Said)
            Catch ex As Exception
                ' A look that throws shows a default Verdict for that helper, and the loop moves
                ' on to the next one.
                ShowHelper(Key, New Helpers.Verdict())
            End Try
        Next
    End Sub

    ' Fetches a helper, or stops the fetch of it that is going on. One helper is fetched at a time.
    Private Async Sub Helper_Get_Click(sender As Object, e As EventArgs)
        Dim Says As Label
        Dim Key = CStr(DirectCast(sender, Button).Tag)
        ' A fetch is already running. Its own Get button, which now reads Stop, cancels it; a Get
        ' for any other helper is refused with a note in that helper's row.
        If Fetching IsNot Nothing Then
            If FetchingKey = Key Then
                Fetching.Cancel()
                Exit Sub
            End If
            Dim Busy As Label = Nothing
            If HelperSays.TryGetValue(Key, Busy) AndAlso Busy IsNot Nothing AndAlso Not Busy.IsDisposed Then
                Busy.Text = "One is being fetched already; this one can be fetched when that has finished."
                Busy.ForeColor = Color.DimGray
            End If
            Exit Sub
        End If
        Dim GetButton As Button = Nothing
        Dim BrowseButton As Button = Nothing
        HelperGets.TryGetValue(Key, GetButton)
        HelperPoints.TryGetValue(Key, BrowseButton)
        ' The state is set before the first Await, so a click that arrives during the fetch sees
        ' Fetching and FetchingKey.
        Fetching = New System.Threading.CancellationTokenSource()
        FetchingKey = Key
        ' The button reads Stop for as long as the fetch runs, and the helper's Browse button
        ' stays disabled until the Finally turns it back on.
        If GetButton IsNot Nothing Then GetButton.Text = "Stop"
        If BrowseButton IsNot Nothing Then BrowseButton.Enabled = False
        Says = Nothing
        HelperSays.TryGetValue(Key, Says)
        Try
            Try
                ' The sheet is captured once. Progress may be reported from another thread, so
                ' each message is marshalled through BeginInvoke, and it is dropped if the sheet
                ' or label is gone or the message is empty.
                Dim Host As Panel = Sheet
                Dim Progress As Action(Of String) =
                    Sub(Words)
                        Try
                            If Host Is Nothing OrElse Host.IsDisposed OrElse Not Host.IsHandleCreated Then Exit Sub
                            Host.BeginInvoke(Sub()
                                                 If Says IsNot Nothing AndAlso Not Says.IsDisposed AndAlso Words <> "" Then
                                                     Says.Text = Words
                                                     Says.ForeColor = Color.DimGray
                                                 End If
                                             End Sub)
                        Catch
                        End Try
                    End Sub
                ' The token lets the Stop button cancel the fetch, and ConfigureAwait(True) brings
                ' the rest of this method back to the sheet's thread.
                Dim Outcome = Await HelperFetch.FetchAsync(Key, Progress, Fetching.Token).ConfigureAwait(True)
                ' A failed or stopped fetch shows its reason in the row: gray when stopped, red
                ' when it failed.
                If Not Outcome.Worked Then
                    If Says IsNot Nothing AndAlso Not Says.IsDisposed Then
                        Says.Text = Outcome.Why
                        Says.ForeColor = If(Outcome.Stopped, Color.DimGray, Color.Firebrick)
                    End If
                    ' After a stop, every helper is looked at again; a failure keeps its reason in
                    ' the row.
                    If Outcome.Stopped Then LookAtHelpers()
                    ' Exit Sub here still runs the outer Finally, which resets the buttons and the
                    ' fetch state.
                    Exit Sub
                End If
                ' After a fetch that worked, Forget is called for the key before every row is
                ' looked at again.
                Helpers.Forget(Key)
                LookAtHelpers()
            Catch ex As Exception
                If Says IsNot Nothing AndAlso Not Says.IsDisposed Then
                    ' A fetch that throws is reported in its row with the exception's message.
                    Says.Text = "The fetch could not be finished: " & ex.Message & " Nothing was changed."
                    Says.ForeColor = Color.Firebrick
                End If
            End Try
        Finally
            Try
                ' Disposed inside its own Try, so a failure here cannot stop the reset that
                ' follows.
                Fetching.Dispose()
            Catch
            End Try
            ' Once this is cleared, the next Get starts a new fetch; the buttons are restored only
            ' if they still exist.
            Fetching = Nothing
            FetchingKey = ""
            If GetButton IsNot Nothing AndAlso Not GetButton.IsDisposed Then GetButton.Text = "Get"
            If BrowseButton IsNot Nothing AndAlso Not BrowseButton.IsDisposed Then BrowseButton.Enabled = True
        End Try
    End Sub

    ' A row of the plug-ins list: the plug-in, and the words it is shown by.
    Private NotInheritable Class PlugInRow
        ''' <summary>
        ''' The plug-in's info, read by lst_PlugIns_ItemCheck; Settle makes a new row for each
        ''' plug-in every time it runs.
        ''' </summary>
        Public ReadOnly Info As PlugInInfo
        Private ReadOnly Said As String

        Public Sub New(NewInfo As PlugInInfo, NewSaid As String)
            Info = NewInfo
            Said = NewSaid
        End Sub

        ''' <summary>
        ''' CheckedListBox shows each item by its ToString, so this text is what the user reads.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Said
        End Function
    End Class

    ' A panel that names the help topic for the controls in it.
    Private NotInheritable Class HelpPanel
        Inherits Panel
        Implements IHelpTopic

        ''' <summary>
        ''' A plain field, set in the initializer of each HelpPanel and read through IHelpTopic.
        ''' </summary>
        Public Topic As String = ""

        Public ReadOnly Property HelpTopic As String Implements IHelpTopic.HelpTopic
            Get
                Return Topic
            End Get
        End Property
    End Class

End Class
