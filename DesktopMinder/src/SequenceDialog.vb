' Builds a modal form from a finished SequencePlan and shows it. At the top is the plan's summary,
' in the middle a list of every rename grouped by whether it was picked, and at the bottom any
' notes and then the OK and Cancel buttons. The constructor is private, so only Ask creates the
' form; Ask shows it modally, disposes it and reports whether OK was chosen.
Option Strict Off
Option Infer On

Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Shows the plan of a Normalize Filename run: the files and what each becomes,
''' and asks before anything is renamed. All of the working out is done when
''' the plan is made; this only shows it.
''' </summary>
Friend NotInheritable Class SequenceDialog
    Inherits Form

    Private Sub New(Plan As SequencePlan)
        Text = "Normalize Filename"
        AutoScaleMode = AutoScaleMode.Font
        Font = New Font("Segoe UI", 9.0F)
        FormBorderStyle = FormBorderStyle.Sizable
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(780, 520)
        MinimumSize = New Size(520, 320)

        ' Summary returns Nothing when the plan has no changes, so the label is then blank.
        Dim Summary As New Label() With {
            .Text = Plan.Summary(),
            .Dock = DockStyle.Top,
            .AutoSize = False,
            .Height = 64,
            .Padding = New Padding(12, 10, 12, 4)
        }

        Dim Changes As New ListView() With {
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .FullRowSelect = True,
            .GridLines = True,
            .HideSelection = False,
            .MultiSelect = False,
            .ShowGroups = True
        }
        Changes.Columns.Add("Now", 340)
        Changes.Columns.Add("Becomes", 340)

        Dim Numbered As New ListViewGroup("Numbered, in the order shown")
        Dim Renamed As New ListViewGroup("Also renamed, so that all the numbers are the same width and the names still sort in order")
        Changes.Groups.Add(Numbered)
        Changes.Groups.Add(Renamed)
        For Each OneChange In Plan.Changes
            ' Changes marked Extra go under the second group and picked ones under the first; Was
            ' and Becomes are names without their folder.
            Dim Row As New ListViewItem(OneChange.Was, If(OneChange.Extra, Renamed, Numbered))
            Row.SubItems.Add(OneChange.Becomes)
            Changes.Items.Add(Row)
        Next

        Dim buttonsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 46,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(8, 8, 8, 0)
        }
        Dim Ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Size = New Size(90, 28)}
        Dim Cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Size = New Size(90, 28)}
        ' The panel flows right to left, so Cancel, added first, sits at the far right with OK to
        ' its left.
        buttonsPanel.Controls.Add(Cancel)
        buttonsPanel.Controls.Add(Ok)

        If Plan.Notes.Count > 0 Then
            ' Grows by 22 pixels per note plus 8, giving each note line room.
            Dim NotesLabel As New Label() With {
                .Text = String.Join(vbCrLf, Plan.Notes),
                .Dock = DockStyle.Bottom,
                .AutoSize = False,
                .Height = 22 * Plan.Notes.Count + 8,
                .Padding = New Padding(12, 4, 12, 0),
                .ForeColor = Color.Firebrick
            }
            ' Docking lays out the last-added control outermost, so the fill list must be added
            ' before the docked labels and panel. The summary then takes the top and the buttons
            ' the very bottom, with the notes just above them.
            Controls.Add(Changes)
            Controls.Add(NotesLabel)
        Else
            Controls.Add(Changes)
        End If
        Controls.Add(buttonsPanel)
        Controls.Add(Summary)

        ' Enter chooses OK and Escape chooses Cancel; each button's DialogResult closes the form
        ' with that result.
        AcceptButton = Ok
        CancelButton = Cancel
    End Sub

    ''' <summary>
    ''' Asks before the files are renamed; True when OK was chosen.
    ''' </summary>
    Friend Shared Function Ask(Owner As IWin32Window, Plan As SequencePlan) As Boolean
        ' Using disposes the form once ShowDialog returns.
        Using Dialog As New SequenceDialog(Plan)
            Return Dialog.ShowDialog(Owner) = DialogResult.OK
        End Using
    End Function

End Class
