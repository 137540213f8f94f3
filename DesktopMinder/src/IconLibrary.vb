Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text
Imports FenreVel

' The shared folder of icons. The user's own icons live here -
'
'   <OneDrive>\Apps\Norbenia\Icons\
'
' or, where there is no OneDrive, under the local application data
' folder. The program's own icons ship in a folder that sits with the
' build.

Public NotInheritable Class IconLibrary

    Public Const Suffix As String = ".ico"

    ' Icons can be of different sizes, though most of them are squares.
    ' The 'magic' sizes that Windows looks for to find the right icon
    '
    Private Shared ReadOnly Ladder() As Integer = {16, 24, 32, 48, 64, 128, 256}

    ''' <summary>
    ''' Everything here is Shared, so the class is never made.
    ''' </summary>
    Private Sub New()
    End Sub

    ' THE FOLDERS -

    ' The icons that come with the program - they ship beside it.
    '
    Public Shared ReadOnly Property Shipped As String
        Get
            ' Any failure gives "", which Same refuses, so then nothing counts as Shipped.
            Try
                Return IO.Path.Combine(Application.StartupPath, "Resources", "Icons")
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ' The folder that is the user's own. This is a folder called Icons,
    ' in a folder called Norbenia, in your cloud. It might be moved, and
    ' then this property is set to follow it.
    '
    Public Shared Property Mine As String = IO.Path.Combine(Norbenia(), "Icons")

    ' The Apps\Norbenia folder in the user's home for the program.
    '
    Public Shared Function Norbenia() As String
        Return IO.Path.Combine(Home(), "Apps", "Norbenia")
    End Function

    ' The user's OneDrive, if there is one - and if not, a folder of the
    ' program's own in the local application data.
    '
    Private Shared Function Home() As String

        For Each Variable As String In {"OneDrive", "OneDriveConsumer", "OneDriveCommercial"}
            Try
                Dim Folder As String = Environment.GetEnvironmentVariable(Variable)
                ' A variable that names a folder that is no longer there is skipped, and the
                ' next one or the local folder is used.
                If Not String.IsNullOrWhiteSpace(Folder) AndAlso IO.Directory.Exists(Folder) Then Return Folder
            Catch ex As Exception
            End Try
        Next
        ' This is reached only when no OneDrive variable names an existing folder. Mine then
        ' lies under LocalApplicationData\Norbenia\Desktop Minder\Apps\Norbenia\Icons.
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder")

    End Function

    ' Returns the user's icon folder, made if it is not there yet - or
    ' nothing if it could not be.
    '
    Public Shared Function Ready() As String

        Try
            Dim Folder As String = Mine
            ' CreateDirectory makes any missing parents too, so Apps\Norbenia comes into being on
            ' first use.
            If Not IO.Directory.Exists(Folder) Then IO.Directory.CreateDirectory(Folder)
            Return Folder
        Catch ex As Exception
            ' Failure gives "" rather than Nothing, and callers test for it with = "".
            Return ""
        End Try

    End Function

    ' FINDING A NAME FOR IT -

    ' Returns the full path of the icon called Called - the user's icons
    ' are looked at first, and then the Shipped ones. If neither has it
    ' then Nothing will be returned.
    '
    Public Shared Function Named(ByVal Called As String) As String

        ' A blank name gives "" at once. A name that neither folder holds gives Nothing from
        ' FirstOrDefault.
        If String.IsNullOrWhiteSpace(Called) Then Return ""
        Return (From One As String In All()
                Where String.Equals(IO.Path.GetFileNameWithoutExtension(One),
                                    Called, StringComparison.OrdinalIgnoreCase)).
               FirstOrDefault()

    End Function

    ' Returns if the icon at FullPath is in one of the library's folders -
    ' the user's Icons folder or the Shipped one beside the program.
    '
    Public Shared Function Holds(ByVal FullPath As String) As Boolean

        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return False
            Dim Containing As String = IO.Path.GetDirectoryName(FullPath)
            If String.IsNullOrWhiteSpace(Containing) Then Return False
            Return Same(Containing, Mine) OrElse Same(Containing, Shipped)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ' Returns if this came with the program - if there is one.
    '
    Public Shared Function IsShipped(ByVal FullPath As String) As Boolean
        Try
            Return Same(IO.Path.GetDirectoryName(FullPath), Shipped)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function Same(ByVal One As String, ByVal Other As String) As Boolean

        If String.IsNullOrWhiteSpace(One) OrElse String.IsNullOrWhiteSpace(Other) Then Return False
        Try
            ' Both sides are made full and lose a trailing separator, so "C:\X\Icons\" and
            ' "C:\X\Icons" count as the same. Case is ignored.
            Return String.Equals(IO.Path.GetFullPath(One).TrimEnd(IO.Path.DirectorySeparatorChar),
                                 IO.Path.GetFullPath(Other).TrimEnd(IO.Path.DirectorySeparatorChar),
                                 StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ' ENUMERATION -

    ' Every icon file path held, mine first and then the Shipped ones, sorted
    ' by name - and if a file with the same name is in both places then the 
    ' valid icon will be the one in the user's folder (ie they changed it).
    '
    Public Shared Function All() As List(Of String)

        All = New List(Of String)

        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Folder As String In {Mine, Shipped}
            For Each Path As String In In_(Folder)
                Dim Called As String = IO.Path.GetFileNameWithoutExtension(Path)
                ' Seen is keyed on the bare name with case ignored, and Mine is walked first.
                ' So "Star.ico" in the user's folder hides "star.ico" in Shipped, and the
                ' user's copy wins.
                If Seen.Add(Called) Then All.Add(Path)
            Next
        Next

    End Function

    Private Shared Function In_(ByVal Folder As String) As List(Of String)

        Try
            ' A folder that is not there, such as Mine before Ready has made it, gives an
            ' empty list rather than an error.
            If String.IsNullOrWhiteSpace(Folder) OrElse Not IO.Directory.Exists(Folder) Then Return New List(Of String)
            ' Files are sorted by name with case ignored in the user's culture, and All keeps
            ' that order within each folder.
            Return IO.Directory.EnumerateFiles(Folder, "*.ico").
                   OrderBy(Function(F As String) IO.Path.GetFileNameWithoutExtension(F),
                           StringComparer.CurrentCultureIgnoreCase).ToList()
        Catch ex As Exception
            Return New List(Of String)
        End Try

    End Function

    ' BRINGING AN ICON IN -

    ' Copies the picture at SourcePath into the Icons folder, under a name
    ' it finds that is free - Called if it is given, and the name of the
    ' picture if it is not, with a number on the end if that is taken. If
    ' the picture already is an .ico it simply goes over - every other kind
    ' of picture goes through the cascade, so that windows will have a good
    ' set of sizes to choose betwixt.
    ' If it worked then the path of the icon is returned, and if it did not
    ' then it is nothing, and Trouble is told what went wrong.
    '
    Public Shared Function Bring(ByVal SourcePath As String, Optional ByVal Called As String = "") As String

        Dim Trouble As String = ""
        Return Bring(SourcePath, Called, Trouble)

    End Function

    Public Shared Function Bring(ByVal SourcePath As String, ByVal Called As String, ByRef Trouble As String) As String

        Trouble = ""
        Try
            If String.IsNullOrWhiteSpace(SourcePath) Then
                Trouble = "nothing was named" : Return ""
            End If
            If Not IO.File.Exists(SourcePath) Then
                Trouble = "there is no file at " & SourcePath : Return ""
            End If

            Dim Folder As String = Ready()
            If Folder = "" Then
                Trouble = "your icon folder could not be opened or made" : Return ""
            End If

            ' Name -

            If String.IsNullOrWhiteSpace(Called) Then Called = IO.Path.GetFileNameWithoutExtension(SourcePath)

            ' Cleaned never returns an empty name, because it falls back to "Icon", so Free
            ' always has a stem to work with.
            Dim Name As String = Free(Folder, Cleaned(Called))
            If Name = "" Then
                Trouble = "no free name could be found for it in " & Folder : Return ""
            End If

            ' An icon file goes over untouched -

            If IO.Path.GetExtension(SourcePath).Equals(Suffix, StringComparison.OrdinalIgnoreCase) Then
                ' Free has just picked a name with no file at it. With overwrite False, a file
                ' that appears there meanwhile makes Copy throw, and that comes back through
                ' Trouble rather than being written over.
                IO.File.Copy(SourcePath, Name, False)
                Return Name
            End If

            ' Any other picture becomes one - it is such a small thing that
            ' it is done now, and not later.
            '
            If Drew(SourcePath, Name) Then Return Name

            ' This is reached only when Drew returned False, and Drew has already removed any
            ' partly written file.
            Trouble = "it could not be read as a picture" : Return ""

        Catch ex As Exception
            Trouble = ex.Message : Return ""
        End Try

    End Function

    ' Put a new name on an icon file. Returns the new path, or nothing if
    ' the rename brought it to a stop - and what said the old path is told
    ' the new one, so that it does not lose an icon over the changing of it.
    '
    Public Shared Function Rename(ByVal FullPath As String, ByVal Called As String,
                                  ByRef Trouble As String,
                                  Optional ByVal Also As IEnumerable(Of String) = Nothing,
                                  Optional ByVal Missed As List(Of String) = Nothing) As String

        Trouble = ""
        Try
            If String.IsNullOrWhiteSpace(FullPath) OrElse Not IO.File.Exists(FullPath) Then
                Trouble = "it is not there any more" : Return ""
            End If
            ' Only files in the user's own folder pass; anything outside both folders fails
            ' Holds.
            If IsShipped(FullPath) OrElse Not Holds(FullPath) Then
                Trouble = "it came with Desktop Minder, and keeps its name" : Return ""
            End If

            Dim Name As String = If(Called, "").Trim()
            ' A typed ".ico" is taken off, so the file does not end up as "Name.ico.ico".
            If Name.EndsWith(Suffix, StringComparison.OrdinalIgnoreCase) Then Name = Name.Substring(0, Name.Length - Suffix.Length)
            Name = Name.Trim().TrimEnd("."c).Trim()
            If Name = "" Then
                Trouble = "an icon needs a name" : Return ""
            End If
            ' This is tested after trimming. A bad character is refused here, not cleaned out
            ' as Bring does.
            If Name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
                Trouble = "a name cannot have any of these in it:  \ / : * ? "" < > |" : Return ""
            End If

            Dim New_Path As String = IO.Path.Combine(IO.Path.GetDirectoryName(FullPath), Name & Suffix)
            ' An exactly equal path means nothing changes, so it is returned without touching
            ' the file or telling Dressing.
            If String.Equals(New_Path, FullPath, StringComparison.Ordinal) Then Return FullPath
            ' A change of case alone names the same file on a case-insensitive disk, so
            ' File.Exists would find the old file itself. Such a rename is let through to the
            ' Move.
            If Not String.Equals(New_Path, FullPath, StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists(New_Path) Then
                Trouble = "there is already an icon called " & Name : Return ""
            End If

            IO.File.Move(FullPath, New_Path)
            ' This runs only after the Move has worked, so whatever held the old path is told
            ' only of a rename that really happened.
            Dressing.Follow(FullPath, New_Path, Also, Missed)
            Return New_Path

        Catch ex As Exception
            Trouble = ex.Message : Return ""
        End Try

    End Function

    ' Delete an icon for good. Returns if it worked - but the Shipped icons
    ' do not come apart from the program.
    '
    Public Shared Function Drop(ByVal FullPath As String) As Boolean

        Try
            ' Only the user's icons can go. A path outside both folders fails Holds, and a
            ' Shipped one fails IsShipped.
            If Not Holds(FullPath) OrElse IsShipped(FullPath) Then Return False
            ' A read-only file cannot be deleted, so its attributes are cleared first.
            IO.File.SetAttributes(FullPath, FileAttributes.Normal)
            IO.File.Delete(FullPath)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ' DRAWN -

    ' Writes Target as an icon, out of the picture that is at SourcePath -
    ' a magic square for each usual size, drawn with the image by itself.
    '
    Private Shared Function Drew(ByVal SourcePath As String, ByVal Target As String) As Boolean

        Dim Squares As New List(Of Bitmap)

        Dim Read As Image = Nothing
        Try
            Read = Document_Image.Decoded(SourcePath)
            If Read Is Nothing Then Return False

            ' One square is made for each Ladder size, so every drawn icon holds seven images,
            ' from 16 up to 256.
            For Each Edge As Integer In Ladder
                Squares.Add(Squared(Read, Edge))
            Next

            Using Book As New IconStreamWriter(Target)
                For Each Square As Bitmap In Squares : Book.Add(Square) : Next
                Book.Write()
            End Using
            Return True

        Catch ex As Exception
            ' A half-written file would hold the free name and show up in All, so it is
            ' removed. A failing delete is swallowed so that False still comes back.
            Try
                If File.Exists(Target) Then File.Delete(Target)
            Catch ex_ As Exception
            End Try
            Return False
        Finally
            ' This is in Finally so the decoded picture and every square made so far are freed
            ' whether the write worked or not.
            Read?.Dispose()
            For Each Square As Bitmap In Squares : Square.Dispose() : Next
        End Try

    End Function

    ' Draws Read inside a Edge square by edge square canvas, it is fitted
    ' by aspect ratio in the middle and the rest is left transparent.
    '
    Private Shared Function Squared(ByVal Read As Image, ByVal Edge As Integer) As Bitmap

        Squared = New Bitmap(Edge, Edge, Imaging.PixelFormat.Format32bppArgb)
        Using Draw As Graphics = Graphics.FromImage(Squared)
            Draw.Clear(Color.Transparent)
            Draw.InterpolationMode = InterpolationMode.HighQualityBicubic
            Draw.PixelOffsetMode = PixelOffsetMode.HighQuality
            Draw.SmoothingMode = SmoothingMode.HighQuality

            ' The smaller ratio fits the whole picture inside the square. A 300 by 150 picture
            ' into 48 gives a scale of 0.16, so it is drawn 48 by 24 at (0, 12).
            Dim Scale As Double = Math.Min(Edge / CType(Read.Width, Double),
                                           Edge / CType(Read.Height, Double))
            ' Math.Max keeps a very thin picture at least one pixel across, so a 1000 by 2
            ' strip at 16 is still drawn.
            Dim Width As Integer = Math.Max(1, CInt(Read.Width * Scale))
            Dim Height As Integer = Math.Max(1, CInt(Read.Height * Scale))
            ' Integer halving centres it; an odd leftover puts the extra pixel at the bottom
            ' or right.
            Draw.DrawImage(Read, New Rectangle((Edge - Width) \ 2,
                                               (Edge - Height) \ 2, Width, Height))
        End Using

    End Function

    ' A NAME FOR IT -

    ' Called, but with anything taken out of it that cannot be in a file name
    ' - tidily, for no other reason than that an icon name with a stray ":"
    ' in it is a name that you have to leave the Explorer to type.
    '
    Public Shared Function Cleaned(ByVal Called As String) As String

        Dim Tidy As New StringBuilder()
        For Each One As Char In If(Called, "")
            If Array.IndexOf(Path.GetInvalidFileNameChars(), One) < 0 Then Tidy.Append(One)
        Next

        ' Spaces and dots are trimmed at both ends, because Windows does not keep a trailing
        ' dot or space in a file name.
        Cleaned = Tidy.ToString.Trim().Trim("."c).Trim
        If Cleaned = "" Then Cleaned = "Icon"

    End Function

    ' The first free icon file path in Folder called Called - that of Called
    ' itself if there is not one there, or one with a number on the end of
    ' it if there is.
    '
    Private Shared Function Free(ByVal Folder As String, ByVal Called As String) As String

        Try
            Dim Name As String = IO.Path.Combine(Folder, Called & Suffix)
            If Not IO.File.Exists(Name) Then Return Name
            ' Taken names are tried as "Name (2).ico" up to "Name (999).ico". If all of those
            ' are taken, the "" makes Bring give up.
            For Number As Integer = 2 To 999
                Dim Numbered As String = IO.Path.Combine(Folder, Called & " (" & Number.ToString() & ").ico")
                If Not IO.File.Exists(Numbered) Then Return Numbered
            Next
            Return ""
        Catch ex As Exception
            Return ""
        End Try

    End Function

End Class
