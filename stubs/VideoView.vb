' Stand-in for LibVLCSharp.WinForms' VideoView (the package LibVLCSharp.WinForms is not served here):
' a plain WinForms control whose window the player is told to draw into.
Imports LibVLCSharp.Shared

Namespace LibVLCSharp.WinForms

    Public Class VideoView
        Inherits Control

        Private Player_ As MediaPlayer

        ''' <summary>The player that draws into this control's window.</summary>
        Public Property MediaPlayer As MediaPlayer
            Get
                Return Player_
            End Get
            Set(value As MediaPlayer)
                If Player_ IsNot Nothing Then Player_.Hwnd = IntPtr.Zero
                Player_ = value
                If Player_ IsNot Nothing AndAlso IsHandleCreated Then Player_.Hwnd = Handle
            End Set
        End Property

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            If Player_ IsNot Nothing Then Player_.Hwnd = Handle
        End Sub

    End Class

End Namespace
