''' <summary>
''' Sets up a movie folder with one subfolder per genre icon. Plant lists the .ico files in
''' SourceFolder, makes the target folder and passes each icon to PlantOne. PlantOne makes a
''' subfolder named after the icon and puts a hidden copy of the icon in it called Cover.ico.
''' SourceFolder uses the override kept in Pointed, and otherwise the Movie Genres folder under the
''' application's Resources. Each icon that fails is logged by Noted and skipped.
''' </summary>
Public NotInheritable Class MovieGenres
    Public Shared Function StandardFolder() As String
        Return IO.Path.Combine(DesktopDefinition.HomeFolder(), "Movies")
    End Function

    Public Const IconsName = "Movie Genres"
    Public Const CoverName = "Cover.ico"
    Public Shared Property SourceFolder() As String
        Get
            If Pointed <> "" Then
                SourceFolder = Pointed
            Else
                SourceFolder = IO.Path.Combine(Application.StartupPath, "Resources", IconsName)
            End If
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as an empty string, so assigning Nothing brings back the default
            ' folder in the getter.
            Pointed = If(Value, "")
        End Set
    End Property
    Private Shared Pointed As String = ""
    ''' <summary>
    ''' Returns how many icons gave a new folder or a new cover. It is 0 when Folder is blank, the
    ''' source is missing or unreadable, there are no icons, or Folder cannot be made.
    ''' </summary>
    Public Shared Function Plant(ByVal Folder As String) As Integer
        'Put each custom genre icon (.ico) into folder as a subfolder with
        'its Cover.ico
        If String.IsNullOrWhiteSpace(Folder) Then
            Plant = 0
            Exit Function
        End If

        Dim Icons As List(Of String)
        Try
            Dim IconsFolder = SourceFolder
            If Not IO.Directory.Exists(IconsFolder) Then
                Plant = 0
                Exit Function
            End If

            ' The extension test ignores case, so Drama.ICO counts, and sorting keeps the planting
            ' order stable.
            Icons = IO.Directory.EnumerateFiles(IconsFolder).
                Where(Function(F) IO.Path.GetExtension(F).Equals(".ico", StringComparison.OrdinalIgnoreCase)).
                OrderBy(Function(F) F, StringComparer.CurrentCultureIgnoreCase).ToList()
        Catch ex As Exception
            Noted("looking for the icons", ex)
            Plant = 0
            Exit Function
        End Try

        If 0 = Icons.Count Then
            Plant = 0
            Exit Function
        End If

        Try
            IO.Directory.CreateDirectory(Folder)
        Catch ex As Exception
            Noted("making " & Folder, ex)
            Plant = 0
            Exit Function
        End Try

        Dim Added As Integer = 0
        For Each Icon In Icons
            Try
                If PlantOne(Folder, Icon) Then Added += 1
            Catch ex As Exception
                'One file we cannot see or copy robs no other genre icon.
                Noted(IO.Path.GetFileNameWithoutExtension(Icon), ex)
            End Try
        Next

        Return Added
    End Function
    Private Shared Function PlantOne(ByVal Folder As String, ByVal Icon As String) As Boolean
        'Make one genre folder: "<Icon name>\Cover.ico"
        Dim Genre = IO.Path.GetFileNameWithoutExtension(Icon).Trim()
        ' A name made only of dots is refused: "...ico" gives "..", which trims to empty and would
        ' otherwise name the parent folder.
        If "" = Genre OrElse "" = Genre.Trim("."c) _
            OrElse Genre.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
            'This icon name will not make a genre folder name.
            Return False
        End If

        Dim Path = IO.Path.Combine(Folder, Genre)
        ' The genre folder's parent must be Folder itself. Appending an empty string turns a
        ' Nothing parent into text before the compare.
        If Not DesktopDefinition.SameFolder(IO.Path.GetDirectoryName(
            IO.Path.GetFullPath(Path)) & "", Folder) Then
            'The name does not stay inside the movie genres folder.
            Return False
        End If

        Dim Made As Boolean = Not IO.Directory.Exists(Path)
        If Made Then IO.Directory.CreateDirectory(Path)

        Dim Cover = IO.Path.Combine(Path, CoverName)
        ' An existing cover is never overwritten, so the icon counts only if its folder was new.
        If IO.File.Exists(Cover) Then Return Made

        IO.File.Copy(Icon, Cover, False)
        ' The copy may carry ReadOnly from the source, so that flag is cleared while Hidden is
        ' set.
        IO.File.SetAttributes(Cover, (IO.File.GetAttributes(Cover) _
            Or IO.FileAttributes.Hidden) And Not IO.FileAttributes.ReadOnly)
        Return True
    End Function

    Private Sub New()

    End Sub

    Public Shared Property LogFile() As String = ""
    ''' <summary>
    ''' The empty Catch keeps a failed log write from throwing back into Plant's loop.
    ''' </summary>
    Private Shared Sub Noted(ByVal What As String, ByVal ex As Exception)
        'One genre that planted no footing does not end the sweep.
        Try
            Dim File = If(LogFile <> "", LogFile, FenreVel.Busy.Log)
            Dim Folder = IO.Path.GetDirectoryName(File)
            If Not String.IsNullOrEmpty(Folder) Then
                IO.Directory.CreateDirectory(Folder)
            End If

            IO.File.AppendAllText(File, DateTime.Now.ToString(
                "yyyy-MM-dd HH:mm:ss") & "  movie genre " & What & " failed: " _
                & ex.GetType.Name & ": " & ex.Message & Environment.NewLine)
        Catch
        End Try
    End Sub
End Class
