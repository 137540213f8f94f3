' Captures either the whole virtual desktop or the foreground window's frame clipped to it, copies
' the picture to the clipboard and saves it as a PNG in a Screenshots folder under My Pictures.
' Take does the work: it asks FrontWindow for the window's bounds through the Windows API, and
' asks Unused for a file name that does not clash. Take returns the saved path, or an empty string
' if any step outside the clipboard copy throws.
Imports System.Runtime.InteropServices


Public NotInheritable Class Screenshots


    ''' <summary>
    ''' Asks DwmGetWindowAttribute for the window's visible frame, which leaves out the invisible
    ''' resize borders that GetWindowRect counts.
    ''' </summary>
    Private Const DWMWA_EXTENDED_FRAME_BOUNDS As Integer = 9


    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <DllImport("user32.dll")>
    Private Shared Function GetForegroundWindow() As IntPtr : End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef Box As RECT) As Boolean : End Function

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmGetWindowAttribute(hWnd As IntPtr, Attribute As Integer, ByRef Box As RECT, Size As Integer) As Integer : End Function


    Private Sub New() : End Sub


    Public Shared ReadOnly Property Folder As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), "Screenshots")
        End Get
    End Property


    Public Shared Function Take(WindowInFront As Boolean) As String
        Try
            Dim Box As Rectangle = SystemInformation.VirtualScreen
            If WindowInFront Then
                Dim InFront As Rectangle = FrontWindow()
                ' Clipping keeps the copy on real screen pixels, so a window at left -50 and width
                ' 400 on a desktop starting at 0 becomes left 0 and width 350. An empty result,
                ' from an off-screen window or from FrontWindow failing, leaves the whole desktop
                ' in Box.
                InFront.Intersect(Box)
                If InFront.Width > 0 AndAlso InFront.Height > 0 Then Box = InFront
            End If
            Using Shot As New Bitmap(Box.Width, Box.Height, Imaging.PixelFormat.Format32bppArgb)
                Using Graph As Graphics = Graphics.FromImage(Shot)
                    ' CopyFromScreen reads screen coordinates, and the virtual screen can start
                    ' left of or above zero on multi-monitor setups, so the source is Box.Location
                    ' and not the origin.
                    Graph.CopyFromScreen(Box.Location, Point.Empty, Box.Size)
                End Using
                Try
                    ' The clipboard gets a copy of its own: under Mono it keeps the picture it is
                    ' given, to hand out when asked, and Shot is disposed below.
                    Clipboard.SetImage(New Bitmap(Shot))
                Catch ex As Exception
                End Try
                IO.Directory.CreateDirectory(Folder)
                ' The time stamp goes down to the second, so two shots in the same second would
                ' share a name; Unused numbers the second one.
                Dim Saved As String = Unused(IO.Path.Combine(Folder, "Screenshot " & Date.Now.ToString("yyyy-MM-dd HH-mm-ss") & ".png"))
                Shot.Save(Saved, Imaging.ImageFormat.Png)
                Return Saved
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function


    Private Shared Function FrontWindow() As Rectangle
        Try
            Dim Hwnd As IntPtr = GetForegroundWindow()
            If Hwnd = IntPtr.Zero Then Return Rectangle.Empty
            Dim Box As New RECT
            ' A nonzero result means DWM could not answer, so GetWindowRect is tried instead.
            If DwmGetWindowAttribute(Hwnd, DWMWA_EXTENDED_FRAME_BOUNDS, Box, Marshal.SizeOf(Of RECT)) <> 0 Then
                If Not GetWindowRect(Hwnd, Box) Then Return Rectangle.Empty
            End If
            Return Rectangle.FromLTRB(Box.Left, Box.Top, Box.Right, Box.Bottom)
        Catch ex As Exception
            Return Rectangle.Empty
        End Try
    End Function


    Private Shared Function Unused(Wanted As String) As String
        If Not IO.File.Exists(Wanted) Then Return Wanted
        Dim Base As String = IO.Path.Combine(IO.Path.GetDirectoryName(Wanted), IO.Path.GetFileNameWithoutExtension(Wanted))
        ' Tries "Name (2).png" through "Name (99).png"; if all are taken, the first name comes
        ' back and the save replaces that file.
        For Number As Integer = 2 To 99
            Dim Try_ As String = Base & " (" & Number & ").png"
            If Not IO.File.Exists(Try_) Then Return Try_
        Next
        Return Wanted
    End Function

End Class
