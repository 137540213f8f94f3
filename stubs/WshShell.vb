' Stand-in for the Windows Script Host object model (the COM type library IWshRuntimeLibrary,
' ProgID "WScript.Shell"), through which the program reads and writes shortcuts (.lnk files).
' Windows Script Host and COM are not here. It holds only the members the program calls:
' WshShell.CreateShortcut, and a WshShortcut's target, arguments, working folder, description,
' icon location and Save. It reads and writes the shell link file format (MS-SHLLINK) for real:
' the target from the link's LinkInfo (local or network path), its environment block or its
' relative path, and the strings after it; saving writes a link that names its target by
' LinkInfo, as the shell reads it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace IWshRuntimeLibrary

    ''' <summary>The script host's shell: here it only makes shortcuts.</summary>
    <ProgId("WScript.Shell")>
    Public Class WshShell

        ''' <summary>A shortcut at PathLink, read from the file when it is there; nothing is written until Save.</summary>
        Public Function CreateShortcut(PathLink As String) As Object
            If Not String.Equals(Path.GetExtension(If(PathLink, "")), ".lnk", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("A shortcut's name must end in .lnk.", NameOf(PathLink))
            End If
            Dim Made As New WshShortcut(Path.GetFullPath(PathLink))
            If File.Exists(Made.FullName) Then Made.Load()
            Return Made
        End Function
    End Class

    ''' <summary>One shortcut (.lnk file).</summary>
    Public Class WshShortcut
        Private Const HasLinkTargetIDList As Integer = &H1, HasLinkInfo As Integer = &H2, HasName As Integer = &H4,
                      HasRelativePath As Integer = &H8, HasWorkingDir As Integer = &H10, HasArguments As Integer = &H20,
                      HasIconLocation As Integer = &H40, IsUnicode As Integer = &H80
        Private Const EnvironmentBlock As Integer = &HA0000001
        Private Shared ReadOnly LinkClass As Byte() = New Guid("00021401-0000-0000-C000-000000000046").ToByteArray()

        Private ShowCommand As Integer = 1
        Private HotKey As Short

        Public Sub New(FullName As String)
            Me.FullName = FullName
        End Sub

        Public ReadOnly Property FullName As String
        Public Property TargetPath As String = ""
        Public Property Arguments As String = ""
        Public Property WorkingDirectory As String = ""
        Public Property Description As String = ""
        Public Property RelativePath As String = ""

        ''' <summary>"file,index": the file the icon is taken from and the icon's index in it.</summary>
        Public Property IconLocation As String = ",0"

        Public Property WindowStyle As Integer
            Get
                Return ShowCommand
            End Get
            Set(Value As Integer)
                ShowCommand = Value
            End Set
        End Property

        ''' <summary>Reads the link file.</summary>
        Friend Sub Load()
            Dim Bytes As Byte() = File.ReadAllBytes(FullName)
            If Bytes.Length < &H4C OrElse BitConverter.ToInt32(Bytes, 0) <> &H4C Then Throw New InvalidDataException(FullName & " is not a shortcut.")
            Dim Flags As Integer = BitConverter.ToInt32(Bytes, &H14)
            Dim IconIndex As Integer = BitConverter.ToInt32(Bytes, &H38)
            ShowCommand = BitConverter.ToInt32(Bytes, &H3C)
            HotKey = BitConverter.ToInt16(Bytes, &H40)
            Dim At As Integer = &H4C
            If (Flags And HasLinkTargetIDList) <> 0 Then At += 2 + BitConverter.ToUInt16(Bytes, At)
            Dim Target As String = ""
            If (Flags And HasLinkInfo) <> 0 Then
                Target = FromLinkInfo(Bytes, At)
                At += BitConverter.ToInt32(Bytes, At)
            End If
            Dim Unicode As Boolean = (Flags And IsUnicode) <> 0
            Dim Icon As String = ""
            If (Flags And HasName) <> 0 Then Description = Chars(Bytes, At, Unicode)
            If (Flags And HasRelativePath) <> 0 Then RelativePath = Chars(Bytes, At, Unicode)
            If (Flags And HasWorkingDir) <> 0 Then WorkingDirectory = Chars(Bytes, At, Unicode)
            If (Flags And HasArguments) <> 0 Then Arguments = Chars(Bytes, At, Unicode)
            If (Flags And HasIconLocation) <> 0 Then Icon = Chars(Bytes, At, Unicode)
            ' The extra data blocks: an environment block names a target with variables in it.
            While Target = "" AndAlso At + 8 <= Bytes.Length
                Dim Size As Integer = BitConverter.ToInt32(Bytes, At)
                If Size < 8 OrElse At + Size > Bytes.Length Then Exit While
                If BitConverter.ToInt32(Bytes, At + 4) = EnvironmentBlock AndAlso Size >= &H314 Then
                    Target = Environment.ExpandEnvironmentVariables(Encoding.Unicode.GetString(Bytes, At + 268, 520).Split(ChrW(0))(0))
                End If
                At += Size
            End While
            If Target = "" AndAlso RelativePath <> "" Then Target = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(FullName), RelativePath))
            TargetPath = Target
            IconLocation = Icon & "," & IconIndex
        End Sub

        ''' <summary>The path a LinkInfo structure names: its local base path, or its share, each with the common suffix.</summary>
        Private Shared Function FromLinkInfo(Bytes As Byte(), At As Integer) As String
            Dim HeaderSize As Integer = BitConverter.ToInt32(Bytes, At + 4)
            Dim InfoFlags As Integer = BitConverter.ToInt32(Bytes, At + 8)
            Dim Suffix As String
            Dim Base As String = ""
            If HeaderSize >= &H24 Then
                Suffix = Zeroed(Bytes, At + BitConverter.ToInt32(Bytes, At + &H20), True)
                If (InfoFlags And 1) <> 0 Then Base = Zeroed(Bytes, At + BitConverter.ToInt32(Bytes, At + &H1C), True)
            Else
                Suffix = Zeroed(Bytes, At + BitConverter.ToInt32(Bytes, At + &H18), False)
                If (InfoFlags And 1) <> 0 Then Base = Zeroed(Bytes, At + BitConverter.ToInt32(Bytes, At + &H10), False)
            End If
            If Base = "" AndAlso (InfoFlags And 2) <> 0 Then
                Dim Network As Integer = At + BitConverter.ToInt32(Bytes, At + &H14)
                Base = Zeroed(Bytes, Network + BitConverter.ToInt32(Bytes, Network + 8), False)
                If Suffix <> "" AndAlso Not Base.EndsWith("\") Then Base &= "\"
            End If
            Return Base & Suffix
        End Function

        Private Shared Function Zeroed(Bytes As Byte(), At As Integer, Unicode As Boolean) As String
            Dim Ends As Integer = At
            If Unicode Then
                While Ends + 1 < Bytes.Length AndAlso (Bytes(Ends) <> 0 OrElse Bytes(Ends + 1) <> 0) : Ends += 2 : End While
                Return Encoding.Unicode.GetString(Bytes, At, Ends - At)
            End If
            While Ends < Bytes.Length AndAlso Bytes(Ends) <> 0 : Ends += 1 : End While
            Return Encoding.Default.GetString(Bytes, At, Ends - At)
        End Function

        Private Shared Function Chars(Bytes As Byte(), ByRef At As Integer, Unicode As Boolean) As String
            Dim Count As Integer = BitConverter.ToUInt16(Bytes, At)
            At += 2
            Dim Length As Integer = If(Unicode, Count * 2, Count)
            Dim Text As String = If(Unicode, Encoding.Unicode.GetString(Bytes, At, Length), Encoding.Default.GetString(Bytes, At, Length))
            At += Length
            Return Text
        End Function

        ''' <summary>Writes the shortcut to its file.</summary>
        Public Sub Save()
            Dim Icon As String = If(IconLocation, "")
            Dim Comma As Integer = Icon.LastIndexOf(","c)
            Dim IconIndex As Integer = 0
            If Comma >= 0 Then
                Integer.TryParse(Icon.Substring(Comma + 1).Trim(), IconIndex)
                Icon = Icon.Substring(0, Comma)
            End If
            Dim Target As String = If(TargetPath, "")
            Dim Flags As Integer = IsUnicode
            If Target <> "" Then Flags = Flags Or HasLinkInfo
            If Description <> "" Then Flags = Flags Or HasName
            If RelativePath <> "" Then Flags = Flags Or HasRelativePath
            If WorkingDirectory <> "" Then Flags = Flags Or HasWorkingDir
            If Arguments <> "" Then Flags = Flags Or HasArguments
            If Icon <> "" Then Flags = Flags Or HasIconLocation

            Using Written As New MemoryStream(), W As New BinaryWriter(Written)
                W.Write(&H4C) : W.Write(LinkClass) : W.Write(Flags)
                Dim Found As FileSystemInfo = Nothing
                If Target <> "" Then Found = If(Directory.Exists(Target), CType(New DirectoryInfo(Target), FileSystemInfo), New FileInfo(Target))
                Dim There As Boolean = Found IsNot Nothing AndAlso Found.Exists
                W.Write(If(There, CInt(Found.Attributes), 0))
                For Each Stamp In {If(There, Found.CreationTimeUtc, Date.MinValue), If(There, Found.LastAccessTimeUtc, Date.MinValue), If(There, Found.LastWriteTimeUtc, Date.MinValue)}
                    W.Write(If(Stamp = Date.MinValue, 0L, Stamp.ToFileTimeUtc()))
                Next
                W.Write(If(There AndAlso TypeOf Found Is FileInfo, CInt(Math.Min(CType(Found, FileInfo).Length, Integer.MaxValue)), 0))
                W.Write(IconIndex) : W.Write(ShowCommand) : W.Write(HotKey) : W.Write(New Byte(9) {})
                If Target <> "" Then WriteLinkInfo(W, Target)
                For Each Said In {Description, RelativePath, WorkingDirectory, Arguments, Icon}
                    If Said = "" Then Continue For
                    W.Write(CUShort(Said.Length)) : W.Write(Encoding.Unicode.GetBytes(Said))
                Next
                W.Write(0) ' the end of the extra data
                W.Flush()
                File.WriteAllBytes(FullName, Written.ToArray())
            End Using
        End Sub

        ''' <summary>A LinkInfo naming Target by a local base path (ANSI and Unicode), with an empty volume id.</summary>
        Private Shared Sub WriteLinkInfo(W As BinaryWriter, Target As String)
            Dim Ansi As Byte() = Encoding.Default.GetBytes(Target & ChrW(0))
            Dim Wide As Byte() = Encoding.Unicode.GetBytes(Target & ChrW(0))
            Const HeaderSize As Integer = &H24, VolumeSize As Integer = &H11
            Dim BaseAt As Integer = HeaderSize + VolumeSize
            Dim SuffixAt As Integer = BaseAt + Ansi.Length
            Dim WideAt As Integer = SuffixAt + 1
            Dim WideSuffixAt As Integer = WideAt + Wide.Length
            Dim Size As Integer = WideSuffixAt + 2
            W.Write(Size) : W.Write(HeaderSize) : W.Write(1)
            W.Write(HeaderSize) : W.Write(BaseAt) : W.Write(0) : W.Write(SuffixAt) : W.Write(WideAt) : W.Write(WideSuffixAt)
            ' The volume id: its size, a fixed drive, no serial number, the label at offset 16 (empty).
            W.Write(VolumeSize) : W.Write(3) : W.Write(0) : W.Write(&H10) : W.Write(CByte(0))
            W.Write(Ansi) : W.Write(CByte(0)) : W.Write(Wide) : W.Write(CShort(0))
        End Sub
    End Class

End Namespace
