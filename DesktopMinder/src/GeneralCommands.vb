'This file holds the commands that make up the general menu,
'the one used in live places that show files, folders, and other items,
'like a desktop, folder, or program view.
Friend NotInheritable Class GeneralCommands

	''' <summary>
	''' Only shared members are used, so no instance is ever made.
	''' </summary>
	Private Sub New()
	End Sub

	'Needs: The action state every command is called with.
	'Returns: The context the state carries, or a new one made from the state itself.
	Friend Shared Function Host(Selection As Menu_Selection) As MenuContext
		Dim Context As MenuContext = TryCast(Selection.Data, MenuContext)
		If Context IsNot Nothing Then Return Context
		' Each call here builds a new context, so anything set on one is lost by the next call.
		' SelectionOf avoids this by putting the context in Data.
		Return New MenuContext(Selection.Paths, Selection.Owner, Selection.After_Change)
	End Function

	'Needs: Context to carry.
	'Returns: An action state that carries the context the commands are fed, so they get it back.
	Friend Shared Function SelectionOf(Context As MenuContext) As Menu_Selection
		' Setting Data makes Host hand back this same context rather than rebuilding one from the
		' paths.
		Return New Menu_Selection(Context.Paths, Context.Owner, Context.AfterChange) With {.Data = Context}
	End Function

	'Needs: The menu's Owner, which may be Nothing or a control gone from the screen.
	'Returns: The menu's form, for a nicely placed dialog box, or Nothing when there is none.
	Friend Shared Function Window_(Owner As Control) As IWin32Window
		Try
			' Errors from FindForm are swallowed, so dialogs open with no owner instead of
			' failing.
			Return If(Owner Is Nothing, Nothing, Owner.FindForm)
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	'Needs: The After action to carry out, which may be Nothing.
	'Effect: Carries out After inside a Try Catch, so an error in it
	'does not take the command down.
	Friend Shared Sub Told(After As Action)
		Try
			If After IsNot Nothing Then After()
		Catch ex As Exception
			'Just pass by.
		End Try
	End Sub

	'Needs: An action state with at least one path in it.
	'Returns: True when every path in it is kept here, so a command that
	'toggles the choice reads the state of the whole selection at once.
	Private Shared Function AllKept(S As Menu_Selection) As Boolean
		' All is True for an empty selection, so no paths reads as all kept.
		Return S.Known("kept", Function() S.Paths.All(Function(One) Pinning.IsKept(One)))
	End Function

	'Needs: The commands collection to fill in.
	'Effect: Adds the general menu's commands, each to the list it belongs to.
	Friend Shared Sub Add_To(Commands As Menu_Commands)
		'Opening - open the one thing picked.
		Commands.Open_Commands.Add_With("View", Sub(S) Host(S).OnOpen.Invoke(S.First), Function(S) Host(S).OnOpen IsNot Nothing AndAlso S.Single_).Is_Default = True
		'Document Commands - work on the item itself.
		Commands.Document_Commands.Add_With("Run", Sub(S) ItemMenu.Run(S.First), Function(S) S.Single_ AndAlso ItemMenu.IsRunnable(S.First))
		Commands.Document_Commands.Add_With("Edit", Sub(S) ItemMenu.EditScript(S.First, S.Owner), Function(S) S.Single_ AndAlso ItemMenu.IsScript(S.First))
		Commands.Document_Commands.Add_With("Edit Shortcut", Sub(S) ItemMenu.EditShortcut(S.First, S.Owner), Function(S) S.Single_ AndAlso Shortcuts.IsShortcut(S.First))
		Dim MakeOne = Commands.Document_Commands.Add_With("Create Shortcut", Sub(S)
			' An empty result means the shortcut was not written. Changed still runs, so the view
			' refreshes either way.
			If ProgramShortcuts.Write(Host(S).PasteInto, S.First) = "" Then
				FenreVel.SuperMessages.MsgBox("Could not make a shortcut to " & IO.Path.GetFileName(S.First) & ".", "Create Shortcut", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			End If
			Host(S).Changed()
		End Sub, Function(S) S.Single_ AndAlso Host(S).CanChange AndAlso Host(S).PasteInto <> "" AndAlso ProgramShortcuts.IsProgram(S.First))
		MakeOne.Refresh = Sub(S, Made) Made.Enabled = ShellFiles.CanModify(Host(S).PasteInto)
		Commands.Document_Commands.Add_With("Move to Desktop Minder plug-ins", Sub(S) IconDll.MoveIn(S.First, S.Owner, S.After_Change), Function(S) S.Single_ AndAlso IconDll.Movable(S.First)).Tip = "Makes this icon library a plug-in, loaded, so its theme can be chosen in Settings"
		Commands.Document_Commands.Add_With("Choose Icon...", Sub(S) IconGallery.Ask(S.First, Window_(S.Owner), S.After_Change), Function(S) S.Single_ AndAlso Host(S).CanChange AndAlso Dressing.Wears(S.First))
		'Archive - unpack or pack these things.
		Commands.Document_Commands.Add_With("Uncompress", Sub(S) Archives.ExtractAll(S.Paths.ToList, S.Owner, S.After_Change, Archives.KeepWanted()), Function(S) S.Paths.Count > 0 AndAlso S.Paths.All(Function(One) Archives.IsArchive(One))).Refresh = Sub(S, Made) Made.Enabled = S.Paths.All(Function(One) ShellFiles.CanModify(IO.Path.GetDirectoryName(One)))
		' GetDirectoryName on a path ending in a separator gives the folder itself, so it is
		' trimmed first. For example "C:\A\B\" would give "C:\A\B", but trimmed it gives the
		' parent "C:\A", where the archive is written.
		Commands.Document_Commands.Add_With("Compress", Sub(S) Archives.CompressAll(S.Paths.ToList, S.Owner, S.After_Change, Archives.KeepWanted()), Function(S) Host(S).CanChange AndAlso S.Paths.Count > 0 AndAlso S.Paths.All(Function(One) Archives.CanCompress(One))).Refresh = Sub(S, Made) Made.Enabled = S.Paths.All(Function(One) ShellFiles.CanModify(IO.Path.GetDirectoryName(IO.Path.GetFullPath(One).TrimEnd(IO.Path.DirectorySeparatorChar))))
		'Flat Moves - take away one layer of filing.
		Dim LiftIt = Commands.Document_Commands.Add_With("Move Contents Up", Sub(S) FlatMoves.MoveUp(S.First, False, S.Owner, S.After_Change), Function(S) Host(S).CanChange AndAlso S.Single_ AndAlso FlatMoves.OffersUp(S.First))
		LiftIt.Refresh = Sub(S, Made)
			Dim Why = FlatMoves.WhyNotUp(S.First)
			' An empty reason means the move is allowed. Otherwise the reason is added to the tip
			' after "but".
			Made.Enabled = (Why = "")
			Made.Tip = "Moves what is in this folder up into the folder it is in" & If(Why = "", ", and deletes this folder", ", but " & Why)
		End Sub
		'Clipboard - carry, copy, and drop.
		Commands.Clipboard_Commands.Add_With("Cut", Sub(S) ItemMenu.Hold(S.Paths, True), Function(S) Host(S).CanChange)
		Commands.Clipboard_Commands.Add_With("Copy", Sub(S) ItemMenu.Hold(S.Paths, False), Nothing)
		Dim Drop = Commands.Clipboard_Commands.Add_With("Paste", Sub(S) ItemMenu.Paste(Host(S).PasteInto, S.Owner, S.After_Change), Function(S) Host(S).PasteInto <> "")
		' Paste is enabled only when something is waiting to be pasted and the target folder can
		' be changed.
		Drop.Refresh = Sub(S, Made) Made.Enabled = ItemMenu.Waiting() AndAlso ShellFiles.CanModify(Host(S).PasteInto)
		Commands.Clipboard_Commands.Add_With("Copy as Path", Sub(S) ItemMenu.CopyAsPath(S.Paths), Nothing)
		'File - these work on the file as it is.
		Dim OneDriveSettings = New Menu_Item("OneDrive")
		OneDriveSettings.Offered = Function(S) Pinning.Offered(S.Paths)
		Dim KeepHere = New Menu_Item("Keep It Here")
		' If every path is already kept, choosing this lets OneDrive decide again. A mixed
		' selection is made kept throughout.
		KeepHere.Does_With = Sub(S) ItemMenu.OneDriveWork = ItemMenu.Telling(Host(S), S.Paths.ToList, If(AllKept(S), Pinning.Wishes.Downloading, Pinning.Wishes.Keeping))
		KeepHere.Refresh = Sub(S, Made)
			Made.Checked = AllKept(S)
			Made.Tip = "Always keep a copy on this PC, even when it needs the room. Choose it again to let OneDrive decide."
		End Sub
		OneDriveSettings.Submenus.Add(KeepHere)
		Dim Free = New Menu_Item("Free Up Space")
		Free.Does_With = Sub(S) ItemMenu.OneDriveWork = ItemMenu.Telling(Host(S), S.Paths.ToList, Pinning.Wishes.Freeing)
		Free.Refresh = Sub(S, Made)
			' Enabled unless every path is already freed. An empty selection is therefore
			' disabled.
			Made.Enabled = Not S.Paths.All(Function(One) Pinning.IsFreed(One))
			Made.Tip = "Take the copy off this PC. It stays in OneDrive and comes back when it is opened."
		End Sub
		OneDriveSettings.Submenus.Add(Free)
		Commands.File_Commands.Add(OneDriveSettings)
		Dim RenameIt = Commands.File_Commands.Add_With("Rename", Sub(S)
			Dim Context = Host(S)
			' A context with its own Editor renames in place and skips the rename dialog.
			If Context.Editor IsNot Nothing Then Context.Editor.Invoke(S.First) : Return
			ItemMenu.Rename(S.First, S.After_Change, Context.Renamer, Context.Namer)
		End Sub, Function(S) Host(S).CanRename)
		' CanRename decides if Rename is shown. It is enabled only for a single path that is not a
		' folder settings file.
		RenameIt.Refresh = Sub(S, Made) Made.Enabled = (S.Single_ AndAlso Not Folder_Settings.IsSettingsFile(S.First))
		Commands.File_Commands.Add_With("Delete", Sub(S) ItemMenu.Delete(S.Paths, S.Owner, S.After_Change, Nothing, "", Host(S).View), Function(S) Host(S).CanChange).Refresh = Sub(S, Made) Made.Enabled = ItemMenu.CanDelete(S.Paths)
		' IO.File.Exists keeps folders out, and an empty claimed project means none.
		Dim DeleteProject = Commands.File_Commands.Add_With("Delete Project", Sub(S) ItemMenu.DeleteProject(S.First, S.Owner, S.After_Change), Function(S) Host(S).CanChange AndAlso S.Single_ AndAlso IO.File.Exists(S.First) AndAlso ItemMenu.ClaimedProject(S.First) <> "")
		DeleteProject.Refresh = Sub(S, Made)
			Made.Enabled = ItemMenu.CanDelete({ItemMenu.ClaimedProject(S.First)})
			Made.Tip = "Delete the project " & IO.Path.GetFileName(S.First) & " is edited in, with any changes not yet accepted, and keep the file as it is"
		End Sub
		Dim ShowProperties = Commands.File_Commands.Add_With("Properties", Sub(S)
			Dim GeneralSettings = Desktop_General.Around(S.Owner)
			' The desktop's own properties view takes the whole selection. The fallback shows only
			' the first path.
			If GeneralSettings IsNot Nothing Then GeneralSettings.ShowProperties(S.Paths) : Return
			ItemMenu.Properties(S.First, S.Owner)
		End Sub, Nothing)
		' Properties is always shown but is disabled when nothing is picked.
		ShowProperties.Refresh = Sub(S, Made) Made.Enabled = S.Paths.Count > 0
		'Escape Command - show the item in File Explorer.
		Commands.Escape_Command = New Menu_Item("Show in File Explorer") With {
			.Does_With = Sub(S) ItemMenu.ShowInExplorer(S.First),
			.Refresh = Sub(S, Made) Made.Enabled = S.Single_
		}
	End Sub

End Class
