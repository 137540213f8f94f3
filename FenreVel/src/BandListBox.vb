' A ListBox that can hand left-button presses to a caller for rubber-band selection. When
' StartsBand accepts a press point, the press is swallowed and BandPressed is raised in place of
' the normal selection. Every left-button release raises BandReleased, and SetCaret moves the
' focus row.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.ComponentModel
Public Class BandListBox
    Inherits ListBox

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property StartsBand As Func(Of Point, Boolean) = Nothing

    <DllImport("user32.dll")> Private Shared Function SendMessage(Window As IntPtr, Msg As Integer, W As IntPtr, L As IntPtr) As IntPtr
    End Function

    Private Const WM_LBUTTONDOWN = &H201, WM_LBUTTONDBLCLK = &H203

    Public Event BandPressed(Spot As Point)

    Private Const WM_LBUTTONUP = &H202

    Public Event BandReleased()

    Private Const LB_SETCARETINDEX = &H19E

    ''' <summary>
    ''' Does nothing until the window handle exists.
    ''' </summary>
    Public Sub SetCaret(Row As Integer)
        If IsHandleCreated Then SendMessage(Handle, LB_SETCARETINDEX, New IntPtr(Row), IntPtr.Zero)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)

        ' Raised for every release before base handling, whether or not a band is active.
        If m.Msg = WM_LBUTTONUP Then
            RaiseEvent BandReleased()
        End If

        'Drag starts rubber selection. (Except on a double-click or when a Ctrl-selection needs to happen)
        If (m.Msg = WM_LBUTTONDOWN OrElse m.Msg = WM_LBUTTONDBLCLK) AndAlso StartsBand IsNot Nothing Then
            ' The low 16 bits hold a signed x and the high 16 bits hold y. For yx = &H0014FFFE,
            ' shifting left then right sign-extends the low half to x = -2, and y = 20.
            Dim yx As Integer = BitConverter.ToInt32(BitConverter.GetBytes(m.LParam.ToInt64()), 0)
            Dim Spot As New Point((yx << 16) >> 16, yx >> 16)
            ' A band can start from a press outside any row, or from a single click without Ctrl.
            ' A double-click on a row, or Ctrl, keeps the normal behaviour.
            If IndexFromPoint(Spot) < 0 OrElse (m.Msg <> WM_LBUTTONDBLCLK AndAlso (RubberBand.Modifiers.Invoke() And Keys.Control) <> Keys.Control) Then
                ' Exiting before MyBase.WndProc skips the list's own selection handling for this
                ' press.
                If StartsBand(Spot) Then
                    Focus()
                    RaiseEvent BandPressed(Spot)
                    Exit Sub
                End If
            End If
        End If

        MyBase.WndProc(m)
    End Sub

End Class
