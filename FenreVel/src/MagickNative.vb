Imports System.Runtime.InteropServices

''' <summary>
''' ImageMagick's Linux library (Magick.Native-Q8-x64.dll.so) carries its own GLib, fontconfig and
''' cairo. Loaded the way Mono loads a library, after System.Drawing has brought in the system's
''' copies, its own calls land in the system's GLib and the process aborts ("cannot register
''' existing type 'gchar'"). Loaded first with RTLD_DEEPBIND it keeps to its own copies, and Mono's
''' later load of the same file takes up the library already there. On Windows nothing is done.
''' It is also told of the font the program writes marks in, which is a Windows one.
''' </summary>
Public Module MagickNative

    Private Const RTLD_NOW As Integer = 2
    Private Const RTLD_DEEPBIND As Integer = 8
    Private Loaded As Boolean = False

    <DllImport("libdl.so.2")>
    Private Function dlopen(File As String, Flags As Integer) As IntPtr
    End Function

    ''' <summary>Loads ImageMagick's library, once, before anything of ImageMagick is called.</summary>
    Public Sub Ready()
        If Loaded OrElse Environment.OSVersion.Platform <> PlatformID.Unix Then Return
        Loaded = True
        ' Its own fontconfig looks for a configuration where the library was built; the system's serves.
        If Environment.GetEnvironmentVariable("FONTCONFIG_FILE") Is Nothing AndAlso IO.File.Exists("/etc/fonts/fonts.conf") Then
            Environment.SetEnvironmentVariable("FONTCONFIG_FILE", "/etc/fonts/fonts.conf")
        End If
        ' System.Drawing's library comes first, so the system's GLib stays ahead of ImageMagick's
        ' for every library but ImageMagick itself.
        Using New Bitmap(1, 1) : End Using
        Dim Beside As String = IO.Path.GetDirectoryName(GetType(ImageMagick.MagickImage).Assembly.Location)
        Dim Native As String = IO.Path.Combine(Beside, If(RuntimeInformation.ProcessArchitecture = Architecture.Arm64,
                                                        "Magick.Native-Q8-arm64.dll.so", "Magick.Native-Q8-x64.dll.so"))
        If IO.File.Exists(Native) Then Tried(Sub() dlopen(Native, RTLD_NOW Or RTLD_DEEPBIND))
        ' The marks written on pictures are set in Arial, a Windows font: ImageMagick is told of it
        ' as the font fontconfig gives for that name.
        Try
            Dim Asked As New ProcessStartInfo("fc-match", "-f %{file} Arial") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Dim Arial As String
            Using Match As Process = Process.Start(Asked)
                Arial = Match.StandardOutput.ReadToEnd().Trim()
            End Using
            If Not IO.File.Exists(Arial) Then Return
            Dim Files As ImageMagick.Configuration.ConfigurationFiles = ImageMagick.Configuration.ConfigurationFiles.Default
            Files.Type.Data = "<?xml version=""1.0""?><typemap><include file=""type-ghostscript.xml""/>" &
                "<type name=""Arial"" family=""Arial"" glyphs=""" & Security.SecurityElement.Escape(Arial) & """/></typemap>"
            ImageMagick.MagickNET.Initialize(Files, IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "Desktop Minder ImageMagick")).FullName)
        Catch ex As Exception
        End Try
    End Sub

End Module
