Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder

''' <summary>
''' A window holding one Document_Host, the view a desktop opens its documents in, over a
''' folder of its own: documents are opened, edited and closed through it as on a desktop.
''' </summary>
Public NotInheritable Class DocumentBench
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "c1-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Host As New Document_Host With {.Dock = DockStyle.Fill}
    Private ReadOnly Window As New Form With {.Width = 900, .Height = 700}

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Window.Controls.Add(Host)
        Window.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>A file of the bench's folder, written with the text given (when given).</summary>
    Public Function Made(Name As String, Optional Text As String = Nothing) As String
        Dim FullPath = Path.Combine(Folder, Name)
        If Text IsNot Nothing Then File.WriteAllText(FullPath, Text)
        Return FullPath
    End Function

    ''' <summary>Waits for the task, the window's messages going on meanwhile.</summary>
    Public Shared Function Awaited(Of T)(Work As Task(Of T)) As T
        Awaited(CType(Work, Task))
        Return Work.Result
    End Function

    Public Shared Sub Awaited(Work As Task)
        Dim Until = DateTime.Now.AddSeconds(20)
        Do Until Work.IsCompleted OrElse DateTime.Now > Until
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Work.Wait(0)
    End Sub

    ''' <summary>Opens the file in the host as a double-click on its item does; the document shown.</summary>
    Public Function Open(FullPath As String) As Document_Base
        If Not Awaited(Host.OpenDocument(New FileItem(FullPath))) Then Return Nothing
        Application.DoEvents()
        Return Host.CurrentDocument
    End Function

    ''' <summary>Closes the document shown, as its close x does.</summary>
    Public Sub Close()
        Awaited(Host.Dismiss())
        Application.DoEvents()
    End Sub

    ''' <summary>The first control of the kind inside the window.</summary>
    Public Function Part(Of C As Control)(Optional Within As Control = Nothing) As C
        For Each One As Control In If(Within, Window).Controls
            If TypeOf One Is C Then Return CType(One, C)
            Dim Deeper = Part(Of C)(One)
            If Deeper IsNot Nothing Then Return Deeper
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Left As Form In Application.OpenForms.OfType(Of FindDialog).ToList()
            Left.Dispose()
        Next
        Window.Dispose()
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub

End Class
