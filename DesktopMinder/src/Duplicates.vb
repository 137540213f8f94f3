' Trims a pending copy or move down to what still needs doing by finding files that already sit
' unchanged at the destination. Settle builds a Settled, walks the sources against the
' destination, passes files to recycle to the Recycler property or the Binning callback, then
' records what has landed. Any exception, cancellation included, resets the result to the full
' source list. A file counts as a twin when both copies have the same size, write times within two
' seconds, no write in the last ten seconds and different file identities from Win32 handle
' information. When moving, source twins are deleted or recycled; when copying they are dropped,
' and merged folders are split into per-item pieces with their own target folders.
Imports System.IO

Public NotInheritable Class Duplicates
  ''' <summary>
  ''' File-time units are 100 nanoseconds, so 20,000,000 is two seconds and 100,000,000 is ten.
  ''' </summary>
  Private Const TwoSeconds As Long = 20000000L
  Private Const TenSeconds As Long = 100000000L

  Private Sub New()
  End Sub

  ''' <summary>
  ''' When set, this takes precedence over the Binning argument of Settle.
  ''' </summary>
  Public Shared Property Recycler As Action(Of IList(Of String))

  Public Shared Function Settle(What As ShellFiles.Operations, Sources As IEnumerable(Of String), Destination As String,
                                Permanent As Boolean, Optional Binning As Action(Of IList(Of String)) = Nothing,
                                Optional Canceled As Func(Of Boolean) = Nothing) As Settled
    ' Walk, ToBin and Finish run in that order on this one object; ToBin re-checks the pairs Walk
    ' recorded.
    Dim Sorted As New Settled(What = ShellFiles.Operations.CopyItems, Permanent, Sources.ToList, Canceled)
    Try
      Sorted.Walk(Destination)

      Dim Bin As IList(Of String) = Sorted.ToBin
      ' Binning happens before Finish so that recycled sources are already gone when Finish checks
      ' which top-level files landed.
      If Bin.Count > 0 Then
        If Recycler IsNot Nothing Then
          Recycler.Invoke(Bin)
        ElseIf Binning IsNot Nothing Then
          Binning(Bin)
        End If
      End If
      Sorted.Finish()
    Catch ex As Exception
      ' A cancellation from Poll also ends up here, so the caller gets every source back and no
      ' piece targets.
      Sorted.Everything()
    End Try
    Return Sorted
  End Function

  Private Shared Function Normal(FullPath As String) As String
    Try
      ' A trailing separator is trimmed so that "C:\Docs\" and "C:\Docs" compare equal; on failure
      ' the input is returned unchanged.
      Return Path.GetFullPath(FullPath).TrimEnd(Path.DirectorySeparatorChar)
    Catch ex As Exception
      Return FullPath
    End Try
  End Function
  Private Shared Function Linked(Info As FileSystemInfo) As Boolean
    Return Info.Attributes.HasFlag(FileAttributes.ReparsePoint)
  End Function
  Private Shared Function Plain(Folder As DirectoryInfo) As Boolean
    Return Folder.Exists AndAlso Not Linked(Folder)
  End Function

  Private Shared Function Called(Source As String) As String
    'Path.GetFileName returns "" when a path ends with a separator
    Return Path.GetFileName(Source.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
  End Function

  ''' <summary>
  ''' Fields follow the order GetFileInformationByHandle fills them, with each 64-bit value split
  ''' into high and low halves; reordering them breaks the marshaling.
  ''' </summary>
  Private Structure FileData
    Public Attributes As UInteger
    Public CreatedLow As UInteger
    Public CreatedHigh As UInteger
    Public AccessedLow As UInteger
    Public AccessedHigh As UInteger
    Public WrittenLow As UInteger
    Public WrittenHigh As UInteger
    Public Volume As UInteger
    Public SizeHigh As UInteger
    Public SizeLow As UInteger
    Public Links As UInteger
    Public IndexHigh As UInteger
    Public IndexLow As UInteger
  End Structure

  <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Unicode, EntryPoint:="CreateFile")>
  Private Shared Function CreateFile(FileName As String, Access As UInteger, Share As UInteger, Security As IntPtr, Disposition As UInteger, Flags As UInteger, Template As IntPtr) As Microsoft.Win32.SafeHandles.SafeFileHandle
  End Function

  <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
  Private Shared Function GetFileInformationByHandle(Handle As Microsoft.Win32.SafeHandles.SafeFileHandle, ByRef Data As FileData) As Boolean
  End Function

  Private Structure Facts
    Friend Volume As UInteger
    Friend Index As ULong
    Friend Size As ULong
    Friend Written As ULong
  End Structure

  ''' <summary>
  ''' On any failure, an invalid handle or an exception, the default Facts is returned, whose zero
  ''' Volume makes Same reject the pair.
  ''' </summary>
  Private Shared Function Identify(FullPath As String) As Facts
    Try
      ' Paths of 248 characters or more get the "\\?\" prefix, and UNC paths become
      ' "\\?\UNC\server\share...".
      Using Handle As Microsoft.Win32.SafeHandles.SafeFileHandle = CreateFile(If(FullPath.Length < 248, FullPath, If(FullPath.StartsWith("\\"), "\\?\UNC\" & FullPath.Substring(2), "\\?\" & FullPath)), 0, 7, IntPtr.Zero,
                                                                             3, 0, IntPtr.Zero)
        Dim Data As FileData
        If Handle.IsInvalid OrElse Not GetFileInformationByHandle(Handle, Data) Then Return Nothing
        ' Halves are joined as high shifted by 32 OR low; SizeHigh 1 with SizeLow 5 gives
        ' 4294967301.
        Return New Facts With {.Volume = Data.Volume, .Index = (CType(Data.IndexHigh, ULong) << 32) Or Data.IndexLow,
                               .Size = (CType(Data.SizeHigh, ULong) << 32) Or Data.SizeLow,
                               .Written = (CType(Data.WrittenHigh, ULong) << 32) Or Data.WrittenLow}
      End Using
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public NotInheritable Class Settled
    Private ReadOnly Given As IList(Of String)
    Private ReadOnly Copying, Permanent As Boolean
    Private ReadOnly Stopped As Func(Of Boolean)
    ''' <summary>
    ''' Keyed by the source file queued for recycling, with the twin it duplicates as the value.
    ''' </summary>
    Private ReadOnly Bin As Dictionary(Of String, String)
    ''' <summary>
    ''' Top-level source files discarded during a move, mapped to their destination twins, for
    ''' Finish to confirm.
    ''' </summary>
    Private ReadOnly Top As Dictionary(Of String, String)
    ''' <summary>
    ''' Going holds volume:index keys of files being discarded and Held holds keys of twins being
    ''' relied on, so a kept twin is never itself discarded.
    ''' </summary>
    Private ReadOnly Going, Held As HashSet(Of String)

    Public ReadOnly Property Remaining As List(Of String)
    Public ReadOnly Property Landed As Dictionary(Of String, String)
    Public ReadOnly Property Targets As Dictionary(Of String, String)

    Friend Sub New(Copy As Boolean, ForGood As Boolean, Sources As IList(Of String), Canceled As Func(Of Boolean))
      Remaining = New List(Of String)
      Landed = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      _Targets = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      Bin = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      Top = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      Going = New HashSet(Of String)
      Held = New HashSet(Of String)

      Copying = Copy
      Permanent = ForGood
      Given = Sources
      Stopped = Canceled
    End Sub

    Friend Sub Walk(Destination As String)
      Dim Inside As New HashSet(Of String)(Given.Select(AddressOf Normal), StringComparer.OrdinalIgnoreCase)
      Dim Taken As HashSet(Of String) = Given.GroupBy(AddressOf Called, StringComparer.OrdinalIgnoreCase).
                                              Where(Function(G) G.Count > 1).Select(Function(G) G.Key).ToHashSet(StringComparer.OrdinalIgnoreCase)
      ' Folder merging is only attempted when Reach.Look reports the destination as a folder and
      ' FileChanges.Within holds for no source.
      Dim WithDirectories As Boolean = Reach.Look(Destination) = Reach.Found.AFolder AndAlso Not Given.Any(Function(G) FenreVel.FileChanges.Within(Destination, G))

      For Each Source As String In Given
        Poll()
        Dim Results As New List(Of String) From {Source}

        Try
          Dim Name As String = Called(Source)
          ' An empty or rooted name, as for a drive root, leaves Target empty and the source
          ' untouched.
          Dim Target As String = If(Name = "" OrElse Path.IsPathRooted(Name), "", Path.Combine(Destination, Name))

          If WithDirectories AndAlso Target <> "" AndAlso
             Not Taken.Contains(Name) AndAlso Not Inside.Contains(Normal(Target)) Then
            Dim SourceInfo As New DirectoryInfo(Source)
            If SourceInfo.Exists Then
              If Plain(SourceInfo) AndAlso Plain(New DirectoryInfo(Target)) Then
                ' When copying, the folder is replaced by the pieces Merge adds; when moving the
                ' folder stays and Merge only discards twins inside it.
                If Copying Then Results.Clear()
                Merge(SourceInfo, Target, Results)
              End If
            ElseIf Same(New FileInfo(Source), Target) Then
              ' Copying drops the duplicate entirely; moving keeps Source in Results until Finish
              ' confirms it is gone.
              If Copying Then Results.Clear() Else Discard(Source, Target) : Top(Source) = Target
            End If
          End If
        Catch ex As OperationCanceledException
          Throw
        Catch
          ' Any other error puts the source back as one whole item.
          Results.Clear()
          Results.Add(Source)
        End Try

        Remaining.AddRange(Results)
      Next
    End Sub

    Private Sub Merge(Folder As DirectoryInfo, Target As String, Pieces As List(Of String))
      For Each Info As FileSystemInfo In Folder.EnumerateFileSystemInfos
        Poll()
        Dim TargetPath As String = Path.Combine(Target, Info.Name)
        Dim Nested As DirectoryInfo = TryCast(Info, DirectoryInfo)
        If Nested IsNot Nothing Then
          ' Only folders that are plain on both sides are recursed into; a reparse point or a
          ' missing target folder is kept as one piece.
          If Plain(Nested) AndAlso Plain(New DirectoryInfo(TargetPath)) Then
            Merge(Nested, TargetPath, Pieces)
            Continue For
          End If
        Else
          Dim FileSource As FileInfo = DirectCast(Info, FileInfo)
          If Same(FileSource, TargetPath) Then
            If Copying Then Continue For
            Discard(Info.FullName, TargetPath)
            Continue For
          End If
        End If
        If Copying Then
          ' Each piece remembers the destination folder it belongs in, since it is no longer under
          ' its original top-level source.
          Targets(Info.FullName) = Target
          Pieces.Add(Info.FullName)
        End If
      Next
    End Sub

    Private Sub Poll()
      If Stopped IsNot Nothing AndAlso Stopped() Then Throw New OperationCanceledException
    End Sub
    Private Function Same(One As FileInfo, Twin As String) As Boolean
      Dim Other As New FileInfo(Twin)
      ' Identify works from the path, so missing files and reparse points are rejected before it
      ' is called.
      If Not One.Exists OrElse Not Other.Exists OrElse Linked(One) OrElse Linked(Other) Then Return False
      Dim FirstFacts As Facts = Identify(One.FullName)
      Dim SecondFacts As Facts = Identify(Twin)
      If FirstFacts.Volume = 0 OrElse SecondFacts.Volume = 0 Then Return False
      ' Example: writes 1.5 seconds apart differ by 15,000,000 units, within TwoSeconds; 3 seconds
      ' apart fails.
      If FirstFacts.Size <> SecondFacts.Size OrElse Math.Abs(CType(FirstFacts.Written, Long) - CType(SecondFacts.Written, Long)) > TwoSeconds Then Return False
      ' A file written within the last ten seconds may still be changing, so it is never treated
      ' as a twin.
      If Math.Max(CType(FirstFacts.Written, Long), CType(SecondFacts.Written, Long)) + TenSeconds > Date.UtcNow.ToFileTimeUtc Then Return False
      ' An equal index means both paths lead to the same file, so discarding one would lose the
      ' data.
      If FirstFacts.Index = 0 OrElse SecondFacts.Index = 0 OrElse FirstFacts.Index = SecondFacts.Index Then Return False

      Dim SourceKey As String = FirstFacts.Volume.ToString & ":" & FirstFacts.Index.ToString
      Dim TargetKey As String = SecondFacts.Volume.ToString & ":" & SecondFacts.Index.ToString
      ' A second call for the same pair passes again, since its keys were recorded on the same
      ' sides; a pair with the roles swapped is refused.
      If Going.Contains(TargetKey) OrElse Held.Contains(SourceKey) Then Return False
      Going.Add(SourceKey)
      Held.Add(TargetKey)
      Return True
    End Function
    Private Sub Discard(FullPath As String, Twin As String)
      ' Deletion errors are swallowed, leaving the file in place to be transferred normally.
      If Permanent OrElse Not ShellFiles.Recyclable(FullPath) Then
        Try
          File.Delete(FullPath)
        Catch ex As Exception
        End Try
      Else
        Bin(FullPath) = Twin
      End If
    End Sub

    Friend Function ToBin() As IList(Of String)
      ' Pairs are re-checked with Same just before binning, so a file that changed after Walk is
      ' not recycled.
      Return Bin.Where(Function(B) Same(New FileInfo(B.Key), B.Value)).Select(Function(B) B.Key).ToList
    End Function

    Friend Sub Finish()
      For Each T As KeyValuePair(Of String, String) In Top
        ' A source counts as landed only if it is gone and its twin is still there; otherwise it
        ' stays in Remaining.
        If Not File.Exists(T.Key) AndAlso File.Exists(T.Value) Then Landed(T.Key) = T.Value
      Next
      Remaining.RemoveAll(Function(S) Landed.ContainsKey(S))
    End Sub
    Friend Sub Everything()
      Remaining.Clear()
      Remaining.AddRange(Given)
      Targets.Clear()
    End Sub
  End Class
End Class
