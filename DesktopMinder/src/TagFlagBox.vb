' A three-state check box that shows and accepts its state as text: Y for checked, N for unchecked
' and a keep marker for indeterminate, with Text derived from CheckState and setting Text going
' through StateOf.
Option Explicit On
Option Infer Off

Imports System.ComponentModel

Friend NotInheritable Class TagFlagBox

    Inherits CheckBox

    Public Sub New()

        ' A new box starts indeterminate, so it reads as the keep marker until the user or a Text
        ' assignment decides.
        Me.ThreeState = True
        Me.AutoSize = True
        Me.CheckState = CheckState.Indeterminate

    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property Text As String
        Get
            Select Case CheckState
                Case CheckState.Unchecked
                    Return "N"
                Case CheckState.Checked
                    Return "Y"
                Case Else
                    Return "< keep >"
            End Select
        End Get
        Set
            ' Any text StateOf does not recognise leaves the box indeterminate rather than
            ' failing.
            Me.CheckState = StateOf(Value)
        End Set
    End Property

    Friend Shared Function StateOf(ByVal Said As String) As CheckState

        ' Nothing becomes an empty string, then the text is trimmed and upper-cased, so " yes "
        ' gives Checked and "maybe" gives Indeterminate.
        Select Case If(Said, "").Trim.ToUpperInvariant
            Case "Y", "YES", "TRUE", "1" : Return CheckState.Checked
            Case "N", "NO", "FALSE", "0" : Return CheckState.Unchecked
            Case Else : Return CheckState.Indeterminate
        End Select

    End Function

    Protected Overrides Sub OnCheckStateChanged(ByVal e As EventArgs)

        MyBase.OnCheckStateChanged(e)
        ' Text has no field of its own, so every state change also raises TextChanged for anything
        ' watching Text.
        Call Me.OnTextChanged(EventArgs.Empty)

    End Sub

End Class
