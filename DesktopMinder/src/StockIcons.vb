Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

''' <summary>Windows' own pictures of the things every computer has, asked of the
''' shell by number: a removable drive, a disc, a network drive, a folder</summary>
''' <remarks>These answer for the actual machine the program is running on, so a
''' drive looks the way that computer draws it</remarks>
Partial Public NotInheritable Class StockIcons

    Private Const SHGSI_ICON As UInteger = &H100
    Private Const SHGSI_SYSICONINDEX As UInteger = &H4000
    Private Const SHGSI_SMALLICON As UInteger = &H1

    Private Const ILD_TRANSPARENT As Integer = 1
    Private Const SHIL_LARGE As Integer = 0
    Private Const SHIL_SMALL As Integer = 1
    Private Const SHIL_EXTRALARGE As Integer = 2
    Private Const SHIL_JUMBO As Integer = 4

    ''' <summary>
    ''' Stock icon numbers of the shell, passed straight to SHGetStockIconInfo.
    ''' </summary>
    Public Const DriveRemovable As Integer = 7
    Public Const DriveFixed As Integer = 8
    Public Const DriveNetwork As Integer = 9
    Public Const DriveDisc As Integer = 11
    Public Const DriveRam As Integer = 12

    Private Declare Function SHGetStockIconInfo Lib "shell32.dll" Alias "SHGetStockIconInfo" (Which As Integer, Flags As UInteger, ByRef Info As SHSTOCKICONINFO) As Integer
    Private Declare Function SHGetImageList Lib "shell32.dll" Alias "SHGetImageList" (ImageList As Integer, ByRef Id As Guid, ByRef List As IntPtr) As Integer
    Private Declare Function DestroyIcon Lib "user32.dll" Alias "DestroyIcon" (Handle As IntPtr) As Boolean

    ''' <summary>To ask a shell image list for a picture of its own, by number</summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function ImageListIcon(Self As IntPtr, Index As Integer, Flags As Integer, ByRef Made As IntPtr) As Integer

    ''' <summary>
    ''' Unicode so the path is laid out as the 260 wide characters the shell fills in.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHSTOCKICONINFO
        Public cbSize As UInteger
        Public hIcon As IntPtr
        Public iSysImageIndex As Integer
        Public iIcon As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szPath As String
    End Structure

    ''' <summary>All of the lists of windows' pictures come from this one interface</summary>
    Private Shared ReadOnly ImageListId As New Guid("46EB5926-582E-4017-9FDF-E8998DAA0950")

    Private Sub New()
    End Sub

    ''' <summary>The windows' own picture of a drive, by what kind of one it is</summary>
    Public Shared Function ForDrive(Root As String, Side As Integer) As Image
        ' A drive that cannot be read, or a kind not named below, shows as a fixed drive.
        Dim Which As Integer = DriveFixed

        Try
            Select Case (New IO.DriveInfo(Root)).DriveType
                Case IO.DriveType.Removable : Which = DriveRemovable
                Case IO.DriveType.Network : Which = DriveNetwork
                Case IO.DriveType.CDRom : Which = DriveDisc
                Case IO.DriveType.Ram : Which = DriveRam
            End Select
        Catch
        End Try

        Return Picture(Which, Side)
    End Function

    ''' <summary>The windows' own picture of anything that has one, shrunk to the side
    ''' asked for, or nothing when there is no picture to have</summary>
    Public Shared Function Picture(Which As Integer, Side As Integer) As Image
        Dim GotIt As Image = FromList(Which, Side)

        ' The plain stock icon is only asked for when the image list gives nothing.
        If GotIt Is Nothing Then GotIt = Plain(Which, Side)

        If GotIt Is Nothing Then Return Nothing

        ' Pictures are only ever shrunk, never grown, and only the width is checked.
        If GotIt.Width <= Side Then Return GotIt

        Try
            Dim Smaller As New Bitmap(Side, Side)

            Using Draw As Graphics = Graphics.FromImage(Smaller)
                Draw.InterpolationMode = InterpolationMode.HighQualityBicubic
                Draw.DrawImage(GotIt, 0, 0, Side, Side)
            End Using

            ' The big picture goes only once the small copy is drawn; if drawing fails it is given
            ' back as it is.
            GotIt.Dispose()

            Return Smaller
        Catch
            Return GotIt
        End Try
    End Function

    ''' <summary>The picture from the shell's own image list at the size nearest above the side
    ''' asked for, or nothing when the shell has no list to give</summary>
    Private Shared Function FromList(Which As Integer, Side As Integer) As Image
        Try
            Dim Info As New SHSTOCKICONINFO()
            Info.cbSize = CUInt(Marshal.SizeOf(GetType(SHSTOCKICONINFO)))
            If SHGetStockIconInfo(Which, SHGSI_SYSICONINDEX, Info) <> 0 Then Return Nothing
            Dim Size As Integer = If(Side <= 16, SHIL_SMALL, If(Side <= 32, SHIL_LARGE, If(Side <= 48, SHIL_EXTRALARGE, SHIL_JUMBO)))
            Dim List As IntPtr = IntPtr.Zero
            Dim Id As Guid = ImageListId
            If SHGetImageList(Size, Id, List) <> 0 OrElse List = IntPtr.Zero Then Return Nothing
            Try
                ' GetIcon is the eighth method of IImageList, after the three of IUnknown.
                Dim Methods As IntPtr = Marshal.ReadIntPtr(List)
                Dim GetIcon = CType(Marshal.GetDelegateForFunctionPointer(Marshal.ReadIntPtr(Methods, 10 * IntPtr.Size), GetType(ImageListIcon)), ImageListIcon)
                Dim Handle As IntPtr = IntPtr.Zero
                If GetIcon(List, Info.iSysImageIndex, ILD_TRANSPARENT, Handle) <> 0 OrElse Handle = IntPtr.Zero Then Return Nothing
                Try
                    Using One As Icon = Icon.FromHandle(Handle)
                        Return One.ToBitmap()
                    End Using
                Finally
                    DestroyIcon(Handle)
                End Try
            Finally
                Marshal.Release(List)
            End Try
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function Plain(Which As Integer, Side As Integer) As Image
        Try
            Dim Info As New SHSTOCKICONINFO()
            ' The shell refuses the call unless the size is filled in first.
            Info.cbSize = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(GetType(SHSTOCKICONINFO)))

            ' The small icon only at 16 or less; otherwise the large one, shrunk later.
            Dim Flags As UInteger = SHGSI_ICON Or If(Side <= 16, SHGSI_SMALLICON, 0UI)

            If SHGetStockIconInfo(Which, Flags, Info) <> 0 OrElse Info.hIcon = IntPtr.Zero Then Return Nothing

            Try
                Using One As Icon = Icon.FromHandle(Info.hIcon)
                    ' ToBitmap makes a copy, so the handle can go once it returns.
                    Return One.ToBitmap()
                End Using
            Finally
                ' The icon handle belongs to this code, and Icon.FromHandle does not free it.
                DestroyIcon(Info.hIcon)
            End Try
        Catch
            Return Nothing
        End Try
    End Function

End Class
