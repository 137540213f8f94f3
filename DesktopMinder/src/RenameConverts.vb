Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Threading
Imports FenreVel

' <summary>
' Renaming a file's extension to one of another format converts the file into that format:
' a picture is saved into the named picture format, a recording is recorded into the named
' audio format. The original is then sent to the Recycle Bin.
' </summary>

Public NotInheritable Class RenameConverts

    ''' <summary>
    ''' Finished gives Done when the new file exists and Refused when it does not.
    ''' </summary>
    Public Enum Outcome
        NotApplicable
        Done
        Refused
    End Enum

    Private Sub New()
    End Sub

    ' <summary>
    ' Receives the messages a conversion has to give.
    '
    ' When Nothing, the messages appear in a message box.
    ' </summary>

    Public Shared Property Said as Action( Of String ) = Nothing

    ''' <summary>
    ''' When Said is set, messages go to it instead of a modal box on the calling thread.
    ''' </summary>
    Private Shared Sub Say( Words as String )
        If Said IsNot Nothing Then
            Said.Invoke( Words )
        Else
            MessageBox.Show( Words, "Rename", MessageBoxButtons.OK, MessageBoxIcon.Information )
        End If
    End Sub

    ' <summary>
    ' Describes a file kind in words.
    ' </summary>

    Private Shared Function Describe( Kind as FileKind ) As String
        Select Case Kind
            Case FileKind.Picture : Return "A picture"
            Case FileKind.Audio   : Return "A recording"
            ' Any kind other than picture or audio is described as a film.
            Case Else           : Return "A film"
        End Select
    End Function

    ' <summary>
    ' Returns Wanted when the name is not taken, otherwise the first free numbered name beside it.
    ' </summary>

    Private Shared Function Free( Wanted as String ) As String
        ' Folders are checked too, so the new file never takes a folder's name.
        If Not File.Exists( Wanted ) AndAlso Not Directory.Exists( Wanted ) Then
            Return Wanted
        End If

        Dim Folder as String = Path.GetDirectoryName( Wanted )
        Dim Stem   as String = Path.GetFileNameWithoutExtension( Wanted )
        Dim Extension as String = Path.GetExtension( Wanted )
        ' Numbering starts at 2, so "a.png" becomes "a (2).png". The loop stops at 10000.
        Dim Spare  as Integer = 2

        Dim Alternative as String = Path.Combine( Folder, Stem & " (" & Spare & ")" & Extension )
        Do While ( File.Exists( Alternative ) OrElse Directory.Exists( Alternative ) ) AndAlso Spare < 10000
            Spare += 1
            Alternative = Path.Combine( Folder, Stem & " (" & Spare & ")" & Extension )
        Loop
        Return Alternative
    End Function

    ' <summary>
    ' Runs Work off the main thread while the main thread keeps handling its messages, with the
    ' busy state shown meanwhile. Returns Work's result, or False when it fails.
    ' </summary>

    Private Shared Function Waiting( Work as Func( Of Boolean ) ) As Boolean
        ' Disposing Busy ends the busy state even when Work throws.
        Using Busy As New Busy( True )
            Try
                Dim Doing as Task( Of Boolean ) = Task.Run( Work )
                ' Pumping messages keeps the window responsive, and other event handlers can
                ' run during the wait. The 15 ms sleep keeps the loop from spinning a core.
                Do While Not Doing.IsCompleted
                    Application.DoEvents( )
                    Thread.Sleep( 15 )
                Loop
                ' Result rethrows a failure from Work as an exception, and the Catch turns it
                ' into False.
                Return Doing.Result
            Catch ex as Exception
                Return False
            End Try
        End Using
    End Function

    ' <summary>
    ' Completes a conversion from FullPath to Target. When the new file was not made, Complaint is
    ' shown and the rename is refused; otherwise the original is sent to the Recycle Bin, the
    ' move is recorded and Landing is set to Target.
    ' </summary>

    Private Shared Function Finished( FullPath as String, Target as String, Made as Boolean, Complaint as String,
                                      ByRef Landing as String ) As Outcome
        ' Made alone is not trusted. The target file must also exist on disk.
        If Not Made OrElse Not File.Exists( Target ) Then
            Say( Complaint )
            Return Outcome.Refused
        End If

        ' LettingGo is announced before the delete and is paired with Kept when the delete
        ' fails.
        FileChanges.LettingGo( FullPath )
        Try
            FenreVel.ToRecycleBin( FullPath )
        Catch ex as Exception
            FileChanges.Kept( FullPath )
            Say( "The new file was made, but " & Path.GetFileName( FullPath ) & " " &
                 "could not be put in the Recycle Bin:" & vbCrLf & vbCrLf & ex.Message )
        End Try
        ' The move is recorded and Done is returned even when recycling failed, because the
        ' new file exists.
        FileChanges.Relocated( FullPath, Target )
        Landing = Target
        Return Outcome.Done
    End Function

    ' <summary>
    ' Renaming FullPath to NewName, an extension of another format of the same kind of file (a
    ' picture, a recording, a film), converts the file into that format beside it and recycles
    ' the original (see Finished). Any other rename is NotApplicable and goes on as a plain rename.
    ' </summary>

    Public Shared Function Try_( FullPath as String, NewName as String, ByRef Landing as String ) As Outcome
        Dim Before as String = Path.GetExtension( FullPath )
        Dim After  as String = Path.GetExtension( NewName )
        If After = "" OrElse String.Equals( Before, After, StringComparison.OrdinalIgnoreCase ) Then Return Outcome.NotApplicable
        Dim Kind as FileKind = FileKinds.KindOf( FullPath, False )
        If Kind <> FileKinds.KindOf( NewName, False ) Then Return Outcome.NotApplicable
        Dim Target as String = Free( Path.Combine( Path.GetDirectoryName( FullPath ), NewName ) )
        Dim Complaint as String = Describe( Kind ) & " could not be made into " & Path.GetFileName( Target ) & "."

        Select Case Kind
            Case FileKind.Picture
                If PictureConvert.ByExtension( After ) Is Nothing Then Return Outcome.NotApplicable
                Return Finished( FullPath, Target, Waiting( Function() As Boolean
                                                                Return PictureConvert.Convert( FullPath, Target )
                                                            End Function ), Complaint, Landing )
            Case FileKind.Audio
                Dim Into as AudioConvert.Kind = AudioConvert.KindOf( Target )
                If Into Is Nothing Then Return Outcome.NotApplicable
                If Not AudioConvert.Ready Then
                    Say( Describe( Kind ) & " is converted by renaming only where " & AudioConvert.Missing & " is found." )
                    Return Outcome.Refused
                End If
                Dim Made as Boolean = Waiting( Function() As Boolean
                                                   Return AudioConvert.Convert( FullPath, Target, Into, Nothing )
                                               End Function )
                Return Finished( FullPath, Target, Made, Complaint & If( AudioConvert.LastComplaint = "", "", vbCrLf & vbCrLf & AudioConvert.LastComplaint ), Landing )
            Case FileKind.Film
                If Not VideoConvert.Ready Then
                    Say( Describe( Kind ) & " is converted by renaming only where " & VideoConvert.Missing & " is found." )
                    Return Outcome.Refused
                End If
                Return Finished( FullPath, Target, Waiting( Function() As Boolean
                                                                Return Filmed( FullPath, Target )
                                                            End Function ), Complaint, Landing )
        End Select
        Return Outcome.NotApplicable
    End Function

    ' <summary>
    ' Writes the film at FullPath into Target, in the format Target's extension names, with the
    ' converter; True when it ended well.
    ' </summary>

    Private Shared Function Filmed( FullPath as String, Target as String ) As Boolean
        Dim Info as New ProcessStartInfo( VideoConvert.Tool ) With {
            .Arguments = "-y -v error -i " & Net48.Quoted( FullPath ) & " " & Net48.Quoted( Target ),
            .UseShellExecute = False, .CreateNoWindow = True }
        Using Running as Process = Process.Start( Info )
            Running.WaitForExit( )
            Return Running.ExitCode = 0
        End Using
    End Function

End Class
