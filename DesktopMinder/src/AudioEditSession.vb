Imports System.IO
''' <summary>
''' <para>
''' Holds one piece of work being worked on, from when somebody opens
''' it until whoever opened it is done with it.
''' </para>
''' <para>
''' It stays in memory even when the window showing it has closed,
''' and is thrown away the moment it is saved or finished with, which
''' the caller does through <see cref="Dispose()"/>. That way the same piece
''' of work is never opened twice at once, and a window can come back
''' to it as it was left.
''' </para>
''' </summary>
Public Class AudioEditSession
    Implements IDisposable

    ''' <summary>Every change made, saved or not, and what takes part in it.</summary>
    Private ReadOnly Edits_ As Edits(Of AudioProject)

    Public ReadOnly Property History As Edits(Of AudioProject)
        Get
            Return Edits_
        End Get
    End Property

    Public ReadOnly Property Project As AudioProject
        Get
            Return Edits_.Current
        End Get
    End Property

    ''' <summary>
    ''' Where this piece of work is. The recording itself, when it is not
    ''' a project yet, and the project folder once it is.
    ''' </summary>
    Public ReadOnly Property Where As String
        Get
            Return _Where
        End Get
    End Property
    Private _Where As String

    '''<summary>
    ''' The one file it is, while it is still a recording. What it would
    ''' become when first changed.
    '''</summary>
    Public ReadOnly Property IsPlain As Boolean
        Get
            Return _IsPlain
        End Get
    End Property
    Private _IsPlain As Boolean

    ''' <summary>
    ''' Whether it has been changed and not put away. Once it has been
    ''' saved it is not dirty any more, even though there may be more to do.
    ''' </summary>
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return Edits_.IsDirty
        End Get
    End Property

    ''' <summary>How many changes it has been through. Counts saves and undos too.</summary>
    Public ReadOnly Property Revision As Integer
        Get
            Return Edits_.Revision
        End Get
    End Property

    ''' <summary>
    ''' Set when someone on this PC is already at work on this project, so
    ''' there are not two of us. This end of the advisory lock: a project
    ''' looked at while someone is working on it opens without being changed.
    ''' Empty when we are the ones working on it, or when somebody else on
    ''' another PC is, which is not for us to say.
    ''' </summary>
    Public ReadOnly Property ReadOnlyWhy As String
        Get
            Return NewerWhy
        End Get
    End Property
    Private ReadOnly NewerWhy As String

    Public Sub New(Opened As AudioProject, Where As String, Plain As Boolean, Optional Newer As String = "")
        Edits_ = New Edits(Of AudioProject)(Opened, True, Nothing, Nothing)
        ' Trailing separators are trimmed, so a folder passed with or without a final slash gives
        ' the same Where and the same Key; Nothing becomes an empty string.
        _Where = (If(Where, "")).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        _IsPlain = Plain
        ' Nothing becomes an empty string, because every later check only tests this against an
        ' empty string.
        NewerWhy = If(Newer, "")
    End Sub

    ''' <summary>
    ''' Where one source is on disk. Nothing when it cannot be, which is
    ''' when it is not yet chosen, or when this is an unchanged recording.
    ''' </summary>
    Public Function PathOf(One As AudioSource) As String
        If One Is Nothing Then Return ""
        ' While still a recording, only the source with Id "a1" is the recording itself; every
        ' other source has no path yet, so MissingSources counts it as missing.
        If _IsPlain Then Return If(One.Id = "a1", _Where, "")
        Return ProjectFolders.SourcePath(_Where, One.Name)
    End Function

    ''' <summary>
    ''' The sources the file list does not yet have in the project,
    ''' because the file is still arriving. Taken out of Project, they
    ''' would leave the list, so this keeps it knowing them.
    ''' </summary>
    Public Function MissingSources() As List(Of AudioSource)
        Dim AreMissing As New List(Of AudioSource)
        For Each Source As AudioSource In Project.Sources
            Dim OnDisk = PathOf(Source)
            ' A source with no path counts as missing, the same as one whose file is not on disk.
            If OnDisk = "" OrElse Not File.Exists(OnDisk) Then AreMissing.Add(Source)
        Next
        Return AreMissing
    End Function

    ''' <summary>
    ''' Make it a project folder now, if it is a recording. So the window
    ''' can show somewhere to put the files that are arriving, before
    ''' anything is edited. Does nothing when it already is one, or is
    ''' not to be changed.
    ''' </summary>
    Public Function EnsureFolder() As String
        ' Checked in this order, so a disposed session or one open for looking only is never
        ' turned into a folder.
        If Disposed Then Return "There is nothing to do."
        If NewerWhy <> "" Then Return NewerWhy
        If Not _IsPlain Then Return ""
        Return Convert()
    End Function

    ''' <summary>
    ''' All changes go through here. A recording becomes a project the
    ''' first time it is changed through here.
    ''' </summary>
    Public Function Take(Doing As AudioStep) As String
        If Disposed OrElse Doing Is Nothing Then Return "There is nothing to do."
        If NewerWhy <> "" Then Return NewerWhy
        ' The step is tried on the current project before anything else, so a step that fails or
        ' changes nothing never turns a recording into a project folder.
        Dim Made = Doing.Apply(Edits_.Current)
        If Not Made.Succeeded Then Return Made.Why
        ' The same object coming back means the step changed nothing, and it is not recorded as an
        ' edit.
        If Object.ReferenceEquals(Made.Value, Edits_.Current) Then Return "There is nothing selected to do that to."
        If _IsPlain Then
            ' Conversion comes before Add, so the history only ever holds steps taken once the
            ' folder exists; if conversion fails, the step is dropped.
            Dim Why = Convert()
            If Why <> "" Then Return Why
        End If
        ' Changed is raised only once the step is in the history.
        If Not Edits_.Add(Doing) Then Return "That could not be done."
        RaiseEvent Changed()
        Return ""
    End Function

    ''' <summary>
    ''' Make it a project folder, if it is not one already. Only ever
    ''' asked for by someone who is about to give it something to do, so
    ''' true be careful and make it only a plain recording the file the
    ''' user put there.
    ''' </summary>
    Private Function Convert() As String
        RaiseEvent Converting()
        Dim Why As String = ""
        Try
            ' Converts from the project as it was opened, not from Current. Any exception becomes
            ' a message, so Converted is still raised.
            Why = AudioFolder.Convert(_Where, Edits_.Original)
        Catch ex As Exception
            Why = "The recording was not made into a project: " & ex.Message
        End Try
        If Why = "" Then
            ' Where and IsPlain change only on success, and Key follows Where from then on.
            _Where = ProjectFolders.ProjectOf(_Where)
            _IsPlain = False
        End If
        ' Raised whether or not it worked, so every Converting is matched by one Converted.
        RaiseEvent Converted(Why = "")
        Return Why
    End Function

    ''' <summary>Change away the last change, if there is one.</summary>
    Public Function Undo() As Boolean
        If Not Edits_.Undo Then Return False
        RaiseEvent Changed()
        Return True
    End Function

    ''' <summary>Change back an undo, if there is one.</summary>
    Public Function Redo() As Boolean
        If Not Edits_.Redo Then Return False
        RaiseEvent Changed()
        Return True
    End Function

    ''' <summary>
    ''' Rewind to the first ToCount edits. Rewinding to before a save
    ''' means there are now unsaved changes.
    ''' </summary>
    Public Sub Rewind(ToCount As Integer)
        If Not Edits_.Rewind(ToCount) Then Return
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' Put the change at Index away, and not again. This is editing the
    ''' past, and so a change in its own right.
    ''' </summary>
    Public Function TakeOut(Index As Integer) As Boolean
        If Not Edits_.Remove(Index) Then Return False
        RaiseEvent Changed()
        Return True
    End Function

    ''' <summary>
    ''' Save it, if there is something to save, and tell whoevers listening
    ''' when it could not be saved. Returns what went wrong, if anything.
    ''' A recording is never saved that way, it is already what it is.
    ''' </summary>
    Public Function Save() As String
        ' A disposed session, a plain recording, or one with nothing unsaved returns an empty
        ' string, which reads as success though nothing was written.
        If Disposed OrElse _IsPlain OrElse Not Edits_.IsDirty Then Return ""
        If NewerWhy <> "" Then Return NewerWhy
        Dim Why = AudioProjectFile.Write(Edits_.Current, AudioProjectFile.PathFor(_Where))
        If Why <> "" Then
            ' Told is raised only for a failed write, not for the read-only reason above.
            RaiseEvent Told(Why)
            Return Why
        End If
        ' Marked saved only after a successful write, so a failed save leaves it dirty.
        Edits_.Saved()
        Return ""
    End Function

    ''' <summary>
    ''' Whether there is still something being decided about it, and not
    ''' yet whether to keep it.
    ''' </summary>
    Public ReadOnly Property Undecided As Boolean
        Get
            ' A disposed session or a plain recording is never undecided.
            Return Not Disposed AndAlso Not _IsPlain AndAlso Edits_.Undecided
        End Get
    End Property

    ''' <summary>
    ''' Put the newest not decided straight again. So the list does not
    ''' still know, after something has been cut down and decided about.
    ''' </summary>
    Public Sub Keep()
        If Disposed Then Return
        Edits_.Decide()
    End Sub

    ''' <summary>
    ''' Take away everything not decided about yet. Whether to keep
    ''' something didnt lose the rest.
    ''' </summary>
    Public Function GoBack() As Boolean
        If Disposed OrElse Not Edits_.GoBackToAgreed() Then Return False
        RaiseEvent Changed()
        Return True
    End Function

    Public Event Changed()
    Public Event Told(Message As String)
    Public Event Converting()
    Public Event Converted(Worked As Boolean)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Safe to call twice. Afterwards Take, EnsureFolder and Save do nothing.
        If Disposed Then Return
        Disposed = True
        Edits_.Dispose()
    End Sub
    Private Disposed As Boolean = False

    Public ReadOnly Property Key As String
        Get
            ' Follows Where, so Key changes when a recording becomes a project folder.
            Return ProjectFolders.FileFor(_Where)
        End Get
    End Property
End Class
