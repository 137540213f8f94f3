Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging

''' <summary>
''' Writes one .ico file: Add each bitmap, then call Write once. The constructor creates or
''' truncates the file, and this writer owns its FileStream. The Bitmaps still belong to the
''' caller.
''' </summary>
Public Class IconStreamWriter
    Inherits BinaryWriter
    '
    'the size from which PNG data are written to .ico image directories.
    'This is the minimum size allowable under Vista and Windows 7, so
    'there is probably no reason to decrease it.
    Private Const PngThreshold As Integer = 128
    'The size of an image directory entry.
    Private Const DirEntrySize As Integer = 16
    'the size of an .ico file header.
    Private Const HeaderSize As Integer = 6
    '
    Public Images As List(Of Bitmap)
    '
    Public Sub New(aPathname As String)
        'Just hand off to the base constructor.
        MyBase.New(New FileStream(aPathname, FileMode.Create, FileAccess.Write))
        'initialize the list of Images as an empty list
        Me.Images = New List(Of Bitmap)
    End Sub
    '
    Public Sub Add(anImage As Bitmap)
        Me.Images.Add(anImage)
    End Sub
    '
    Public Overloads Sub Write()
        ' Every image is encoded before anything is written, because each directory entry
        ' needs the encoded length and the offset of its data.
        Dim myData As New List(Of Byte())
        '
        'populate the List(Of Byte()) we will use to write
        'the image data, while setting them aside for
        'writing later.
        '
        For Each image In Me.Images
            ' Only the width is tested, so a wide but short image is still stored as PNG.
            If image.Width >= PngThreshold Then
                'encode the images as PNG if and only if they
                'are at least 128 pixels wide.
                myData.Add(Me.EncodeAsPng(image))
            Else
                'encode as BMP otherwise
                myData.Add(Me.EncodeAsDib(image))
            End If
        Next image
        '
        'start constructing the header.
        '
        'the first two bytes are always zero.
        '
        MyBase.Write(CShort(0))
        '
        'the next two bytes are 1 for icons, 2 for cursors.
        '
        MyBase.Write(CShort(1))
        '
        'the next two bytes are the number of images
        '
        MyBase.Write(CShort(Me.Images.Count))
        '
        'now calculate the offset of the data.
        '
        Dim DataOffset As Integer = HeaderSize + (Me.Images.Count * DirEntrySize)
        '
        'write the image directory to the stream
        '
        For image_Index As Integer = 0 To Me.Images.Count - 1
            Dim image As Bitmap = Me.Images(image_Index)
            '
            'write the width of this image (256 is written as zero)
            '
            MyBase.Write(CByte(image.Width Mod 256))
            '
            'write the height of this image
            '
            MyBase.Write(CByte(image.Height Mod 256))
            '
            'write the number of colors we are containing
            'This applies only to images when there are few
            '(i. e. less than 256) colors.  Black and white
            '(two-color) icons, for example.
            '
            'True-color icons such as these write this byte as zero.
            '
            MyBase.Write(CByte(0))
            '
            'write the reserved byte.  This is always zero.
            '
            MyBase.Write(CByte(0))
            '
            'write the number of color planes
            '
            MyBase.Write(CShort(1))
            '
            'write the number of bits per pixel
            '
            'To be clear, in this instance, bits per pixel includes
            'both three color bytes and one alpha byte per pixel.
            '
            MyBase.Write(CShort(32))
            '
            'write the size in bytes of the image data.
            MyBase.Write(myData(image_Index).Length)
            '
            'write the offset of the beginning of the image data from
            'the beginning of the file.  The image data are written in
            'the same order as the directory entries.
            MyBase.Write(DataOffset)
            ' Offsets build up in directory order, so the loop below must write myData in the
            ' same order. With 3 images, the first data block starts at 6 + 3 * 16 = 54.
            DataOffset += myData(image_Index).Length
            '
        Next
        '
        'Finally, write the image data.
        '
        For Each b In myData
            ' Write(Byte()) writes the raw bytes with no length prefix, so the blocks sit back
            ' to back at the offsets computed above.
            MyBase.Write(b)
        Next
        '
        MyBase.Flush()
        '
    End Sub
    '
    Private Function EncodeAsPng(Image As Bitmap) As Byte()
        Using Stream As New MemoryStream()
            ' PNG keeps the alpha channel, so large images keep their transparency without a
            ' mask.
            Image.Save(Stream, ImageFormat.Png)
            Return Stream.ToArray()
        End Using
    End Function
    '
    '
    Private Function EncodeAsDib(Image As Bitmap) As Byte()
        Dim Width As Integer = Image.Width
        Dim Height As Integer = Image.Height
        '
        'width, in bytes, of one scan line of image data
        '
        Dim RowBytes As Integer = Width * 4
        'Size of the image data proper
        Dim DataSize As Integer = RowBytes * Height
        'Mask rows are written after the color data in DWORD
        '(4-byte) multiples per row, one bit per pixel
        Dim MaskLen As Integer = ((Width + 31) \ 32) * 4 * Height
        '
        Using Stream As New MemoryStream()
            '
            'write the Microsoft Windows DIB header.
            '
            Using IconReader As New BinaryWriter(Stream, System.Text.Encoding.UTF8, True)
                ' 40 is the size of BITMAPINFOHEADER, which is written here field by field.
                IconReader.Write(40)
                '
                'width of the icon, in pixels
                '
                IconReader.Write(Width)
                '
                'in an icon, height is written as double because of the
                'icon mask, not because it is really double.
                '
                IconReader.Write(Height * 2)
                '
                'we are only aware of one color plane
                '
                IconReader.Write(CShort(1))
                '
                'we have four bytes of color data: RGB have one byte each
                'and alpha has its own byte.
                '
                IconReader.Write(CShort(32))
                '
                'we do not do any sort of compression here
                '
                IconReader.Write(0)
                '
                'next write the size of the image as DataSize plus MaskLen.
                'The mask (AND) data are stored together with the color
                'data of the icon.  But per-pixel alpha is written, so the
                'mask is left empty.
                '
                IconReader.Write(DataSize + MaskLen)
                '
                'We do not write resolution info with icons.
                'We write zero for both X and Y.
                '
                IconReader.Write(0)
                ' These two zeros are the horizontal and vertical pixels per meter.
                IconReader.Write(0)
                'We have no color map
                IconReader.Write(0)
                'We consider that "All colors are important"
                IconReader.Write(0)
            End Using
            '
            'Now write out the color data and the
            'mask data
            '
            Dim ColorData(DataSize - 1) As Byte
            'Windows icons are written with the image reversed.  The bottom line
            'in the image is written first, then next-to-last, etc. until the top
            'line is written last.  We therefore lock the Bitmap and copy the
            'data bottom line first into ColorData from the beginning.
            Dim Data As BitmapData = Image.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                For Y As Integer = 0 To Height - 1
                    ' Row Height-1-Y of the bitmap becomes row Y here, which stores the DIB
                    ' bottom-up. Only RowBytes are copied from each row, so any stride padding
                    ' is left out. Locking as Format32bppArgb gives 4 bytes per pixel whatever
                    ' the source format is.
                    Marshal.Copy(IntPtr.Add(Data.Scan0, (Height - 1 - Y) * Data.Stride), ColorData, Y * RowBytes, RowBytes)
                Next
            Finally
                ' Unlocking in Finally releases the Bitmap even if a copy fails.
                Image.UnlockBits(Data)
            End Try
            'Write the color data
            Stream.Write(ColorData, 0, ColorData.Length)
            'Write the mask data
            Dim MaskData(MaskLen - 1) As Byte
            ' The mask is MaskLen zero bytes. A 16-pixel-wide row still takes 4 bytes, so a
            ' 16x16 icon has 64 mask bytes after its 1024 color bytes.
            Stream.Write(MaskData, 0, MaskData.Length)
            'We will use the stream as an in-toto data array:
            Return Stream.ToArray()
        End Using
    End Function
    '
End Class
