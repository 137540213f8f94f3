Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' Compress and Uncompress as the item menu starts them, and Normalize > Filename.
''' </summary>
Public Class ArchiveTests

    <Fact>
    Public Sub CompressMakesAZipThatUncompressGivesBack()
        ' Made builds the tree, and a trailing slash makes an empty folder.
        Dim Folder As String = FolderViewTests.Made("Work/a.txt", "Work/Deep/b.txt", "Work/Empty/")
        Dim Work As String = Path.Combine(Folder, "Work")
        Dim Owner As New Form : Owner.Show()
        Dim Done As Integer = 0
        ' Kept as Ctrl keeps it, so the original stays beside what is made.
        Archives.CompressAll({Work}, Owner, Sub() Done += 1, Keep:=True)
        FolderViewTests.Until(Function() Done = 1)
        Dim Zip As String = Path.Combine(Folder, "Work.zip")
        Using Read As ZipArchive = ZipFile.OpenRead(Zip)
            ' Sorted by ordinal, the names show the folder's name at the root of each entry, and
            ' the empty folder has its own entry ending in "/".
            Assert.Equal({"Work/Deep/b.txt", "Work/Empty/", "Work/a.txt"}, Read.Entries.Select(Function(E) E.FullName).OrderBy(Function(N) N, StringComparer.Ordinal))
        End Using
        ' Kept as well, so Work stays and the uncompressed copy goes into another folder, found as
        ' the only directory that is not Work.
        Archives.ExtractAll({Zip}, Owner, Sub() Done += 1, Keep:=True)
        FolderViewTests.Until(Function() Done = 2)
        Dim Back As String = Directory.GetDirectories(Folder).Single(Function(D) D <> Work)
        Assert.Equal(File.ReadAllText(Path.Combine(Work, "Deep", "b.txt")), File.ReadAllText(Path.Combine(Back, "Deep", "b.txt")))
        Assert.True(Directory.Exists(Path.Combine(Back, "Empty")))
        Owner.Dispose()
    End Sub

    <Fact>
    Public Sub AnArchiveThatIsNotWholeIsRefusedAndNothingIsMade()
        Dim Folder As String = FolderViewTests.Made("Work/a.txt")
        Dim Zip As String = Archives.Compress(Path.Combine(Folder, "Work"))
        Dim Bytes As Byte() = File.ReadAllBytes(Zip)
        ' Cut to half its bytes, the zip is not whole.
        File.WriteAllBytes(Zip, Bytes.Take(Bytes.Length \ 2).ToArray())
        Assert.ThrowsAny(Of Exception)(Function() Archives.Run(Zip))
        ' Only Work is there: the broken archive made no folder.
        Assert.Equal({"Work"}, Directory.GetDirectories(Folder).Select(AddressOf Path.GetFileName))
        ' A drive's root is not a folder that can be compressed.
        Assert.False(Archives.CanCompress(Path.GetPathRoot(Folder)))
    End Sub

    <Fact>
    Public Sub NormalizeFilenameNumbersInTheOrderShownAfterAPreview()
        Dim Folder As String = FolderViewTests.Made("b.txt", "a.txt", "c.txt")
        ' b, a, c is the order shown, and the numbers follow it, not the names.
        Dim Rows As List(Of String) = {"b.txt", "a.txt", "c.txt"}.Select(Function(N) Path.Combine(Folder, N)).ToList()
        Dim Shown As SequencePlan = Nothing
        Dim Was As Func(Of IWin32Window, SequencePlan, Boolean) = SequenceRename.Confirming
        SequenceRename.Confirming = Function(Window, Plan)
                                        Shown = Plan
                                        Return True
                                    End Function
        Try
            ' Awaited waits for the task; Done means the preview was confirmed and the renames
            ' ran.
            Assert.Equal(SequenceRename.Ended.Done, FolderViewTests.Awaited(SequenceRename.Run(Rows, Rows, Nothing, Nothing, Nothing, False)))
        Finally
            SequenceRename.Confirming = Was
        End Try
        ' The preview was the plan carried out: three changes, in the order shown.
        Assert.Equal(3, Shown.Changes.Count)
        Dim Names As List(Of String) = Directory.GetFiles(Folder).Select(AddressOf Path.GetFileName).OrderBy(Function(N) N).ToList()
        Assert.Equal(3, Names.Count)
        ' Sorted by name, the numbered names put b first, so b got the first number.
        Assert.EndsWith("b.txt", Names(0))
        Assert.EndsWith("a.txt", Names(1))
        Assert.EndsWith("c.txt", Names(2))
        ' No name is left as its bare five characters: each got a number added.
        Assert.All(Names, Sub(N) Assert.NotEqual(N.Length, 5))
    End Sub

End Class
