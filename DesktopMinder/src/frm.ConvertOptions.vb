' Holds the box's fields and turns a pause in editing into a fresh preview. Again restarts Settle,
' so only the last edit in a burst ticks. The tick makes the picture from the Plan off the UI
' thread, measures its written size, and shows a shrunken copy. Version drops results that
' finished after a newer tick began or after the box closed.
Option Strict On
Option Explicit On

Imports ImageMagick
Imports System.IO

Partial Public NotInheritable Class ConvertOptions : Inherits Form

	Private Source As MagickImage	' the picture being converted; nothing until it could be opened
	Private SourceDepth As Integer

	Private ReadOnly Preview As PictureBox
	Private ReadOnly Info As Label
	Private ReadOnly HueBar As TrackBar
	Private ReadOnly SatBar As TrackBar
	Private ReadOnly GrayBox As CheckBox
	Private ReadOnly Kinds As ComboBox
	Private ReadOnly QualityBar As TrackBar
	Private ReadOnly QualityNote As Label
	Private ReadOnly Depths As ComboBox
	Private ReadOnly Estimate As Label
	Private ReadOnly Visible_ As TextBox
	Private ReadOnly Hidden As TextBox
	Private ReadOnly Go As Button
	Private ReadOnly GoAs As Button
	Private ReadOnly Leave As Button
	Private ReadOnly Tips As ToolTip

	Private WithEvents Settle As Timer

	''' <summary>
	''' Counts ticks begun; a result whose number no longer matches on return is stale.
	''' </summary>
	Private Version As Integer

	Private Async Sub Settle_Tick(sender As Object, e As EventArgs) Handles Settle.Tick

		Settle.Stop()
		If Source Is Nothing Then Exit Sub

		Version += 1
		Dim Mine = Version
		Dim Snapshot = Plan.Copy()
		Dim Picture = Source
		Dim Shown As Bitmap = Nothing
		Dim Bytes As Long = -1
		Dim Trouble = ""
		Dim WasCapped As Boolean

		Try
			Dim Result = Await Task.Run(Function()
				Dim Capped As Boolean
				Using Made As MagickImage = Snapshot.Made(Picture, Capped)
					Dim Length As Long
					Using Measure As New MemoryStream
						' Measured at full size in the chosen kind, before shrinking, so the size
						' shown is the file's, not the preview's.
						Made.Write(Measure, Snapshot.FormatOf())
						Length = Measure.Length
					End Using
					If Math.Max(CInt(Made.Width), CInt(Made.Height)) > 1400 Then Made.Resize(New MagickGeometry(1400, 1400))
					Using Shot As New MemoryStream
						Made.Write(Shot, MagickFormat.Png)
						Shot.Position = 0
						Using Drawn As New Bitmap(Shot)
							Return (Pixels.Freed(Drawn), Length, Capped)
						End Using
					End Using
				End Using
			End Function)
			Shown = Result.Item1 : Bytes = Result.Item2 : WasCapped = Result.Item3
		Catch Ex As Exception
			Trouble = Ex.Message
		End Try

		' Ticks 1 and 2 overlap: tick 1 returns with Mine 1, Version 2, so its bitmap is disposed
		' unseen.
		If IsDisposed OrElse Mine <> Version Then
			Shown?.Dispose()
		Else
			Dim Old = Preview.Image
			' The old image is disposed only after it has been replaced in the PictureBox.
			Preview.Image = Shown : Old?.Dispose()
			If Trouble <> "" Then
				Info.Text = "Could not be made: " & Trouble
			Else
				Info.Text = "File size about " & Sized(Bytes) & If(WasCapped, "   (bit depth capped to what the picture and the kind hold)", "")
				Estimate.Text = "File size: " & Sized(Bytes)
			End If
		End If

	End Sub

End Class
