Imports System
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms

''' <summary>How a document asks before it saves changes to a file on a drive without a
''' Recycle Bin, and the words it says.</summary>
Public NotInheritable Class SaveAsking
	Private Sub New()
	End Sub

	''' <summary>When set, answers whether a file's drive has no Recycle Bin, in place of
	''' PictureFile.</summary>
	Public Shared Property BinlessFor As Func(Of String, Boolean)

	''' <summary>When set, answers the question for the document, so no box is shown.</summary>
	Public Shared Property Answering As Func(Of Document_Base, DialogResult)

	''' <summary>When True, no box is shown and None is the answer.</summary>
	Public Shared Property Unattended As Boolean = False

	''' <summary>Whether a file's drive has no Recycle Bin.</summary>
	Public Shared Function Binless(FullPath As String) As Boolean
		' No path means no asking.
		If String.IsNullOrEmpty(FullPath) Then Return False
		' BinlessFor takes the place of the PictureFile check altogether.
		If BinlessFor IsNot Nothing Then Return BinlessFor(FullPath)
		Return Not PictureFile.Binned(FullPath)
	End Function

	''' <summary>What is asked before changes are saved to a file that cannot be brought back
	''' from a Recycle Bin.</summary>
	Public Shared Function Words(Name As String, Optional ChangedElsewhere As Boolean = False) As String
		Dim Say As String = "Do you want to save these changes to " & Name & "?" & vbCrLf & vbCrLf &
		 "They'll be permanent. This drive has no Recycle Bin, so what is there now cannot be brought back."
		If ChangedElsewhere Then Say &= vbCrLf & vbCrLf & "The file was also changed by something else since it was opened. That version is kept beside it, as a copy named ""(before changes)""."
		Return Say
	End Function

	''' <summary>Asks the question; None when no box can be shown on a visible form.</summary>
	Public Shared Function Ask(Doc As Document_Base, Owner As Control, Name As String,
	 Optional ChangedElsewhere As Boolean = False) As DialogResult
		' Answering comes before Unattended, so it is used even when Unattended is True.
		If Answering IsNot Nothing Then Return Answering(Doc)
		If Unattended Then Return DialogResult.None
		Dim Board As Form = If(Owner Is Nothing OrElse Owner.IsDisposed, Nothing, Owner.FindForm)
		' None when there is no form, it is hidden, or it lies off every screen, so no box comes
		' up where it cannot be seen; callers must take None as neither yes nor no.
		If Board Is Nothing OrElse Not Board.Visible OrElse Not Screen.AllScreens.Any(Function(One) One.Bounds.IntersectsWith(Board.Bounds)) Then Return DialogResult.None
		' Yes is the default button.
		Return MessageBox.Show(Board, Words(Name, ChangedElsewhere), "Save " & Path.GetFileName(Name),
		 MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
	End Function
End Class
