' Lets the user pick a program and puts a Windows shortcut to it in a folder, and finds which
' programs are running or playing sound. Choose opens a file dialog in the folder last saved in
' the owner's store and saves the new folder after a confirmed pick. Write turns a program path
' into a uniquely named .lnk through the Windows Script Host. ProgramSound takes a fresh Toolhelp
' snapshot of processes for each query, keyed by process id with parent id and lowercased name.
' Named brings input names to that same form so comparisons line up.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices

Friend NotInheritable Class ProgramShortcuts

    ''' <summary>
    ''' Key under which the folder of the last chosen program is saved in the owner's store and read
    ''' back as the dialog's starting folder.
    ''' </summary>
    Private Const LastKey As String = "LastProgramFolder"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the full path of the chosen file, or an empty string when the dialog is cancelled;
    ''' only a confirmed choice updates the remembered folder.
    ''' </summary>
    Public Shared Function Choose(Owner As Windows.Forms.Control) As String
        Using Pick As New Windows.Forms.OpenFileDialog
            Pick.Title = "New Shortcut - App"
            Pick.Filter = "Programs (*.exe)|*.exe|All files (*.*)|*.*"
            Pick.CheckFileExists = True
            ' With link dereferencing off, picking a .lnk file returns the shortcut's own path
            ' rather than its target.
            Pick.DereferenceLinks = False

            Pick.InitialDirectory = StartIn(Owner)

            Dim Parent As Windows.Forms.IWin32Window = Nothing
            ' Finding the owning form is best effort; if it throws, Parent stays Nothing and the
            ' dialog is shown with no owner passed.
            Try
                Parent = Owner?.FindForm()
            Catch ex As Exception
            End Try

            If Pick.ShowDialog(Parent) <> Windows.Forms.DialogResult.OK Then Return ""
            Remember(Owner, IO.Path.GetDirectoryName(Pick.FileName))
            Return Pick.FileName
        End Using
    End Function

    ''' <summary>
    ''' Uses the remembered folder only while it still exists; a missing store, an empty value, a
    ''' deleted folder or any exception all fall back to the Program Files folder.
    ''' </summary>
    Private Shared Function StartIn(Owner As Windows.Forms.Control) As String
        Try
            Dim Store As Desktop_Store = Themes.StoreFor(Owner)
            Dim Last As String = If(Store Is Nothing, "", Store.Value(LastKey))
            If Last <> "" AndAlso IO.Directory.Exists(Last) Then Return Last
        Catch ex As Exception
        End Try
        Return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
    End Function

    ''' <summary>
    ''' Errors while saving are swallowed, so a failed save never stops Choose from returning the
    ''' picked path; in VB a Nothing folder compares equal to "" and is skipped too.
    ''' </summary>
    Private Shared Sub Remember(Owner As Windows.Forms.Control, Folder As String)
        Try
            Dim Store As Desktop_Store = Themes.StoreFor(Owner)
            If Store Is Nothing OrElse Folder = "" Then Return

            Store.Save(New Generic.Dictionary(Of String, String) From {
                {LastKey, Folder}
            }, New Generic.Dictionary(Of String, String))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Compares the extension case-insensitively, so "App.EXE" counts; a Nothing path gives a
    ''' Nothing extension whose Equals call throws, and that exception turns into False.
    ''' </summary>
    Public Shared Function IsProgram(FullPath As String) As Boolean
        Try
            Return IO.Path.GetExtension(FullPath).Equals(".exe", StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the path of the created shortcut, or an empty string when the folder or program is
    ''' missing or any step fails.
    ''' </summary>
    Public Shared Function Write(Folder As String, Program As String) As String
        Try
            If String.IsNullOrEmpty(Folder) OrElse Not IO.Directory.Exists(Folder) Then Return ""
            If Not IO.File.Exists(Program) Then Return ""

            Dim Name As String = NameFor(Program)
            Dim Target As String = IO.Path.Combine(Folder, Name & ".lnk")
            Dim Tries As Integer = 0
            ' Picks the first free name: if "Editor.lnk" exists it tries "Editor-1.lnk",
            ' "Editor-2.lnk" and so on; after 100 tries the loop stops at "Editor-100.lnk" whether
            ' or not that name is taken.
            While IO.File.Exists(Target) AndAlso Tries < 100
                Tries += 1
                Target = IO.Path.Combine(Folder, Name & "-" & Tries & ".lnk")
            End While

            Dim Shell As New IWshRuntimeLibrary.WshShell
            Dim Link As IWshRuntimeLibrary.WshShortcut = CType(Shell.CreateShortcut(Target), IWshRuntimeLibrary.WshShortcut)
            Link.TargetPath = Program
            ' The working directory is the program's own folder, so the program starts as if
            ' launched from there.
            Link.WorkingDirectory = IO.Path.GetDirectoryName(Program)

            Link.Save()
            Return Target
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Prefers the file description from the program's version resource, dropping characters not
    ''' allowed in file names and trailing dots; an empty result or one over 40 characters falls
    ''' back to the file name without extension. For example "Text Editor: Pro." becomes "Text
    ''' Editor Pro".
    ''' </summary>
    Private Shared Function NameFor(Program As String) As String
        Dim Product As String = ""
        Try
            Product = If(Diagnostics.FileVersionInfo.GetVersionInfo(Program).FileDescription, "").Trim
        Catch ex As Exception
        End Try

        Dim Clean As New Text.StringBuilder
        For Each Code As Char In Product
            If Array.IndexOf(IO.Path.GetInvalidFileNameChars, Code) < 0 Then Clean.Append(Code)
        Next

        Dim Result As String = Clean.ToString.Trim.TrimEnd("."c)
        If Result = "" OrElse Result.Length > 40 Then
            Result = IO.Path.GetFileNameWithoutExtension(Program)
        End If

        Return Result
    End Function

End Class

Partial Public NotInheritable Class ProgramSound

    ''' <summary>
    ''' Builds at or above this number report Supported, which gates Making.
    ''' </summary>
    Private Const FirstBuild As Integer = 19041

    ''' <summary>
    ''' Per-process data kept from a snapshot: the parent id and the exe name without extension,
    ''' lowercased.
    ''' </summary>
    Private Structure Entry
        Friend ParentId As Integer
        Friend Name As String
    End Structure

    ''' <summary>
    ''' Managed mirror of the Toolhelp process record; field order and the fixed 260-character name
    ''' must match the native layout for the calls to fill it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure ProcessEntry
        Public Size As UInteger
        Public Usage As UInteger
        Public ProcessId As UInteger
        Public HeapId As UIntPtr
        Public ModuleId As UInteger
        Public Threads As UInteger
        Public ParentId As UInteger
        Public PriorityBase As Integer
        Public Flags As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public ExeFile As String
    End Structure

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CreateToolhelp32Snapshot(Flags As UInteger, ProcessId As UInteger) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function Process32FirstW(Snapshot As IntPtr, ByRef Entry As ProcessEntry) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function Process32NextW(Snapshot As IntPtr, ByRef Entry As ProcessEntry) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(Handle As IntPtr) As Boolean
    End Function

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Supported As Boolean
        Get
            Return Environment.OSVersion.Version.Build >= FirstBuild
        End Get
    End Property

    Private Shared Function Everything() As Generic.Dictionary(Of Integer, Entry)
        Dim Result As New Generic.Dictionary(Of Integer, Entry)

        Dim Snapshot As IntPtr = CreateToolhelp32Snapshot(2UI, 0UI)
        ' A failed snapshot (a zero or -1 handle) yields an empty map, so callers see no processes
        ' rather than an error.
        If Snapshot = IntPtr.Zero OrElse Snapshot = New IntPtr(-1) Then Return Result

        Try
            Dim Item As New ProcessEntry
            ' Size must be set before the first call so the API accepts the record; it is set
            ' again before each following call.
            Item.Size = CUInt(Marshal.SizeOf(Of ProcessEntry)())

            Dim More As Boolean = Process32FirstW(Snapshot, Item)
            Do While More
                ' Indexer assignment rather than Add, so a repeated id overwrites its entry
                ' instead of throwing.
                Result(CInt(Item.ProcessId)) = New Entry With {
                    .ParentId = CInt(Item.ParentId),
                    .Name = IO.Path.GetFileNameWithoutExtension(If(Item.ExeFile, "")).ToLowerInvariant
                }
                Item.Size = CUInt(Marshal.SizeOf(Of ProcessEntry)())
                More = Process32NextW(Snapshot, Item)
            Loop
        Finally
            ' The snapshot handle is closed even if a call or conversion throws partway through
            ' the walk.
            CloseHandle(Snapshot)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Turns " Chrome.EXE " into "chrome", the same form stored in Entry.Name; Nothing becomes an
    ''' empty string.
    ''' </summary>
    Public Shared Function Named(ExeName As String) As String
        Return IO.Path.GetFileNameWithoutExtension(If(ExeName, "").Trim).ToLowerInvariant
    End Function

    Public Shared Function IsRunning(ExeName As String) As Boolean
        Dim Wanted As String = Named(ExeName)
        If Wanted = "" Then Return False

        Return Everything.Values.Any(Function(Item As Entry) Item.Name = Wanted)
    End Function

    ''' <summary>
    ''' The id of the process of that name whose parent is not of that name too, so a program
    ''' that runs as many processes is known by the one at the top; 0 when none runs.
    ''' </summary>
    Friend Shared Function TopProcess(Wanted As String) As Integer
        ' A parent id missing from the snapshot, such as an exited parent, counts as top; if
        ' several top-level processes share the name, the first in dictionary order wins.
        If Wanted = "" Then Return 0
        Dim Processes As Generic.Dictionary(Of Integer, Entry) = Everything()
        For Each Pair As Generic.KeyValuePair(Of Integer, Entry) In Processes
            If Pair.Value.Name <> Wanted Then Continue For
            Dim Parent As Entry = Nothing
            If Processes.TryGetValue(Pair.Value.ParentId, Parent) AndAlso Parent.Name = Wanted Then Continue For
            Return Pair.Key
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Falls back from the top process's file description to its product name, then to the
    ''' normalised name with its first letter capitalised, e.g. "notepad" gives "Notepad"; an empty
    ''' input gives "A program". Reading MainModule can throw, for example when access is denied,
    ''' and the empty Catch then leads to the fallback.
    ''' </summary>
    Public Shared Function Describe(ExeName As String) As String
        Dim Wanted As String = Named(ExeName)

        Dim Product As String = ""
        Try
            Dim Pid As Integer = TopProcess(Wanted)
            If Pid <> 0 Then
                Using P As Process = Process.GetProcessById(Pid)
                    Dim Info As FileVersionInfo = FileVersionInfo.GetVersionInfo(P.MainModule.FileName)
                    Product = If(Info.FileDescription, "").Trim
                    If Product = "" Then Product = If(Info.ProductName, "").Trim
                End Using
            End If
        Catch ex As Exception
        End Try

        If Product <> "" Then Return Product
        If Wanted = "" Then Return "A program"
        Return Char.ToUpperInvariant(Wanted(0)) & Wanted.Substring(1)
    End Function

    ''' <summary>
    ''' Returns the lowercased names of processes holding an audio session on an active playback
    ''' device, skipping the system sounds session, id 0 and this process; unsupported builds get an
    ''' empty list.
    ''' </summary>
    Public Shared Function Making() As Generic.List(Of String)
        Dim Result As New Generic.List(Of String)
        If Not Supported Then Return Result

        ' Listed.Add returns False for a name already seen, so a program with several sessions or
        ' devices appears once, in first-seen order.
        Dim Listed As New Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Self As Integer = Process.GetCurrentProcess().Id

        Try
            Dim Processes As Generic.Dictionary(Of Integer, Entry) = Everything()

            Using Enumerator As New NAudio.CoreAudioApi.MMDeviceEnumerator
                For Each Device As NAudio.CoreAudioApi.MMDevice In Enumerator.EnumerateAudioEndPoints(NAudio.CoreAudioApi.DataFlow.Render, NAudio.CoreAudioApi.DeviceState.Active)
                    ' A failure on one device is swallowed so the remaining devices are still
                    ' scanned, and each device is disposed either way.
                    Try
                        Dim Sessions As NAudio.CoreAudioApi.SessionCollection = Device.AudioSessionManager.Sessions

                        For Index As Integer = 0 To Sessions.Count - 1
                            Using Control As NAudio.CoreAudioApi.AudioSessionControl = Sessions(Index)
                                If Control.IsSystemSoundsSession Then Continue For

                                Dim Pid As Integer = CInt(Control.GetProcessID)
                                If Pid = 0 OrElse Pid = Self Then Continue For

                                Dim Found As Entry = Nothing
                                ' A session whose process id is absent from the snapshot, such as
                                ' one started after it was taken, is skipped.
                                If Processes.TryGetValue(Pid, Found) AndAlso
                                   Found.Name <> "" AndAlso
                                   Listed.Add(Found.Name) Then
                                    Result.Add(Found.Name)
                                End If
                            End Using
                        Next
                    Catch ex As Exception
                    Finally
                        Device.Dispose()
                    End Try
                Next
            End Using
        Catch ex As Exception
        End Try

        Return Result
    End Function

End Class
