''' <summary>The audio operations, as the chain's variant of the common <see
''' cref="SoundOps"/>: each works a project — its rig and the sources beneath it —
''' and returns the project it becomes.</summary>
Public NotInheritable Class AudioOps

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Hands the script to SoundOps with the layer index, defaulting to the first layer.
    ''' </summary>
    Public Shared Function Within(Project As AudioProject, From_ As Long, To_ As Long, Optional Layer As Integer = 0) As (Long, Long)

        Return SoundOps.Within(Project.Script, From_, To_, Layer)
    End Function

    ''' <summary>
    ''' WithScript returns this same project instance when SoundOps hands back the very same script
    ''' object.
    ''' </summary>
    Public Shared Function Delete(Project As AudioProject, From_ As Long, To_ As Long, Optional Layer As Integer = 0) As AudioProject

        Return Project.WithScript(SoundOps.Delete(Project.Script, From_, To_, Layer))
    End Function

    Public Shared Function Silence(Project As AudioProject, From_ As Long, To_ As Long, Optional Layer As Integer = 0) As AudioProject

        Return Project.WithScript(SoundOps.Silence(Project.Script, From_, To_, Layer))
    End Function

    ''' <summary>
    ''' Yields the clips of the range rather than a project, ready to pass to Insert.
    ''' </summary>
    Public Shared Function Copy(Project As AudioProject, From_ As Long, To_ As Long, Optional Layer As Integer = 0) As List(Of AudioClip)

        Return SoundOps.Copy(Project.Script, From_, To_, Layer)
    End Function

    Public Shared Function Insert(Project As AudioProject, At As Long, Fragment As IEnumerable(Of AudioClip), Optional Layer As Integer = 0) As AudioProject

        Return Project.WithScript(SoundOps.Insert(Project.Script, At, Fragment, Layer))
    End Function

    Public Shared Function Amplify(Project As AudioProject, From_ As Long, To_ As Long, Factor As Double, Optional Layer As Integer = 0) As AudioProject

        Return Project.WithScript(SoundOps.Amplify(Project.Script, From_, To_, Factor, Layer))
    End Function

    Public Shared Function Fade(Project As AudioProject, From_ As Long, To_ As Long, FadeIn As Boolean, Optional Layer As Integer = 0) As AudioProject

        Return Project.WithScript(SoundOps.Fade(Project.Script, From_, To_, FadeIn, Layer))
    End Function

    ''' <summary>
    ''' SoundOps fills Least and Most through ByRef, and its Boolean result is passed on unchanged.
    ''' </summary>
    Public Shared Function TrimRange(Project As AudioProject, Layer As Integer, AtEnd As Boolean, Edge As Long,
                                     ByRef Least As Long, ByRef Most As Long) As Boolean

        Return SoundOps.TrimRange(Project.Script, Layer, AtEnd, Edge, Least, Most)
    End Function

    Public Shared Function Trimmed(Project As AudioProject, Layer As Integer, AtEnd As Boolean, Edge As Long,
                                   NewEdge As Long, ByRef Why As String) As AudioProject

        ' A Nothing script from SoundOps yields a Nothing project, with Why left as SoundOps set
        ' it.
        Dim Made As VideoProject = SoundOps.Trimmed(Project.Script, Layer, AtEnd, Edge, NewEdge, Why)

        Return If(Made Is Nothing, Nothing, Project.WithScript(Made))
    End Function
End Class
