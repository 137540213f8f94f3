Imports System.IO

''' <summary>
''' Finds and starts the PowerToys Image Resizer. All members are shared.
''' </summary>
Public NotInheritable Class ImageResizer

    Private Const Exe As String = "PowerToys.ImageResizer.exe"

    'What we call it on the screen when Minder can't currently find it.
    Public Const Missing As String = "PowerToys, with Image Resizer"

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Tool As String
        Get
            ' The tool is looked for afresh on each read: under Program Files, then local app
            ' data, then Program Files (x86). In each, the WinUI3Apps folder is tried before the
            ' package folder itself.
            For Each Pack In {Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "PowerToys"),
                              Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PowerToys"),
                              Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "PowerToys")}
                For Each Folder In {Path.Combine(Pack, "WinUI3Apps"), Pack}
                    Try
                        Dim Full As String = Path.Combine(Folder, Exe)
                        ' The exe alone does not count; a .dll of the same name must sit beside
                        ' it. Folders that throw are skipped.
                        ' In full, as a process is started from it: under Mono, Program Files is
                        ' "" and the path found is one in the working folder.
                        If File.Exists(Full) AndAlso File.Exists(Path.ChangeExtension(Full, ".dll")) Then Return Path.GetFullPath(Full)
                    Catch Ex As Exception
                    End Try
                Next
            Next
            ' An empty string means not found. Ready and Resize test for it.
            Return ""
        End Get
    End Property

    Public Shared ReadOnly Property Ready As Boolean
        Get
            Return Tool <> ""
        End Get
    End Property

    'The command line for a set of pictures: each path in quotes, so a space in a
    'path stays part of it.
    Public Shared Function Arguments(Paths As IEnumerable(Of String)) As String
        ' Null gives an empty string, and blank paths are left out. For example, a list of one
        ' spaced path and one blank gives just the spaced path in quotes.
        Return String.Join(" ", (If(Paths, Array.Empty(Of String)())).
            Where(Function(P) Not String.IsNullOrWhiteSpace(P)).
            Select(Function(P) """" & P & """"))
    End Function

    Public Shared Function Resize(Paths As IEnumerable(Of String), Owner As Control,
                                  AfterChange As Action) As Boolean
        Dim Tool As String = ImageResizer.Tool
        Dim Args As String = Arguments(Paths)
        ' Nothing starts without the tool or without at least one usable path.
        If Tool = "" OrElse Args = "" Then Return False

        Try
            Dim Run As New Process()
            Run.StartInfo = New ProcessStartInfo(Tool, Args) With {
                                                    .UseShellExecute = False,
                                                    .WorkingDirectory = Path.GetDirectoryName(Tool)}
            ' Without this, Exited is never raised.
            Run.EnableRaisingEvents = True
            ' With no SynchronizingObject set, Exited may arrive off the UI thread. AfterChange
            ' goes to the owner's thread when it has a live handle; otherwise it runs here.
            AddHandler Run.Exited, Sub()
                                       Try
                                           If AfterChange Is Nothing Then Return
                                           If Owner IsNot Nothing AndAlso
                                           Owner.IsHandleCreated AndAlso Not Owner.IsDisposed Then
                                               Owner.BeginInvoke(AfterChange)
                                           Else
                                               AfterChange()
                                           End If
                                       Catch Ex As Exception
                                       End Try
                                       Run.Dispose()
                                   End Sub
            ' True means started, not finished. AfterChange follows when the resizer closes.
            Return Run.Start()
        Catch Ex As Exception
            Return False
        End Try
    End Function

End Class
