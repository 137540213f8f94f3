''' <summary>The pane and the files to be taken into it.</summary>
Public NotInheritable Class Thing_Pane
  Inherits Thing_Place
  ''' <summary>
  ''' Kept so Takes and Take can test the viewer's kind and its Catalog flag.
  ''' </summary>
  Private ReadOnly Pane As FileViewer

  ''' <summary>The pane to know.</summary>
  Public Sub New(Pane As FileViewer)
    MyBase.New("", Pane)
    Me.Pane = Pane
  End Sub

  ''' <summary>The folder of the pane, or empty.</summary>
  Public Overrides ReadOnly Property Path As String
    Get
      ' A missing pane and a null FolderPath both give an empty path.
      Return If(Pane Is Nothing, "", If(Pane.FolderPath, ""))
    End Get
  End Property

  ''' <summary>
  ''' The checks run in order and the first that fails gives the reason. Only a recycle pane is
  ''' settled here; any other pane that passes the first four checks falls to the base folder rules.
  ''' For example, a drag into the recycle pane that allows only Copy stops at the Move test.
  ''' </summary>
  Public Overrides Function Takes(Load As Handover, Held As Keys) As Landing
    If Pane Is Nothing Then Return Landing.No("No pane")
    If Load Is Nothing OrElse Load.Documents.Count = 0 Then Return Landing.No("Nothing to drop")
    If Pane.Catalog Then Return Landing.No("What is in this pane was put there by the program")
    If TypeOf Pane Is DriveViewer Then Return Landing.No("Drives take nothing here")
    If TypeOf Pane Is RecycleViewer Then
      If Not Load.HasFiles Then Return Landing.No("Nothing to throw away yet")
      If Load.Leaving = "" Then Return Landing.No("These have no folder to be taken out of")
      If (Load.Allowed And DragDropEffects.Move) = 0 Then _
        Return Landing.No("These can only be linked or copied out of where they are")
      If Not ShellFiles.CanModify(Load.Leaving) Then _
        Return Landing.No(ShellFiles.WhyNot(Load.Leaving))
      Return Landing.Yes(DragDropEffects.Move, "")
    End If
    Return MyBase.Takes(Load, Held)
  End Function

  ''' <summary>Takes them as any folder does.</summary>
  Private Sub TakeAsFolder(Load As Handover, Held As Keys, Context As MenuContext)
    MyBase.Take(Load, Held, Context)
  End Sub

  ''' <summary>Throws them into the recycle bin when that is the pane; otherwise takes
  ''' them as any folder does.</summary>
  Public Overrides Async Sub Take(Load As Handover, Held As Keys, Context As MenuContext)
    ' Takes is asked again, so a refused load does nothing even when Take is called directly.
    If Not Takes(Load, Held).Allowed Then Return
    If TypeOf Pane Is RecycleViewer Then
      Dim Paths As String() = Load.Files().ToArray
      Desktop_General.Discarding(Paths)
      ' Owner stays IntPtr.Zero when the context, its owner or its form cannot be reached, because
      ' the exception is dropped.
      Dim Owner As IntPtr = IntPtr.Zero
      Try
        Owner = Context.Owner.FindForm.Handle
      Catch ex As Exception
      End Try
      ' Told and AfterChange run only once the shell delete has finished.
      Await ShellFiles.Perform(Owner, ShellFiles.Operations.DeleteItems,
          Paths, "", True, False, False, False, Nothing, False)
      Told(Load)
      Context?.AfterChange?.Invoke()
    Else
      TakeAsFolder(Load, Held, Context)
    End If
  End Sub
End Class
