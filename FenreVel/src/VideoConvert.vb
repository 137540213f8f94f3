Option Strict On

''' <summary>
''' Where the converter ffmpeg (and its prober ffprobe beside it) is found, for all that renders,
''' converts, measures or probes films and recordings. The look is taken once and kept until
''' Forget.
''' </summary>
Public NotInheritable Class VideoConvert

    ''' <summary>
    ''' All members are Shared, and no instance is made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Given "ffmpeg.exe" or "ffprobe.exe", this returns a path to try first. A failure or a
    ''' missing file falls through to the usual search.
    ''' </summary>
    Public Shared Property Preferred As Func(Of String, String)

    Private Shared Looked As Boolean
    Private Shared _Tool As String = ""
    Private Shared _Prober As String = ""
    Private Shared ReadOnly Gate As New Object

    ''' <summary>Path of the converter (ffmpeg.exe), else "".</summary>
    Public Shared ReadOnly Property Tool As String
        Get
            Look()
            Return _Tool
        End Get
    End Property

    ''' <summary>Path of the prober (ffprobe.exe), else "".</summary>
    Public Shared ReadOnly Property Prober As String
        Get
            Look()
            Return _Prober
        End Get
    End Property

    ''' <summary>True when the converter is found.</summary>
    Public Shared ReadOnly Property Ready As Boolean
        Get
            Return Tool <> ""
        End Get
    End Property

    ''' <summary>What is not found yet, for a "Needs ..." note; "" when Ready.</summary>
    Public Shared ReadOnly Property Missing As String
        Get
            Return If(Ready, "", "ffmpeg (ffmpeg.exe)")
        End Get
    End Property

    ''' <summary>Forgets the last look: the next use finds the converter again.</summary>
    Public Shared Sub Forget()
        SyncLock Gate
            Looked = False
        End SyncLock
    End Sub

    Private Shared Sub Look()
        SyncLock Gate
            If Looked Then Return
            Looked = True
            _Tool = Find("ffmpeg.exe")
            _Prober = Find("ffprobe.exe")
        End SyncLock
    End Sub

    Private Shared Function Find(FileName As String) As String
        Try
            Dim Chooser = Preferred
            If Chooser IsNot Nothing Then
                Dim p = Chooser(FileName)
                If Not String.IsNullOrEmpty(p) AndAlso IO.File.Exists(p) Then Return p
            End If
        Catch : End Try
        Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim Folders As New List(Of String) From {
            IO.Path.Combine(local, "Norbenia", "ffmpeg", "bin"), IO.Path.Combine(local, "Norbenia", "ffmpeg")}
        ' Appending "" turns an unset PATH into "".
        Folders.AddRange((Environment.GetEnvironmentVariable("PATH") & "").Split(IO.Path.PathSeparator))
        For Each Folder In Folders
            If Folder.Trim() = "" Then Continue For
            Try
                Dim Candidate = ProgramIn(Folder.Trim(), FileName)
                If Candidate <> "" Then Return Candidate
            Catch : End Try
        Next
        Return ""
    End Function

End Class
