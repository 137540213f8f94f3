Imports MonoTorrent

Partial Public NotInheritable Class Torrenting
#Region "Curtailing"
	Private Shared Async Function PauseCoreAsync(Folder As String) As Task(Of Boolean)
		Await Door.WaitAsync.ConfigureAwait(False)
		Dim One As Entry = Nothing
		Try
			Folder = Normal(Folder)
			SyncLock Lock : Entries.TryGetValue(Folder, One) : End SyncLock
			Dim F As TorrentFolder.Facts = TorrentFolder.Read(Folder)
			F.Paused = True
			TorrentFolder.Write(Folder, F)
			If One Is Nothing Then Return False
			One.Stopped = True
			Await Hold(One).ConfigureAwait(False)
			Await SaveResumeAsync(One).ConfigureAwait(False)
			Return True
		Catch ex As Exception
			Return False
		Finally
			Door.Release()
		End Try
	End Function

	Private Shared Async Function Hold(One As Entry) As Task
		If (Not One.Soft) Then
			One.Priorities = One.Manager.Files.Select(Function(F As ITorrentManagerFile) F.Priority).ToArray()
			One.Allowed = One.Manager.Settings
			One.Soft = True
			One.PausedAt = Date.UtcNow
		End If
		If (One.Soft) Then
			Dim F As ITorrentManagerFile
			For Each F In One.Manager.Files.ToList()
				Await One.Manager.SetFilePriorityAsync(F, Priority.Skip).ConfigureAwait(False)
			Next F
		End If
		Await One.Manager.UpdateSettingsAsync((New MonoTorrent.Client.TorrentSettingsBuilder(One.Allowed) With {.UploadSlots = 0, .MaximumUploadRate = 1}).ToSettings()).ConfigureAwait(False)
	End Function

	Private Shared Async Function Unpause(One As Entry) As Task
		If (One.Soft) Then
			One.Soft = False
			Dim L As List(Of ITorrentManagerFile) = One.Manager.Files.ToList()
			Dim H As HashSet(Of Integer) = One.Skipped
			Dim I As Integer, Last As Integer = Math.Min(L.Count, One.Priorities.Length) - 1
			For I = 0 To Last
				Dim P As Priority
				If H.Contains(I) Then P = Priority.Skip Else P = One.Priorities(I)
				Await One.Manager.SetFilePriorityAsync(L(I), P).ConfigureAwait(False)
			Next I
			If One.Allowed IsNot Nothing Then Await One.Manager.UpdateSettingsAsync(One.Allowed).ConfigureAwait(False)
		End If
	End Function
#End Region

#Region "Skipping"
	Private Shared Async Function SkipChangedAsync(One As Entry) As Task
		Try
			Dim Skipped As HashSet(Of Integer) = One.Skipped
			Dim C As Integer = One.Files.Length
			Dim Wanted As List(Of Integer) = Enumerable.Range(0, C).Where(Function(X As Integer) Not Skipped.Contains(X)).ToList()
			If Wanted.Count = 0 Then
				Await PauseAsync(One.Folder, Nothing).ConfigureAwait(False)
				Return
			End If
			Dim Needed As Boolean = False
			Dim I, Last As Integer
			Last = Math.Min(C, One.Manager.Files.Count) - 1
			For I = 0 To Last
				If (Not Skipped.Contains(I)) AndAlso (One.Files(I).Length > 0) AndAlso (Not One.Manager.Files(I).BitField.AllTrue) Then Needed = True
			Next I
			If One.Noted AndAlso Needed Then
				'			Folder has gone from done to not done.
				Dim F As TorrentFolder.Facts = TorrentFolder.Read(One.Folder)
				F.Complete = False
				F.SharingDone = False
				TorrentFolder.Write(One.Folder, F)
				One.Noted = False
				DocumentFaces.Refreshed(One.Folder)
				Await StartAsync(One.Folder, True).ConfigureAwait(False)
			Else
				Await ScheduleAsync(One).ConfigureAwait(False)
			End If
		Catch ex As Exception
		End Try
	End Function
#End Region

End Class
