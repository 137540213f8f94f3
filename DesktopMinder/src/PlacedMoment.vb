Imports System.IO
Imports FenreVel

Public NotInheritable Class AssetFiles

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Whether FileName is software as have put there and are to get rid of,
    ''' rather than a file the user gave. That is a file here at all for a
    ''' moment as it is coming, a half made offline copy of its own, software
    ''' files, orders, made builts of a work to share, and other
    ''' orphaned software made before this one, or by some later one. As
    ''' there are all removable, and it not being a file of somebodys is when
    ''' they are. What is built does keep a name of somebodys own choosing
    ''' beginning to end, which is what Build is.
    ''' </summary>
    Public Shared Function IsOwn(Folder As String, FileName As String, Optional Build As String = "") As Boolean
        Try
            ' An empty name is never counted as ours.
            If String.IsNullOrEmpty(FileName) Then Return False
            ' Removes copies built in earlier software, so that they are gone
            ' when these ones are new enough to see them. Only ever removed,
            ' not put, and only at rewrite of the order.
            If String.Equals(FileName, "desktop.ini", StringComparison.OrdinalIgnoreCase) Then Return True
            If SettingsFiles.IsOurs(FileName) Then Return True
            ' Any name ending in ".part" is a file still being written.
            If FileName.EndsWith(".part", StringComparison.OrdinalIgnoreCase) Then Return True
            ' A minimal two second file left by software before the size and
            ' duration of it was put into README as can no longer be shown,
            ' rather than a file of somebodys. This one need not still be made.
            If String.Equals(FileName, "Build.mp4", StringComparison.OrdinalIgnoreCase) Then Return True
            ' Only the file name of Build is compared, whatever folder it is in.
            If Build <> "" AndAlso String.Equals(FileName, Path.GetFileName(Build), StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(FileName, "Accepted.ini", StringComparison.OrdinalIgnoreCase) Then Return True
            ' Matches on the start of the name only.
            If FileName.StartsWith("Accepting.", StringComparison.OrdinalIgnoreCase) Then Return True
            If Publishing.IsAsideFolder(FileName) Then Return True
            ' An xml file counts as ours when its name starts with the folder's own name without
            ' extension. Folder "C:\Work\Trip.proj" gives "Trip", so "Trip notes.xml" is ours.
            If FileName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                Dim Named = Path.GetFileNameWithoutExtension(Path.GetFileName(
                    (If(Folder, "")).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)))
                If Named <> "" AndAlso FileName.StartsWith(Named, StringComparison.OrdinalIgnoreCase) Then Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The name of the reference in Folder already, if there is one, to the
    ''' same place as Target is. There is no point to two of them, so it may
    ''' still be deleted in favour of this one. One made at a time, and so
    ''' one already kept never had the later one got rid of for it.
    ''' </summary>
    Public Shared Function Existing(Folder As String, Target As String) As String
        Try
            ' Blank arguments or a folder that is not there give no name.
            If String.IsNullOrWhiteSpace(Folder) OrElse String.IsNullOrWhiteSpace(Target) OrElse Not Directory.Exists(Folder) Then Return ""
            Dim At = Path.GetFullPath(Target)
            ' The durable address is key to the same place however it is
            ' chosen, and a deletable file is superfluous before it.
            If String.Equals(Path.GetDirectoryName(At), Path.GetFullPath(Folder).TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                Return Path.GetFileName(At)
            End If
            ' Only .dmref files directly in Folder are looked at, and the first one that resolves
            ' to the same path wins.
            For Each Deletable In Directory.EnumerateFiles(Folder, "*.dmref")
                Dim Read As Reference.Resolution = Reference.Resolve(Deletable, False, False, Nothing)
                If Read.Found AndAlso String.Equals(Path.GetFullPath(Read.Path), At, StringComparison.OrdinalIgnoreCase) Then Return Path.GetFileName(Deletable)
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Puts a reference worth knowing for Target in Folder, and what it is
    ''' called. Taken names are the ones there are already in the list getting
    ''' put together, for naming it thats the same so that one isnt taken for
    ''' it accidentally. Nothing when that does not work, and its name when it does.
    ''' </summary>
    Public Shared Function LinkInto(Folder As String, Target As String, Optional Taken As ISet(Of String) = Nothing, Optional LengthSeconds As String = "") As String
        Try
            Dim Kind = Target
            ' A reference is followed to what it points at first; if it resolves to nothing, no
            ' reference is made.
            If Reference.Names(Kind) Then
                Dim Read = Reference.Resolve(Kind, False, False, Nothing)
                If Not Read.Found Then Return ""
                Kind = Read.Path
            End If
            ' Only makes sense to say of something that is, else there is
            ' nothing for things to point at, and that something will be.
            If Directory.Exists(Kind) OrElse Not File.Exists(Kind) Then Return ""
            ' What is is already said of, that wil be where clicking it sends
            ' you, there needs be no second one.
            Dim Already = Existing(Folder, Kind)
            ' An existing reference to the same place is reused rather than adding a second.
            If Already <> "" Then Return Already
            Dim Named = NameFor(Kind, Folder, Taken)
            If Not Reference.Write(Path.Combine(Folder, Named), Kind, LengthSeconds) Then Return ""
            Return Named
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The name the reference to Target in Folder is called. Dates and the
    ''' like always removed, as it has been confirmed of the kind, and the way
    ''' there is already are always added. Not included taken names, which
    ''' get together.
    ''' </summary>
    Public Shared Function NameFor(Target As String, Folder As String, Optional Taken As ISet(Of String) = Nothing) As String
        Dim Original = Path.GetFileName((If(Target, "")).TrimEnd(Path.DirectorySeparatorChar))
        Dim Stem = Path.GetFileNameWithoutExtension(Original), Ext = Path.GetExtension(Original)
        ' The first choice comes from Reference.NameFor and is only numbered when Taken already
        ' has it.
        Dim Chosen = Reference.NameFor(Target, Folder)
        Dim Number = 1
        ' Numbering starts at 2, so "clip.wav" becomes "clip (2).wav.dmref". After 999 tries the
        ' last numbered name is returned as it is.
        While Taken IsNot Nothing AndAlso Taken.Contains(Chosen) AndAlso Number < 1000
            Number += 1
            Chosen = Stem & " (" & Number.ToString(Globalization.CultureInfo.InvariantCulture) & ")" & Ext & ".dmref"
            ' A numbered name already on disk goes into Taken, so the loop moves past it too.
            If File.Exists(Path.Combine(Folder, Chosen)) Then Taken.Add(Chosen)
        End While
        ' The chosen name goes into the caller's set, so the next name made in the same batch
        ' cannot take it.
        If Taken IsNot Nothing Then Taken.Add(Chosen)
        Return Chosen
    End Function

    ''' <summary>
    ''' The one thing in Folder that Missing is, though it was apparently gone.
    ''' Exactly the size Missing was and which is a file that isn't already
    ''' getting put together and that really is one, and if there is just the 
    ''' one that is there. Picked as never a definite path. Nothing when
    ''' there isnt confidently one.
    ''' </summary>
    Public Shared Function Lookalike(Folder As String, Missing As VideoAsset, Used As IEnumerable(Of String)) As String
        Try
            ' A missing or non-positive size can match nothing.
            If Not Directory.Exists(Folder) OrElse Missing Is Nothing OrElse Missing.Size <= 0 Then Return ""
            ' Names in Used are compared ignoring case, and Nothing counts as none.
            Dim [Using] As New HashSet(Of String)(If(Used, Array.Empty(Of String)), StringComparer.OrdinalIgnoreCase)
            Dim Found = ""
            For Each Candidate In Directory.EnumerateFiles(Folder)
                Dim Name = Path.GetFileName(Candidate)
                ' References are never material, even if they are a film made
                ' as software copy out of order for some reason.
                If [Using].Contains(Name) OrElse IsOwn(Folder, Name, "") OrElse Reference.Names(Name) Then Continue For
                ' A file has to look like a film, by its name or its kind.
                If Not VideoFolder.IsFilmName(Name) AndAlso FileKinds.KindOf(Name, False) <> FileKind.Film Then Continue For
                ' The byte length has to match exactly.
                If New FileInfo(Candidate).Length <> Missing.Size Then Continue For
                ' Two the same size is less of a sign than not, pick neither
                ' rather than the wrong one.
                If Found <> "" Then Return ""
                Found = Name
            Next
            Return Found
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class

Public NotInheritable Class PlacedMoment

    Public ReadOnly Property LayerId As String

    Public ReadOnly Property Moment As VideoMoment

    Public Sub New(LayerId As String, Moment As VideoMoment)
        _LayerId = LayerId
        _Moment = Moment
    End Sub

End Class
