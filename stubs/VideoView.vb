' Stand-in for LibVLCSharp.WinForms' VideoView (the package LibVLCSharp.WinForms is not served here):
' a plain WinForms control whose window the player is told to draw into. Under Mono's X11 windows
' the control's handle names Mono's own record of the window, and the player is given the X window
' that record holds.
Imports System.Reflection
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
                If Player_ IsNot Nothing Then Aim(IntPtr.Zero)
                Player_ = value
                If Player_ IsNot Nothing AndAlso IsHandleCreated Then Aim(Handle)
            End Set
        End Property

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            If Player_ IsNot Nothing Then Aim(Handle)
        End Sub

        ''' <summary>Tells the player the window to draw into: Into itself on Windows, its X window
        ''' under Mono.</summary>
        Private Sub Aim(Into As IntPtr)
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then Player_.Hwnd = Into : Return
            Dim Window As IntPtr = IntPtr.Zero
            If Into <> IntPtr.Zero Then
                Dim Record = GetType(Control).Assembly.GetType("System.Windows.Forms.Hwnd")
                Dim Found = Record?.GetMethod("ObjectFromHandle", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)?.Invoke(Nothing, {Into})
                Dim Held = Found?.GetType().GetProperty("ClientWindow", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(Found)
                If Held IsNot Nothing Then Window = CType(Held, IntPtr)
            End If
            Player_.XWindow = CUInt(Window.ToInt64())
        End Sub

    End Class

End Namespace
