Imports System.IO

''' <summary>
''' One file as it is meant to appear in the installed program. Its path uses
''' forward slashes whatever system is in use, as that is how it appears in the
''' updates list; to get an actual location there is a joining with the
''' program's folder.
''' </summary>
Public NotInheritable Class ListedFile

    ''' <summary>
    ''' Relative to the program's folder, with forward slashes.
    ''' </summary>
    Public ReadOnly Property Path As String

    Public ReadOnly Property Size As Long

    Public ReadOnly Property Sha256 As String

    ''' <summary>
    ''' When the file was last saved, so that comparing a program's file can
    ''' skip re-reading the whole thing.
    ''' </summary>
    Public ReadOnly Property Written As DateTime

    ''' <summary>
    ''' Only made inside this assembly.
    ''' </summary>
    Friend Sub New(NewPath As String, NewSize As Long, NewHash As String, NewWritten As DateTime)
        Path = NewPath
        Size = NewSize
        Sha256 = NewHash
        Written = NewWritten
    End Sub

    ''' <summary>Where the file goes; the path it is given, joined onto the program's own folder path.</summary>
    Public Function UnderFolder(Install As String) As String
        ' System.IO.Path is written out in full because the Path property hides the class.
        Return System.IO.Path.Combine(Install, Path.Replace("/"c, System.IO.Path.DirectorySeparatorChar))
    End Function

End Class

''' <summary>
''' One piece of the program as the updates list describes it: a named and
''' separately updatable part such as the program itself or .NET, with its
''' files as they appear in the installed program.
''' </summary>
Public NotInheritable Class ListedComponent

    Public ReadOnly Property Name As String

    ''' <summary>The zip that holds the new files.</summary>
    Public ReadOnly Property Zip As String

    ''' <summary>How big the zip should be.</summary>
    Public ReadOnly Property ZipSize As Long

    ''' <summary>How the zip should add up.</summary>
    Public ReadOnly Property ZipSha256 As String

    Public ReadOnly Property Files As IReadOnlyList(Of ListedFile)

    ''' <summary>
    ''' Only made inside this assembly.
    ''' </summary>
    Friend Sub New(NewName As String, NewZip As String, NewZipSize As Long, NewZipHash As String,
                   NewFiles As List(Of ListedFile))
        Name = NewName
        Zip = NewZip
        ZipSize = NewZipSize
        ZipSha256 = NewZipHash
        ' The list passed in is kept as it is, not copied, so later changes to it show here.
        Files = NewFiles
    End Sub

End Class
