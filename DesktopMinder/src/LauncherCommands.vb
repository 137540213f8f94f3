''' <summary>
''' The node commands the launcher carries - Launcher (open a directory
''' in the launcher) and Create Desktop (pin the directory as a desktop tab).
''' </summary>
Friend NotInheritable Class LauncherCommands

    Private Sub New()
    End Sub

    ''' <summary>Adds the Launcher open command to Declared, offered for a single directory that Where accepts.</summary>
    Friend Shared Sub Add_To(Declared As Menu_Commands, Optional Where As Func(Of Menu_Selection, Boolean) = Nothing)
        ' Offered only for one existing directory that Where, when given, accepts. It stays
        ' disabled while no launcher can be found, and the action does nothing without one.
        Declared.Open_Commands.Add_With("Launcher",
                                        Sub(S As Menu_Selection) Desktop(S)?.OpenLauncher(S.First),
                                        Function(S As Menu_Selection) S.Single_ AndAlso IO.Directory.Exists(S.First) AndAlso (Where Is Nothing OrElse Where(S))).Refresh =
            Sub(S As Menu_Selection, Made As Menu_Item) Made.Enabled = Desktop(S) IsNot Nothing
    End Sub

    Friend Shared Sub Add_Desktop_Command(Declared As Menu_Commands)
        ' Unlike Launcher, this takes no Where filter. It is enabled only when the launcher has
        ' OwnerTabs.
        Declared.Document_Commands.Add_With("Create Desktop",
                                             Sub(S As Menu_Selection) Desktop(S)?.OwnerTabs?.NewDesktopFor(S.First),
                                             Function(S As Menu_Selection) S.Single_ AndAlso IO.Directory.Exists(S.First)).Refresh =
            Sub(S As Menu_Selection, Made As Menu_Item) Made.Enabled = Desktop(S)?.OwnerTabs IsNot Nothing
    End Sub

    ''' <summary>The launcher known to the selection, or the one around its owner.</summary>
    Private Shared Function Desktop(S As Menu_Selection) As Desktop_General
        ' If the selection yields Nothing under that key, the launcher around the owner is asked
        ' for directly.
        Return If(S.Known(Of Desktop_General)("Launcher.Desktop", Function() Desktop_General.Around(S.Owner)),
                  Desktop_General.Around(S.Owner))
    End Function

    ''' <summary>
    ''' The first item the commands that Add declares build for a single path - from
    ''' the open commands when Ways is set, else from the document ones.
    ''' </summary>
    Friend Shared Function Item_Of(Add As Action(Of Menu_Commands), Path_ As String, Owner As Control, AfterChange As Action, Optional Ways As Boolean = False) As ToolStripMenuItem
        ' A throwaway command set built for one path. The result is Nothing when no command is
        ' offered for it; separators are skipped by OfType.
        Dim Declared As New Menu_Commands
        Add(Declared)
        Dim Sender As New Menu_Context
        Declared.Send(Sender, New Menu_Selection({Path_}, Owner, AfterChange))
        Return (If(Ways, Sender.Open_Commands, Sender.Document_Commands)).To_ToolStrip.OfType(Of ToolStripMenuItem)().FirstOrDefault
    End Function

End Class
