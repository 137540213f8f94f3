' Handles loudness changes for lossless audio only. Can accepts WAV and AIFF by extension, and
' FLAC, WavPack and M4A only when AudioFacts reports them lossless. Apply writes the gained copy
' to a separate target, which Beside can name, and Replaced then swaps that copy in for the
' original. Failures return False and leave a reason in the shared LastComplaint rather than
' throwing.
Imports System.Globalization


''' <summary>Writes a loudness change into a lossless file. ffmpeg shapes the gain and rewrites the sample stream, keeping
''' the sample kind and the sample rate. The tags and the cover are carried across afterwards, and the new file is checked
''' against the one before it.</summary>
Public NotInheritable Class LosslessGain


	Private Const Limiter As String = "alimiter=limit=0.989:attack=5:release=60:level=disabled"

	''' <summary>
	''' Shared by every call and cleared only when Apply starts, so read it straight after the call
	''' that failed.
	''' </summary>
	Public Shared Property LastComplaint As String = ""


	Private Sub New()
	End Sub

	Public Shared Function Can(FullPath As String) As Boolean
		Try
			Dim Ext As String = IO.Path.GetExtension(FullPath).ToLowerInvariant
			Select Case Ext
				Case ".wav", ".aiff", ".aif"
					Return True
				Case ".flac", ".wv", ".m4a"
					' These extensions can also hold lossy streams, so the answer rests on what
					' AudioFacts finds inside.
					Return AudioFacts.Of_(FullPath).Lossless
				Case Else
					Return False
			End Select
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' For example, "D:\a\song.flac" becomes "D:\a\song.normalizing.flac", keeping the extension.
	''' </summary>
	Public Shared Function Beside(FullPath As String) As String
		Return IO.Path.Combine(IO.Path.GetDirectoryName(FullPath), IO.Path.GetFileNameWithoutExtension(FullPath) & ".normalizing" & IO.Path.GetExtension(FullPath))
	End Function

	'''<summary>ffmpeg writes the file. Limited adds the 0.989 soft ceiling so the gain cannot clip.</summary>
	Public Shared Function Apply(Source As String, Target As String, Db As Double, Optional Limited As Boolean = False) As Boolean
		LastComplaint = ""
		Try
			Dim Ext As String = IO.Path.GetExtension(Source).ToLowerInvariant
			Dim Facts As AudioFacts = AudioFacts.Of_(Source)
			' An unknown depth counts as 16 bits, so Hi stays False and 16-bit formats are chosen.
			Dim Bits As Integer = If(Facts.BitsPerSample > 0, Facts.BitsPerSample, 16)
			Dim Hi As Boolean = Bits > 16

			Dim Codec As String
			Dim Container As String
			Dim Sample As String
			Select Case Ext
				Case ".flac"
					Codec = "flac" : Container = "flac" : Sample = If(Hi, "s32", "s16")
				Case ".m4a"
					Codec = "alac" : Container = "ipod" : Sample = If(Hi, "s32p", "s16p")
				Case ".wv"
					Codec = "wavpack" : Container = "wv" : Sample = If(Hi, "s32", "s16")
				Case ".wav"
					' For example, a 20-bit WAV passes Bits > 16 and gets pcm_s24le fed with s32
					' samples, while an 8-bit one gets pcm_u8 with u8.
					Codec = If(Bits > 24, "pcm_s32le", If(Bits > 16, "pcm_s24le", If(Bits > 8, "pcm_s16le", "pcm_u8")))
					Container = "wav" : Sample = If(Bits > 16, "s32", If(Bits > 8, "s16", "u8"))
				Case ".aiff", ".aif"
					' AIFF has no 8-bit branch, so depths of 8 or less are written as 16-bit.
					Codec = If(Bits > 24, "pcm_s32be", If(Bits > 16, "pcm_s24be", "pcm_s16be"))
					Container = "aiff" : Sample = If(Bits > 16, "s32", "s16")
				Case Else
					LastComplaint = "Not a lossless kind this writes."
					Return False
			End Select

			' A volume without a format can give back a sample kind the codec refuses.
			Dim Args As New List(Of String) From {"-y", "-hide_banner", "-loglevel", "error", "-i", Source,
				"-map", "0:a:0", "-vn", "-map_metadata", "-1",
				"-af", "volume=" & Db.ToString("F4", Globalization.CultureInfo.InvariantCulture) & "dB:precision=double" & If(Limited, "," & Limiter, "") & ",aformat=sample_fmts=" & Sample,
				"-c:a", Codec}
			' The depth is capped at 24: a 32-bit FLAC is told 24, and a 24-bit one is told 24 as
			' well.
			If Hi Then
				' FLAC, M4A and WavPack take a raw depth, the rest infer theirs from the codec.
				If Ext = ".flac" OrElse Ext = ".m4a" OrElse Ext = ".wv" Then
					Args.Add("-bits_per_raw_sample")
					Args.Add(Math.Min(24, Bits).ToString)
				End If
			End If
			' The container is named outright, so the output kind follows the source extension
			' rather than the target's name.
			Args.AddRange({"-f", Container, Target})
			' A stale target is removed first, so the existence and length check that follows
			' cannot be fooled by an older file.
			If IO.File.Exists(Target) Then IO.File.Delete(Target)
			If Not Run(Args) OrElse Not IO.File.Exists(Target) OrElse New IO.FileInfo(Target).Length = 0 Then
				TryDelete(Target)
				If LastComplaint = "" Then LastComplaint = "ffmpeg wrote nothing."
				Return False
			End If

			' The ffmpeg run drops all metadata with -map_metadata -1, so tags and the cover are
			' copied from the source by TagFields instead.
			Dim Tags As Dictionary(Of String, String) = TagFields.Read(Source)
			If Tags IsNot Nothing AndAlso Tags.Count > 0 Then TagFields.Write(Target, Tags.Select(Function(P) New KeyValuePair(Of String, String)(P.Key, P.Value)).ToList)
			Dim Pic As TagFields.Cover = TagFields.CoverOf(Source)
			If Pic IsNot Nothing AndAlso Pic.Data IsNot Nothing AndAlso Pic.Data.Length > 0 Then TagFields.SetCover(Target, Pic.Data, Pic.Mime)

			AudioFacts.Forget(Target)
			Dim Check As AudioFacts = AudioFacts.Of_(Target)
			' Duration may drift by 0.25 s: a 180.00 s source giving 180.30 s is rejected and the
			' target deleted. Bit depth is not compared.
			If Math.Abs(Check.Seconds - Facts.Seconds) > 0.25 OrElse Check.Channels <> Facts.Channels OrElse Check.SampleRate <> Facts.SampleRate Then
				LastComplaint = "The new file is not the same recording (" & Check.Seconds.ToString("F2") & " s, " & Check.Channels & " ch, " & Check.SampleRate & " Hz)."
				TryDelete(Target)
				Return False
			End If
			Return True
		Catch ex As Exception
			LastComplaint = ex.Message
			TryDelete(Target)
			Return False
		End Try
	End Function

	''' <summary>Finished takes the place of Original. If that fails, the original is put back.</summary>
	Public Shared Function Replaced(Original As String, Finished As String) As Boolean
		' The original is held aside under this name, such as "song.flac.replaced", until the new
		' file is in place.
		Dim Keep As String = Original & ".replaced"
		Try
			' Both failure paths call Kept after this, while the success path does not.
			FenreVel.FileChanges.LettingGo(Original)
			' Clears a leftover from an earlier run, because File.Move throws when its destination
			' already exists.
			TryDelete(Keep)
			IO.File.Move(Original, Keep)
			Try
				IO.File.Move(Finished, Original)
			Catch ex As Exception
				' The old original is worth more than the new one.
				IO.File.Move(Keep, Original)
				FenreVel.FileChanges.Kept(Original)
				TryDelete(Finished)
				LastComplaint = ex.Message
				Return False
			End Try
			' The held-aside original is deleted only after the finished file has taken its name.
			TryDelete(Keep)
			AudioFacts.Forget(Original)
			Return True
		Catch ex As Exception
			FenreVel.FileChanges.Kept(Original)
			LastComplaint = ex.Message
			Return False
		End Try
	End Function

	Private Shared Sub TryDelete(FullPath As String)
		Try
			If IO.File.Exists(FullPath) Then IO.File.Delete(FullPath)
		Catch ex As Exception
		End Try
	End Sub

	Private Shared Function Run(Args As IEnumerable(Of String)) As Boolean
		Try
			Dim Info As New ProcessStartInfo(FenreVel.VideoConvert.Tool) With {
				.UseShellExecute = False,
				.CreateNoWindow = True,
				.RedirectStandardOutput = True,
				.RedirectStandardError = True
			}
			For Each A In Args
				FenreVel.Net48.ArgumentList(Info).Add(A)
			Next
			Using Proc As Process = Process.Start(Info)
				' Both streams are read asynchronously so that a full pipe cannot stall ffmpeg
				' before it exits, and the error text is kept for the complaint.
				Dim Oops As Task(Of String) = Proc.StandardError.ReadToEndAsync()
				Proc.StandardOutput.ReadToEndAsync()
				' Waits up to 900000 ms, which is fifteen minutes, then kills the process and
				' reports that it did not finish.
				If Not Proc.WaitForExit(900000) Then
					Try
						Proc.Kill()
					Catch ex As Exception
					End Try
					LastComplaint = "ffmpeg did not finish."
					Return False
				End If
				' A Nothing result becomes an empty complaint, so Apply's later fallback text
				' still applies.
				If Proc.ExitCode <> 0 Then LastComplaint = If(Oops.Result, "").Trim
				Return Proc.ExitCode = 0
			End Using
		Catch ex As Exception
			LastComplaint = ex.Message
			Return False
		End Try
	End Function

End Class
