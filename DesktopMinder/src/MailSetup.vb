Imports System.IO

''' <summary>
''' Setting up mail is the work of Set Up Email, a program of its own beside Desktop
''' Minder: it makes a new mailbox, or changes the settings of the mailbox whose folder it
''' is given. The Home desktop keeps a shortcut to it among its apps.
''' </summary>
Public NotInheritable Class MailSetup

    ''' <summary>The name of the program, and of its shortcut on the Home desktop.</summary>
    Public Const Called As String = "Set Up Email"

    Private Sub New()
    End Sub

    ''' <summary>Where the program is: beside Desktop Minder.</summary>
    Public Shared ReadOnly Property Program As String
        Get
            Return Path.Combine(AppContext.BaseDirectory, Called & ".exe")
        End Get
    End Property

    ''' <summary>
    ''' Gives the Home desktop's folder its Set Up Email shortcut, when the program is there
    ''' and the shortcut is not yet. Returns the shortcut's path, or "" when there is none.
    ''' </summary>
    Public Shared Function Ready(HomeFolder As String) As String
        Try
            If String.IsNullOrWhiteSpace(HomeFolder) OrElse Not Directory.Exists(HomeFolder) Then Return ""
            Dim Link As String = Path.Combine(HomeFolder, Called & ".lnk")
            ' A shortcut already there is left as it is, even when the user changed it.
            If File.Exists(Link) Then Return Link
            If Not File.Exists(Program) Then Return ""
            Dim Shell As New IWshRuntimeLibrary.WshShell
            Dim Made As IWshRuntimeLibrary.WshShortcut = CType(Shell.CreateShortcut(Link), IWshRuntimeLibrary.WshShortcut)
            Made.TargetPath = Program
            Made.WorkingDirectory = Path.GetDirectoryName(Program)
            Made.Save()
            Return Link
        Catch ex As Exception
            ' Not a fault of the start up.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs Set Up Email to make a new mailbox; AfterChange runs, on Owner's thread, once it
    ''' has closed.
    ''' </summary>
    Public Shared Sub NewMailbox(Owner As Control, AfterChange As Action)
        Run("", Owner, AfterChange)
    End Sub

    ''' <summary>
    ''' Runs Set Up Email on the mailbox in Root, to change its settings; AfterChange runs, on
    ''' Owner's thread, once it has closed.
    ''' </summary>
    Public Shared Sub Settings(Root As String, Owner As Control, AfterChange As Action)
        If String.IsNullOrWhiteSpace(Root) Then Return
        Run(Root, Owner, AfterChange)
    End Sub

    Private Shared Sub Run(Root As String, Owner As Control, AfterChange As Action)
        If Not File.Exists(Program) Then
            MessageBox.Show(Owner?.FindForm(), Called & " is not beside Desktop Minder, so mailboxes cannot be set up." & vbCrLf & vbCrLf & Program,
                            Called, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Dim Info As New ProcessStartInfo(Program) With {.WorkingDirectory = Path.GetDirectoryName(Program), .UseShellExecute = False}
            If Root <> "" Then Info.Arguments = """" & Root.TrimEnd(Path.DirectorySeparatorChar) & """"
            Dim Running As Process = Process.Start(Info)
            If Running Is Nothing OrElse AfterChange Is Nothing Then Return
            Running.EnableRaisingEvents = True
            AddHandler Running.Exited,
                Sub()
                    Running.Dispose()
                    ' The change is told on the owner's thread; an owner already gone hears nothing.
                    Try
                        If Owner IsNot Nothing AndAlso Not Owner.IsDisposed AndAlso Owner.IsHandleCreated Then
                            Owner.BeginInvoke(AfterChange)
                        ElseIf Owner Is Nothing Then
                            AfterChange()
                        End If
                    Catch ex As Exception
                    End Try
                End Sub
        Catch ex As Exception
            MessageBox.Show(Owner?.FindForm(), Called & " could not be started: " & ex.Message, Called, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
