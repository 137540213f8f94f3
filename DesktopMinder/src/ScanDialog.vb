Imports System
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports FenreVel

''' <summary>Shows a scan of a folder into a music library as it runs, lets it be stopped,
''' and shows what came of it when it is done.</summary>
Public Class ScanDialog
	' The folder being scanned
	Private ReadOnly Root As String
	Private ReadOnly AfterChange As Action
	Private ReadOnly Stopping As New CancellationTokenSource
	Private Report_ As LibraryScan.Report = Nothing

	Public Sub New(NewRoot As String, NewAfterChange As Action)
		InitializeComponent()
		' Nothing is taken as "".
		Root = If(NewRoot, "")
		AfterChange = NewAfterChange
		Text = "Scanning " & Root
		Where.Text = Root
		Progress.Text = "Looking over the folders..."
	End Sub

	''' <summary>Asks whether to scan a folder into a music library, or to scan it again, and
	''' if so shows a dialog that runs the scan.</summary>
	Public Shared Sub Start(Root As String, Owner As Control, AfterChange As Action)
		' A blank folder is not asked about at all.
		If String.IsNullOrWhiteSpace(Root) Then Return
		Dim Board As IWin32Window = If(Owner Is Nothing, Nothing, Owner.FindForm)
		Dim Again As Boolean = MusicLibrary.Exists(Root)
		If MessageBox.Show(Board, If(Again, "Scan " & Root & " again for what has changed?", "Scan " & Root & " into a music library?") & vbCrLf & vbCrLf &
		 "Every track's tags are read" & If(Again, ", in albums that have changed", "") & ". On a network drive that can take a while; you can carry on meanwhile.",
		 If(Again, "Rescan Music Library", "Scan Music Library"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
		Dim Looking As New ScanDialog(Root, AfterChange)
		' Show comes before Begin so the handle exists; without it the progress and the end of the
		' scan are never shown.
		Looking.Show(Board)
		Looking.Begin()
	End Sub

	''' <summary>Adds the scan to the document commands, for a single folder that is a library
	''' root or may become one; for a root it says Rescan.</summary>
	Friend Shared Sub Add_To(Declared As Menu_Commands)
		Dim Rooted As Func(Of Menu_Selection, Boolean) = Function(S) S.Known(Of Boolean)("ScanDialog.Root", Function() Libraries.IsRoot(S.First))
		Declared.Document_Commands.Add_With("Scan Music Library", Sub(S) Start(S.First, S.Owner, S.After_Change), Function(S) S.Single_ AndAlso Directory.Exists(S.First) AndAlso
		 (Rooted(S) OrElse MusicLibrary.Eligible(S.First, 12, 3))).Refresh = Sub(S, Made) Made.Caption = If(Rooted(S), "Rescan Music Library", "Scan Music Library")
	End Sub
	''' <summary>What came of the scan; Nothing until it has finished.</summary>
	Public ReadOnly Property Report As LibraryScan.Report
		Get
			Return Report_
		End Get
	End Property
	''' <summary>Runs the scan on a task of its own, so the window is not frozen meanwhile.</summary>
	Private Sub Begin()
		Dim Token As CancellationToken = Stopping.Token
		Dim Reading As Action(Of String) = Sub(Artist As String)
			 Try
				 ' Progress comes from the scan's task and is passed to the window's thread; a
				 ' window that is going just misses it.
				 If Not IsDisposed AndAlso IsHandleCreated Then BeginInvoke(New Action(Sub() Progress.Text = "Reading " & Artist & "..."))
			 Catch ex As Exception
				 'too bad
			 End Try
		 End Sub
		' What came of the scan goes back to the window when it is done
		Task.Run(Function() LibraryScan.Run(Root, Reading, Token)).ContinueWith(Sub(Done As Task(Of LibraryScan.Report))
			 Try
				 ' Report_ is set on the task, before Finished; a stop has no Exception, so
				 ' Trouble is "stopped". Once Report_ is set, Cancel closes and closing is let
				 ' through.
				 Report_ = If(Done.Status = TaskStatus.RanToCompletion, Done.Result, New LibraryScan.Report With {.Trouble = If(Done.Exception Is Nothing, "stopped", Done.Exception.GetBaseException.Message)})
				 ' If the window is gone by now, Finished never runs and AfterChange is not
				 ' called.
				 If Not IsDisposed AndAlso IsHandleCreated Then BeginInvoke(New Action(Sub() Finished()))
			 Catch
				 'bye
			 End Try
		 End Sub)
	End Sub

	''' <summary>Shows what the scan had to say of itself.</summary>
	Private Sub Finished()
		' What was known of the library is read again.
		Libraries.Forget(Root)
		If Report_ IsNot Nothing AndAlso Report_.Published Then
			Progress.Text = "Done: " & Report_.ToString
		ElseIf Stopping.IsCancellationRequested Then
			Progress.Text = "Stopped; the library is as it was."
		Else
			Progress.Text = "Not scanned: " & If(Report_ Is Nothing, "", Report_.Trouble)
		End If
		Cancel.Text = "Close"
		Cancel.Enabled = True
		Try
			If AfterChange IsNot Nothing Then AfterChange()
		Catch ex As Exception
			'Nothin.
		End Try
	End Sub

	Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
		If Report_ Is Nothing Then
			' This only asks the scan to stop; it ends at its own pace, and the button stays off
			' so it is not asked twice.
			Stopping.Cancel()
			Progress.Text = "Stopping after this artist..."
			Cancel.Enabled = False
		Else
			Close()
		End If
	End Sub

	Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
		MyBase.OnFormClosing(e)
		If Report_ Is Nothing Then
			Stopping.Cancel()
			Progress.Text = "Stopping after this artist..."
			Cancel.Enabled = False
			' Closing is refused until the scan has reported, so the window is still there when
			' Finished runs.
			e.Cancel = True
		End If
	End Sub
End Class
