Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>Reads one of a file's flags and sets one to a value, leaving the rest
''' alone, and learns which files Windows marked "downloaded from the internet",
''' without putting a dialog on either: the caller asks and says what was wanted,
''' this does it all or names the one thing in the way, so the same call serves
''' one file or a whole selection.
'''
''' The blocked flag lives outside the file: Windows keeps it as a separate
''' stream, a ":Zone.Identifier" beside it, and that stream is read and removed
''' here directly. Every other attribute goes through the runtime.</summary>
Public NotInheritable Class Handling
    Private Sub New()
    End Sub

    Private Const Zone As String = ":Zone.Identifier"
    ''' <summary>
    ''' GetFileAttributesW returns this when the name can not be found, so any other value means the
    ''' stream is there.
    ''' </summary>
    Private Const InvalidAttributes As UInteger = &HFFFFFFFFUI

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> Private Shared Function DeleteFileW(FileName As String) As Boolean
        ' Deleting a stream is deleting the name it is held under: a file name with
        ' the stream's name on the end names that stream of the file.
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> Private Shared Function GetFileAttributesW(FileName As String) As UInteger
        ' Names the same stream, to say whether it is there.
    End Function

    ''' <summary>Whether a set of files all agree, read in order across the whole
    ''' set; Nothing when two that answer differ.</summary>
    Public Shared Function Agreed(Paths As System.Collections.Generic.IEnumerable(Of String),
                                  Ask As Func(Of String, Boolean?)) As Boolean?
        '    On across the whole set. A question that does not answer names none,
        '    and so leaves what the others agree on. But a question that does
        '    answer differs from one that did the moment it names another, so the
        '    set is neither
        Dim Verdict As Boolean? = Nothing
        Dim Answered As Boolean = False
        For Each Path As String In Paths
            Dim Has As Boolean? = Ask(Path)
            If Has.HasValue = False Then Continue For
            If Answered = False Then
                Verdict = Has
                Answered = True
            ElseIf Verdict.Value <> Has.Value Then
                Return Nothing
            End If
        Next

        ' Answers True, Nothing, True give True, and True then False gives Nothing. An empty set,
        ' or one where none answer, also gives Nothing, the same as a disagreement.
        Return Verdict
    End Function

    ''' <summary>Whether a file carries the "downloaded from the internet" stream.
    ''' False when the path is empty, is no file, or can not be read.</summary>
    Public Shared Function IsBlocked(FullPath As String) As Boolean
        Try
            ' Exists is False for a folder, so a folder is never reported blocked even if it
            ' carries the stream.
            Return String.IsNullOrEmpty(FullPath) = False AndAlso
                IO.File.Exists(FullPath) AndAlso
                GetFileAttributesW(FullPath & Zone) <> InvalidAttributes
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Whether one flag of one file is set. Nothing, when the attributes
    ''' can not be read.</summary>
    Public Shared Function IsSet(FullPath As String, Which As IO.FileAttributes) As Boolean?
        Try
            ' This compares with Which, not with zero, so when several flags are asked together
            ' all must be set. Asking ReadOnly Or Hidden of a file that is only ReadOnly gives
            ' False.
            Return (File.GetAttributes(FullPath) And Which) = Which
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Sets one flag of a file on or off, leaving the others alone. With no
    ''' flag left the file is made Normal. Complains and returns False when it can
    ''' not be done.</summary>
    Public Shared Function SetFlag(FullPath As String, Which As IO.FileAttributes, Wanted As Boolean) As Boolean
        Try
            Dim Current As IO.FileAttributes = File.GetAttributes(FullPath)
            Dim Changed As IO.FileAttributes = If(Wanted, Current Or Which, Current And Not Which)
            ' Normal is only valid on its own. Clearing ReadOnly from a file with no other flag
            ' leaves 0, which is written as Normal.
            If Changed = Nothing Then Changed = IO.FileAttributes.Normal
            File.SetAttributes(FullPath, Changed)
            Return True
        Catch ex As UnauthorizedAccessException
            Complain("Windows would not let this be changed on " & Name(FullPath) & "." & vbCrLf & vbCrLf &
                     "It may need administrator rights.")
        Catch ex As Exception
            Complain("Could not change " & Name(FullPath) & ":" & vbCrLf & vbCrLf & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>Removes the "downloaded from the internet" stream from a file. True
    ''' when it is gone or was never there; otherwise complains and returns False.</summary>
    Public Shared Function Unblock(FullPath As String) As Boolean
        Try
            ' A missing file, or one with no stream, counts as already unblocked and needs no
            ' delete.
            If IsBlocked(FullPath) = False Then Return True
            If DeleteFileW(FullPath & Zone) Then Return True
            ' GetLastWin32Error keeps the error of the last P/Invoke marked SetLastError, so no
            ' such call may run between the delete and this read.
            Complain("Could not unblock " & Name(FullPath) &
                     " (error " & Marshal.GetLastWin32Error.ToString & ").")
        Catch ex As Exception
            Complain("Could not unblock " & Name(FullPath) & ":" & vbCrLf & vbCrLf & ex.Message)
        End Try
        Return False
    End Function

    Private Shared Function Name(FullPath As String) As String
        Try
            ' The trailing separator is trimmed first so a folder path still gives its own name:
            ' "C:\Docs\" gives "Docs", not an empty string.
            Return IO.Path.GetFileName(FullPath.TrimEnd(IO.Path.DirectorySeparatorChar))
        Catch
            Return FullPath
        End Try
    End Function

    Private Shared Sub Complain(Why As String)
        FenreVel.SuperMessages.MsgBox(Why, "Properties", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
End Class

''' <summary>The answer to whether one drag aimed at a folder can land there: the
''' effect allowed, why not when it is not, and a question to put once when
''' something is in the way.</summary>
Public NotInheritable Class Landing
    Public ReadOnly Effect As DragDropEffects
    ''' <summary>Why it is not allowed.</summary>
    Public ReadOnly WhyNot As String
    ''' <summary>What is asked over.</summary>
    Public ReadOnly Question As String

    Private Sub New(NewEffect As DragDropEffects, NewWhyNot As String, NewQuestion As String)
        Effect = NewEffect
        WhyNot = NewWhyNot
        Question = NewQuestion
    End Sub

    Public ReadOnly Property Allowed As Boolean
        Get
            ' Nothing here is DragDropEffects.None, so a Landing made by Yes with None also reads
            ' as not allowed.
            Return Effect <> Nothing
        End Get
    End Property

    ''' <summary>A drop that is not allowed, and why.</summary>
    Public Shared Function No(Why As String) As Landing
        ' WhyNot and Question are never Nothing, because a missing text is stored as "".
        Return New Landing(Nothing, If(Why, ""), "")
    End Function

    ''' <summary>A drop that is allowed with the given effect, and what to ask
    ''' first, if anything.</summary>
    Public Shared Function Yes(Effect As DragDropEffects, Optional Question As String = "") As Landing
        Return New Landing(Effect, "", If(Question, ""))
    End Function
End Class
