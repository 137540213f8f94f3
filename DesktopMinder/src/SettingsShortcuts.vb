''' <summary>
''' A folder of shortcuts to the Windows Settings pages, one subfolder per section, each
''' folder and shortcut given a gear icon with the page's glyph. The folder is built on
''' first use and rebuilt when its version marker differs.
''' </summary>
Public NotInheritable Class SettingsShortcuts

    ''' <summary>
    ''' Only shared members exist, so no instance is made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The version written to the marker; a different one makes the folder be rebuilt.</summary>
    Private Const Version = "5"

    ''' <summary>The hidden marker file inside the folder that holds the version.</summary>
    Private Const Marker = "Catalogue.txt"

    ''' <summary>The icon file placed in each section folder.</summary>
    Private Const FolderIcon = "Folder.ico"

    ''' <summary>The gear picture saved into the folder.</summary>
    Private Const GearPicture = "Gear.png"

    ''' <summary>The ink of the glyph on a page's icon.</summary>
    Private Shared ReadOnly Ink As Color = Color.FromArgb(0, 103, 192)

    ''' <summary>The fill of the gear.</summary>
    Private Shared ReadOnly GearBlue As Color = Color.FromArgb(190, 218, 245)

    ''' <summary>The outline of the gear.</summary>
    Private Shared ReadOnly GearEdge As Color = Color.FromArgb(140, 182, 228)

    ''' <summary>The sections of Windows Settings, each a folder with its own icon.</summary>
    Public Shared ReadOnly Categories As Category() = {
        New Category("System", &HE770),
        New Category("Bluetooth & devices", &HE772),
        New Category("Network & internet", &HE774),
        New Category("Personalization", &HE771),
        New Category("Apps", &HE71D),
        New Category("Accounts", &HE77B),
        New Category("Time & language", &HE121),
        New Category("Gaming", &HE7FC),
        New Category("Accessibility", &HE776),
        New Category("Privacy & security", &HE72E),
        New Category("Windows Update", &HE895)
    }

    ''' <summary>The Settings pages a shortcut is written for, with their section, title, ms-settings name and glyph.</summary>
    Public Shared ReadOnly Pages As Page() = {
        New Page("", "Windows Settings", "", &HE713),
        New Page("System", "Display", "display", &HE7F4),
        New Page("System", "Sound", "sound", &HE767),
        New Page("System", "Notifications", "notifications", &HEA8F),
        New Page("System", "Focus", "quiethours", &HE708),
        New Page("System", "Power & battery", "powersleep", &HE83F),
        New Page("System", "Storage", "storagesense", &HEDA2),
        New Page("System", "Multitasking", "multitasking", &HE7C4),
        New Page("System", "Activation", "activation", &HE930),
        New Page("System", "Troubleshoot", "troubleshoot", &HE90F),
        New Page("System", "Recovery", "recovery", &HEBC4),
        New Page("System", "Projecting to this PC", "project", &HEBC6),
        New Page("System", "Remote Desktop", "remotedesktop", &HE8AF),
        New Page("System", "Clipboard", "clipboard", &HF0E3),
        New Page("System", "About", "about", &HE946),
        New Page("Bluetooth & devices", "Bluetooth", "bluetooth", &HE702),
        New Page("Bluetooth & devices", "Printers & scanners", "printers", &HE749),
        New Page("Bluetooth & devices", "Mouse", "mousetouchpad", &HE962),
        New Page("Bluetooth & devices", "Touchpad", "devices-touchpad", &HEFA5),
        New Page("Bluetooth & devices", "Pen & Windows Ink", "pen", &HEE56),
        New Page("Bluetooth & devices", "Typing", "typing", &HE765),
        New Page("Bluetooth & devices", "AutoPlay", "autoplay", &HE768),
        New Page("Bluetooth & devices", "USB", "usb", &HECF0),
        New Page("Bluetooth & devices", "Cameras", "camera", &HE722),
        New Page("Bluetooth & devices", "Phone Link", "mobile-devices", &HE8EA),
        New Page("Network & internet", "Network status", "network-status", &HE968),
        New Page("Network & internet", "Wi-Fi", "network-wifi", &HE701),
        New Page("Network & internet", "Ethernet", "network-ethernet", &HE839),
        New Page("Network & internet", "VPN", "network-vpn", &HE705),
        New Page("Network & internet", "Mobile hotspot", "network-mobilehotspot", &HE88A),
        New Page("Network & internet", "Airplane mode", "network-airplanemode", &HE709),
        New Page("Network & internet", "Proxy", "network-proxy", &HE774),
        New Page("Personalization", "Background", "personalization-background", &HE8B9),
        New Page("Personalization", "Colors", "personalization-colors", &HE790),
        New Page("Personalization", "Themes", "themes", &HE771),
        New Page("Personalization", "Lock screen", "lockscreen", &HE72E),
        New Page("Personalization", "Text input", "personalization-textinput", &HE8C1),
        New Page("Personalization", "Start", "personalization-start", &HE8FC),
        New Page("Personalization", "Taskbar", "taskbar", &HE90E),
        New Page("Personalization", "Fonts", "fonts", &HE8D2),
        New Page("Apps", "Installed apps", "appsfeatures", &HE71D),
        New Page("Apps", "Default apps", "defaultapps", &HE7AC),
        New Page("Apps", "Optional features", "optionalfeatures", &HE710),
        New Page("Apps", "Startup", "startupapps", &HE7E8),
        New Page("Apps", "Video playback", "videoplayback", &HE714),
        New Page("Accounts", "Your info", "yourinfo", &HE77B),
        New Page("Accounts", "Email & accounts", "emailandaccounts", &HE715),
        New Page("Accounts", "Sign-in options", "signinoptions", &HE8D7),
        New Page("Accounts", "Family", "family-group", &HE716),
        New Page("Accounts", "Other users", "otherusers", &HEE57),
        New Page("Accounts", "Access work or school", "workplace", &HE821),
        New Page("Accounts", "Windows backup", "backup", &HEBC3),
        New Page("Time & language", "Date & time", "dateandtime", &HE823),
        New Page("Time & language", "Language & region", "regionlanguage", &HE775),
        New Page("Time & language", "Speech", "speech", &HE720),
        New Page("Gaming", "Xbox Game Bar", "gaming-gamebar", &HE7FC),
        New Page("Gaming", "Captures", "gaming-gamedvr", &HE714),
        New Page("Gaming", "Game Mode", "gaming-gamemode", &HE768),
        New Page("Accessibility", "Text size", "easeofaccess-display", &HE8E9),
        New Page("Accessibility", "Magnifier", "easeofaccess-magnifier", &HE8A3),
        New Page("Accessibility", "Color filters", "easeofaccess-colorfilter", &HE793),
        New Page("Accessibility", "Contrast themes", "easeofaccess-highcontrast", &HE7A8),
        New Page("Accessibility", "Narrator", "easeofaccess-narrator", &HED1E),
        New Page("Accessibility", "Audio", "easeofaccess-audio", &HE767),
        New Page("Accessibility", "Captions", "easeofaccess-closedcaptioning", &HE7F0),
        New Page("Accessibility", "Keyboard", "easeofaccess-keyboard", &HE765),
        New Page("Accessibility", "Mouse", "easeofaccess-mouse", &HE962),
        New Page("Accessibility", "Mouse pointer and touch", "easeofaccess-mousepointer", &HE8B0),
        New Page("Privacy & security", "Windows Security", "windowsdefender", &HEA18),
        New Page("Privacy & security", "Find my device", "findmydevice", &HECAF),
        New Page("Privacy & security", "For developers", "developers", &HEC7A),
        New Page("Privacy & security", "General", "privacy-general", &HE72E),
        New Page("Privacy & security", "Location", "privacy-location", &HE81D),
        New Page("Privacy & security", "Camera", "privacy-webcam", &HE722),
        New Page("Privacy & security", "Microphone", "privacy-microphone", &HE720),
        New Page("Privacy & security", "Diagnostics & feedback", "privacy-feedback", &HE9D9),
        New Page("Privacy & security", "Activity history", "privacy-activityhistory", &HE81C),
        New Page("Windows Update", "Windows Update", "windowsupdate", &HE895),
        New Page("Windows Update", "Update history", "windowsupdate-history", &HE81C),
        New Page("Windows Update", "Advanced options", "windowsupdate-options", &HE713),
        New Page("Windows Update", "Delivery Optimization", "delivery-optimization", &HE896),
        New Page("Windows Update", "Windows Insider Program", "windowsinsider", &HE7E7)
    }

    ''' <summary>
    ''' The executable and arguments of the classic tool for a Settings page name; a page
    ''' without an entry has no classic counterpart.
    ''' </summary>
    Private Shared ReadOnly Classic As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"sound", {"rundll32.exe", "shell32.dll,Control_RunDLL mmsys.cpl"}},
        {"mousetouchpad", {"rundll32.exe", "shell32.dll,Control_RunDLL main.cpl"}},
        {"dateandtime", {"rundll32.exe", "shell32.dll,Control_RunDLL timedate.cpl"}},
        {"regionlanguage", {"rundll32.exe", "shell32.dll,Control_RunDLL intl.cpl"}},
        {"network-proxy", {"rundll32.exe", "shell32.dll,Control_RunDLL inetcpl.cpl,,4"}},
        {"about", {"rundll32.exe", "shell32.dll,Control_RunDLL sysdm.cpl"}},
        {"remotedesktop", {"SystemPropertiesRemote.exe", ""}},
        {"optionalfeatures", {"OptionalFeatures.exe", ""}},
        {"otherusers", {"netplwiz.exe", ""}},
        {"backup", {"sdclt.exe", ""}}
    }

    ''' <summary>
    ''' Opens the classic tool for an ms-settings address. True when one was started, false
    ''' when the address has no classic counterpart or the start failed.
    ''' </summary>
    Public Shared Function RunClassic(Address As String) As Boolean

        Try
            ' Only ms-settings addresses can have a classic counterpart. Anything else,
            ' including Nothing, returns false before any lookup.
            If Address Is Nothing OrElse Not Address.StartsWith("ms-settings:", StringComparison.OrdinalIgnoreCase) Then Return False

            ' The lookup is case-insensitive, so "ms-settings:Sound" and "ms-settings:sound"
            ' find the same entry.
            Dim Name As String = Address.Substring("ms-settings:".Length).Trim
            If Not Classic.ContainsKey(Name) Then Return False

            Dim Command As String() = Classic(Name)
            ' Entries that are only an executable carry an empty argument string. True means a
            ' start was requested, not that the tool stayed open.
            Process.Start(New ProcessStartInfo(Command(0), Command(1)) With {.UseShellExecute = True})

            Return True

        Catch ex As Exception
            ' Any failure to start counts as having no classic counterpart.
            Return False
        End Try

    End Function

    ''' <summary>Where the settings shortcuts and their section folders are placed, under LocalAppData.</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            ' This only composes the path. Ready and Ensure create the folder.
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder", "Settings")
        End Get
    End Property

    ''' <summary>True when FullPath is the settings-shortcut folder itself or any path in it.</summary>
    Public Shared Function Holds(FullPath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return False
            ' The trailing separator is trimmed so "…\Settings\" and "…\Settings" compare
            ' equal.
            Dim Base As String = IO.Path.GetFullPath(Folder).TrimEnd(IO.Path.DirectorySeparatorChar)
            Dim Path As String = IO.Path.GetFullPath(FullPath).TrimEnd(IO.Path.DirectorySeparatorChar)
            ' The separator is appended before StartsWith so that a sibling such as
            ' "…\Settings2" does not count as inside. GetFullPath throwing on a malformed path
            ' ends in the false below.
            Return Path.Equals(Base, StringComparison.OrdinalIgnoreCase) OrElse Path.StartsWith(Base & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The folder, built on the first call if needed; empty when it does not exist.
    ''' </summary>
    Public Shared Function Ready() As String
        ' Checked is set even when Ensure failed, so a failed build is not retried during this
        ' run.
        If Not Checked Then
            Ensure(Folder)
            Checked = True
        End If

        ' Callers get an empty string, not Nothing, when the folder is absent.
        If Not IO.Directory.Exists(Folder) Then Return ""
        Return Folder
    End Function

    ''' <summary>Whether the folder was already checked during this run.</summary>
    Private Shared Checked As Boolean = False

    ''' <summary>The sizes of the images in each icon.</summary>
    Private Shared ReadOnly Sides As Integer() = {16, 24, 32, 48, 64, 128, 256}

    ''' <summary>
    ''' Rebuilds the folder at Root unless its marker holds the current version; true when
    ''' a build took place.
    ''' </summary>
    Shared Function Ensure(Root As String) As Boolean

        Try
            Dim Marking As String = IO.Path.Combine(Root, Marker)
            ' The marker is trimmed, so a trailing newline still matches. Any other content,
            ' or no marker at all, causes a full rebuild. Change Version whenever Pages,
            ' Categories or the drawing change, or existing folders keep their old contents.
            If IO.File.Exists(Marking) AndAlso IO.File.ReadAllText(Marking).Trim = Version Then Return False

            ' The old folder is wiped first so that pages dropped from the list do not linger.
            ' It must then be recreated, because Wipe removes Root itself.
            Wipe(Root) : IO.Directory.CreateDirectory(Root) : Build(Root)

            ' The marker is written only after Build returns. If a build throws partway, it
            ' leaves no marker, and the next call rebuilds.
            IO.File.WriteAllText(Marking, Version)
            IO.File.SetAttributes(Marking, IO.FileAttributes.Hidden)
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>Deletes the folder at Root and everything in it, clearing attributes first.</summary>
    Shared Sub Wipe(Root As String)

        If Not String.IsNullOrWhiteSpace(Root) AndAlso IO.Directory.Exists(Root) Then
            ' Section folders carry the System attribute and the icons are Hidden. Resetting
            ' everything to Normal keeps a read-only entry from stopping the recursive delete.
            For Each Path As String In IO.Directory.EnumerateFileSystemEntries(Root, "*", IO.SearchOption.AllDirectories)
                Try
                    IO.File.SetAttributes(Path, IO.FileAttributes.Normal)
                Catch ex As Exception
                    ' The delete below still takes it if it can.
                End Try
            Next

            Try
                IO.File.SetAttributes(Root, IO.FileAttributes.Normal)
            Catch ex As Exception
            End Try

            ' A failure here is not caught, so it reaches Ensure, which returns false without
            ' writing a marker.
            IO.Directory.Delete(Root, True)
        End If

    End Sub

    ''' <summary>Writes the gear picture, a folder for each section and a shortcut for each page into Root.</summary>
    Private Shared Sub Build(Root As String)

        Try
            Dim GearAt As String = IO.Path.Combine(Root, GearPicture)
            ' The gear is drawn once at 256 pixels and saved hidden beside the section
            ' folders.
            Using Picture As Bitmap = DrawnGear(256)
                Picture.Save(GearAt, Imaging.ImageFormat.Png)
            End Using

            IO.File.SetAttributes(GearAt, IO.FileAttributes.Hidden)
        Catch ex As Exception
            ' The shortcuts work without the gear picture.
        End Try

        ' The sections are created and dressed before any page is written, so each page's
        ' folder already has its icon.
        For Each Section As Category In Categories
            Dim Into As String = IO.Path.Combine(Root, Cleaned(Section.Title))

            IO.Directory.CreateDirectory(Into)
            Dress(Into, Section.Glyph)
        Next

        For Each Entry As Page In Pages
            ' A page with an empty Category goes straight into Root.
            Dim Into As String = If(Entry.Category = "", Root, IO.Path.Combine(Root, Cleaned(Entry.Category)))

            ' A page whose Category matches no section title still gets a folder here, but
            ' without the gear icon.
            If Not IO.Directory.Exists(Into) Then IO.Directory.CreateDirectory(Into)
            Write(Into, Entry.Title, Entry.Address, Entry.Glyph)
        Next

    End Sub

    ''' <summary>Writes a .url shortcut to Address named after Title into the folder Into, with its own hidden icon; returns the shortcut's path.</summary>
    Shared Function Write(Into As String, Title As String, Address As String, Glyph As Char) As String

        ' Both file names come from the same cleaned title, so "A/B" yields "A-B.url" and
        ' "A-B.ico".
        Dim Named As String = Cleaned(Title)

        ' The icon beside the shortcut, named in it below.
        Dim Wears As String = IO.Path.Combine(Into, Named & ".ico")
        Dim At As String = IO.Path.Combine(Into, Named & ".url")
        ' The icon is written before the shortcut so that the IconFile entry names a file that
        ' exists.
        SaveIcon(Wears, Glyph, True)
        IO.File.SetAttributes(Wears, IO.FileAttributes.Hidden)

        ' Writing over a Hidden file throws, so the attribute is cleared first. SaveIcon does
        ' the same for the icon.
        Unhide(At)
        ' IconIndex 0 selects the first image group, the only one in the .ico written above.
        IO.File.WriteAllText(At, "[InternetShortcut]" & vbCrLf &
                                 "URL=" & Address & vbCrLf &
                                 "IconIndex=0" & vbCrLf)
        ' A failure here is not caught in Build. It aborts the whole build, and Ensure then
        ' returns false without a marker.
        If Not UrlFile.SetValue(At, "IconFile", Wears) Then Throw New IO.IOException("The icon could not be named in " & At)

        Return At

    End Function

    ''' <summary>Gives the folder Into a gear icon with Glyph through its desktop.ini.</summary>
    Private Shared Sub Dress(Into As String, Glyph As Char)

        Try
            Dim At As String = IO.Path.Combine(Into, FolderIcon)
            SaveIcon(At, Glyph, True)

            ' Hidden, so only the folder shows it.
            IO.File.SetAttributes(At, IO.FileAttributes.Hidden)

            Using Ini As New FenreVel.Settings(IO.Path.Combine(Into, "desktop.ini"))
                ' The path is relative to the folder, so the icon still resolves if Root
                ' moves.
                Ini.SetValue(".ShellClassInfo", "IconResource", "Folder.ico,0")
                Ini.Save(False)
            End Using

            ' The System attribute makes Explorer read the desktop.ini.
            With New IO.DirectoryInfo(Into)
                .Attributes = .Attributes Or IO.FileAttributes.System
            End With
        Catch ex As Exception
            ' The folder keeps the plain icon.
        End Try

    End Sub

    ''' <summary>Title with each character not allowed in a file name replaced by a dash, trimmed.</summary>
    Private Shared Function Cleaned(Title As String) As String
        Dim Less As New System.Text.StringBuilder
        For Each Mark As Char In If(Title, "")
            ' A null Title gives an empty name. The replacement is one for one, so the length
            ' is kept until the trim.
            Less.Append(If(IO.Path.GetInvalidFileNameChars.Contains(Mark), "-"c, Mark))
        Next
        ' Only whitespace is trimmed. Two titles that clean to the same name overwrite each
        ' other's shortcut.
        Return Less.ToString.Trim
    End Function

    ''' <summary>Clears the Hidden attribute so the file can be overwritten.</summary>
    Private Shared Sub Unhide(Where As String)
        Try
            If IO.File.Exists(Where) Then IO.File.SetAttributes(Where, IO.FileAttributes.Normal)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Saves a .ico at Where holding Glyph at each size in Sides, drawn on the gear when OnGear.</summary>
    Shared Sub SaveIcon(Where As String, Glyph As Char, Optional OnGear As Boolean = False)

        ' Each size as PNG first, then the icon header, directory and images.
        Dim Made As New List(Of Byte())
        For Each Side As Integer In Sides
            ' Each image is stored as a whole PNG, a form the ICO format accepts. Every size
            ' is drawn afresh rather than scaled from the largest.
            Using Picture As Bitmap = If(OnGear, DrawnOnGear(Glyph, Side), Drawn(Glyph, Side))
                Using Bytes As New IO.MemoryStream
                    Picture.Save(Bytes, Imaging.ImageFormat.Png)
                    Made.Add(Bytes.ToArray)
                End Using
            End Using
        Next

        Unhide(Where)

        Using Out As New IO.BinaryWriter(New IO.FileStream(Where, IO.FileMode.Create, IO.FileAccess.Write))
            ' Reserved 0, type 1 for an icon, then the image count, which must equal the
            ' number of entries written below.
            Out.Write(CUShort(0)) : Out.Write(CUShort(1)) : Out.Write(CUShort(Sides.Length))
            ' The directory follows the 6-byte header with one 16-byte entry per size, so the
            ' first image starts after both. With the 7 sizes in Sides that is 6 + 16 × 7 =
            ' 118 bytes.
            Dim At As Integer = 6 + 16 * Sides.Length
            For Index As Integer = 0 To Sides.Length - 1
                Dim Side As Integer = Sides(Index)
                ' Width and height take one byte each, and 0 stands for 256, so the 256 image
                ' is written as 0. Then come colour count 0, reserved 0, one plane and 32 bits
                ' per pixel.
                Out.Write(CByte(If(Side >= 256, 0, Side))) : Out.Write(CByte(If(Side >= 256, 0, Side))) : Out.Write(CByte(0)) : Out.Write(CByte(0)) : Out.Write(CUShort(1)) : Out.Write(CUShort(32))
                ' Image length and offset are written as 4-byte Integers, which completes the
                ' 16-byte entry. Each offset moves past the image before it, so the images
                ' must be written below in the same order as Sides.
                Out.Write(Made(Index).Length) : Out.Write(At)
                At += Made(Index).Length
            Next
            For Each Graven As Byte() In Made
                Out.Write(Graven)
            Next
        End Using

    End Sub

    ''' <summary>Glyph alone in Ink on a transparent square of Side pixels.</summary>
    Public Shared Function Drawn(Glyph As Char, Side As Integer) As Bitmap

        Dim Picture As New Bitmap(Side, Side, Imaging.PixelFormat.Format32bppArgb)
        Using Graphic As Graphics = Graphics.FromImage(Picture)
            Graphic.Clear(Color.Transparent)
            Graphic.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Graphic.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

            ' At 0.8 of Side, a 32-pixel icon gets a 25.6-pixel glyph. GenericTypographic
            ' drops the usual padding so the glyph centres exactly in the square.
            Using GlyphFont As New Font(GlyphFace, Side * 0.8F, FontStyle.Regular, GraphicsUnit.Pixel),
                Alignment As New StringFormat(StringFormat.GenericTypographic) With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center},
                Pencil As New SolidBrush(Ink)
                Graphic.DrawString(Glyph, GlyphFont, Pencil, New RectangleF(0.0F, 0.0F, Side, Side), Alignment)
            End Using
        End Using

        Return Picture

    End Function

    ''' <summary>An eight-toothed gear filling a transparent square of Side pixels.</summary>
    Public Shared Function DrawnGear(Side As Integer) As Bitmap

        Dim Picture As New Bitmap(Side, Side, Imaging.PixelFormat.Format32bppArgb)
        Using Graphic As Graphics = Graphics.FromImage(Picture)
            Graphic.Clear(Color.Transparent)
            Graphic.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' Edge is the outline width, at least 1 pixel. Tooth leaves that much margin, so
            ' the stroke, centred on the path, stays inside the square. At 256 this gives Edge
            ' 4, Tooth 124 and Valley 99.2. At 16 it gives Edge 1, Tooth 7 and Valley 5.6.
            Dim Center As Single = Side / 2.0F, Edge As Single = Math.Max(1.0F, Side / 64.0F), Tooth As Single = Side / 2.0F - Edge, Valley As Single = Tooth * 0.8F
            Dim [Step] As Double = Math.PI / 4
            Dim Shape As New List(Of PointF)
            For Index As Integer = 0 To 7
                ' The angles step by 45°, and −90° puts the first tooth straight up, since y
                ' grows downwards.
                Dim Th As Double = Index * [Step] - Math.PI / 2
                ' Each tooth adds four points. Its top spans ±0.17 of a step (about ±7.7°),
                ' and its flanks fall to the valley at ±0.28 (about ±12.6°). That makes a
                ' 32-point polygon.
                For Each Part As (Offset As Double, Radius As Single) In {(-0.28, Valley), (-0.17, Tooth), (0.17, Tooth), (0.28, Valley)}
                    Dim A As Double = Th + Part.Offset * [Step]
                    Shape.Add(New PointF(Center + CSng(Math.Cos(A) * Part.Radius), Center + CSng(Math.Sin(A) * Part.Radius)))
                Next
            Next

            Using Route As New Drawing2D.GraphicsPath
                Route.AddPolygon(Shape.ToArray)
                Using Wash As New SolidBrush(GearBlue)
                    Graphic.FillPath(Wash, Route)
                End Using
                Using Mark As New Pen(GearEdge, Edge) With {.LineJoin = Drawing2D.LineJoin.Round}
                    Graphic.DrawPath(Mark, Route)
                End Using
            End Using
        End Using

        Return Picture

    End Function

    ''' <summary>The gear with Glyph drawn in Ink at its centre.</summary>
    Public Shared Function DrawnOnGear(Glyph As Char, Side As Integer) As Bitmap

        ' The gear bitmap is returned to the caller, who owns and disposes it.
        Dim Picture As Bitmap = DrawnGear(Side)
        Using Graphic As Graphics = Graphics.FromImage(Picture)
            Graphic.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Graphic.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

            ' At 0.46 of Side, a 256 icon gets a 117.76-pixel glyph. That fits within the
            ' 198-pixel valley circle, so the teeth stay visible.
            Using GlyphFont As New Font(GlyphFace, Side * 0.46F, FontStyle.Regular, GraphicsUnit.Pixel),
                Alignment As New StringFormat(StringFormat.GenericTypographic) With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center},
                Pencil As New SolidBrush(Ink)
                Graphic.DrawString(Glyph, GlyphFont, Pencil, New RectangleF(0.0F, 0.0F, Side, Side), Alignment)
            End Using
        End Using

        Return Picture

    End Function

    ''' <summary>The icon font the glyphs are drawn with: Segoe Fluent Icons, else Segoe MDL2 Assets, else a generic sans serif.</summary>
    Public Shared Function GlyphFace() As FontFamily

        ' The first family found is kept for the whole run and never disposed.
        If Face_ IsNot Nothing Then Return Face_
        For Each Candidate As String In {"Segoe Fluent Icons", "Segoe MDL2 Assets"}
            Try
                ' The FontFamily constructor throws when the font is not installed, which
                ' moves on to the next candidate.
                Face_ = New FontFamily(Candidate)
                Return Face_
            Catch ex As Exception
            End Try
        Next

        ' The fallback is a general sans-serif face, not an icon font.
        Face_ = FontFamily.GenericSansSerif
        Return Face_

    End Function
    Private Shared Face_ As FontFamily = Nothing

    ''' <summary>A Settings page: its section, title, ms-settings name and glyph.</summary>
    Public NotInheritable Class Page
        Public ReadOnly Category As String
        Public ReadOnly Title As String
        Public ReadOnly Name As String
        Public ReadOnly Glyph As Char
        ''' <summary>
        ''' Code must fit in one UTF-16 unit; ChrW rejects values above &amp;HFFFF.
        ''' </summary>
        Public Sub New(Category As String, Title As String, Name As String, Code As Integer)
            Me.Category = Category : Me.Title = Title : Me.Name = Name : Glyph = ChrW(Code)
        End Sub
        Public ReadOnly Property Address As String
            Get
                ' An empty Name gives just the scheme, as used by the Windows Settings entry.
                Return "ms-settings:" & Name
            End Get
        End Property
    End Class

    ''' <summary>A Settings section: its title and glyph.</summary>
    Public NotInheritable Class Category
        Public ReadOnly Title As String
        Public ReadOnly Glyph As Char
        Public Sub New(Title As String, Code As Integer)
            Me.Title = Title : Glyph = ChrW(Code)
        End Sub
    End Class

End Class
