' Keeps one shared list of MeaningMap objects and persists it as two files in a personal folder: a
' length-prefixed binary vectors file and an XML metadata file. LoadAll rebuilds the list by
' reading each binary record and, where a metadata element has the same SourceId, building the map
' from that XML and copying the binary map's Values onto it. Add, Upsert and RemoveByPrefix change
' the list in memory only, and SaveAll rewrites both files from it. FindNearest ranks every stored
' map by cosine similarity to a target.
Option Strict On
Imports System.IO
Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Public Class MeaningMapStore
    ''' <summary>
    ''' Vectors file layout: an Int32 map count, then for each map an Int32 byte length followed by
    ''' that many bytes from ToBinary.
    ''' </summary>
    Private Const VectorFileName As String = "vectors.bin"
    Private Const MetadataFileName As String = "metadata.xml"

    Private Shared _maps As New List(Of MeaningMap)

    ''' <summary>
    ''' Returns the shared list itself, so edits made by callers change the store.
    ''' </summary>
    Public Shared ReadOnly Property AllMaps As List(Of MeaningMap)
        Get
            Return _maps
        End Get
    End Property

    Public Shared Sub LoadAll(Optional MyForm As System.Windows.Forms.Form = Nothing)
        Dim folder = FileSystemTools.EnsurePersonalFolder("NorbeniaAI", MyForm, Nothing)
        Dim vectorsPath = Path.Combine(folder.FullName, VectorFileName)
        Dim metadataPath = Path.Combine(folder.FullName, MetadataFileName)

        ' The list is cleared before the file check, so if the vectors file is missing the store
        ' ends up empty.
        _maps.Clear()
        If Not File.Exists(vectorsPath) Then Return

        Dim metaDoc As List(Of XElement)
        Try
            ' A missing metadata file throws here; the catch then moves nothing and leaves metaDoc
            ' empty, so every map loads from binary alone.
            Dim metadataText = File.ReadAllText(metadataPath)
            ' strip control characters that break XML parsing
            Dim cleaned = System.Text.RegularExpressions.Regex.Replace(metadataText, "[\x00-\x08\x0B\x0C\x0E-\x1F]", String.Empty)
            metaDoc = XDocument.Parse(cleaned).Root.Elements("MeaningMap").ToList()
        Catch
            ' rename the corrupt file so we don’t keep hitting it
            Dim badPath As String = metadataPath & ".bad"
            If File.Exists(metadataPath) Then
                ' File.Move fails if the target already exists, so an older .bad file is removed
                ' first.
                If File.Exists(badPath) Then File.Delete(badPath)
                File.Move(metadataPath, badPath)
            End If
            metaDoc = New List(Of XElement)()
        End Try

        Dim vecBytes = File.ReadAllBytes(vectorsPath)
        Using msVec = New MemoryStream(vecBytes), br = New BinaryReader(msVec)
            Dim count = br.ReadInt32()
            For i = 0 To count - 1
                Dim size = br.ReadInt32()
                Dim bytes = New Byte(size - 1) {}
                br.Read(bytes, 0, size)
                Dim mm = MeaningMap.FromBinary(bytes)
                ' The SourceId match is ordinal and case-sensitive; when several elements share an
                ' id, the first one wins.
                Dim meta = metaDoc.FirstOrDefault(Function(x)
                                                      Dim idAttr = x.Attribute("SourceId")
                                                      Return idAttr IsNot Nothing AndAlso String.Equals(idAttr.Value, mm.SourceId, StringComparison.Ordinal)
                                                  End Function)
                If meta IsNot Nothing Then
                    Dim result = MeaningMap.FromXml(meta)
                    ' restore the label values onto the restored map
                    result.Values = mm.Values
                    _maps.Add(result)
                Else
                    _maps.Add(mm)
                End If
            Next
        End Using
    End Sub

    Public Shared Sub SaveAll(Optional MyForm As System.Windows.Forms.Form = Nothing)
        Dim folder = FileSystemTools.EnsurePersonalFolder("NorbeniaAI", MyForm, Nothing)
        Dim vectorsPath = Path.Combine(folder.FullName, VectorFileName)
        Dim metadataPath = Path.Combine(folder.FullName, MetadataFileName)

        ' save binary vectors
        Using ms = New MemoryStream()
            Using bw = New BinaryWriter(ms)
                ' The count and each length prefix tell LoadAll how many records to read and how
                ' large each buffer must be.
                bw.Write(_maps.Count)
                For Each mm In _maps
                    Dim bytes = mm.ToBinary()
                    bw.Write(bytes.Length)
                    bw.Write(bytes)
                Next
            End Using
            ' Disposing the writer closes the MemoryStream, but ToArray still works on a closed
            ' MemoryStream.
            File.WriteAllBytes(vectorsPath, ms.ToArray())
        End Using

        ' save metadata XML
        Dim doc = New XDocument(
            New XElement("MeaningMaps",
                _maps.Select(Function(mm) mm.ToXml())
            )
        )
        ' LoadAll reads back only the root's child elements named MeaningMap.
        doc.Save(metadataPath)
    End Sub

    ' Append and remove operations
    Public Shared Sub Add(mm As MeaningMap)
        ' There is no SourceId check here, so Add can create duplicates, unlike Upsert.
        If mm IsNot Nothing Then _maps.Add(mm)
    End Sub

    Public Shared Sub AddRange(list As IEnumerable(Of MeaningMap))
        If list IsNot Nothing Then _maps.AddRange(list.Where(Function(mm) mm IsNot Nothing))
    End Sub

    ' NONDUP: replace any existing map with same SourceId
    Public Shared Sub Upsert(mm As MeaningMap)
        If mm Is Nothing Then Return
        ' Only the first ordinal match is replaced; a duplicate added earlier by Add stays in the
        ' list.
        Dim idx = _maps.FindIndex(Function(x) x IsNot Nothing AndAlso String.Equals(x.SourceId, mm.SourceId, StringComparison.Ordinal))
        If idx >= 0 Then _maps(idx) = mm Else _maps.Add(mm)
    End Sub

    Public Shared Sub UpsertRange(list As IEnumerable(Of MeaningMap))
        If list Is Nothing Then Return
        For Each mm In list
            Upsert(mm)
        Next
    End Sub

    Public Shared Sub RemoveByPrefix(sourcePrefix As String)
        If String.IsNullOrWhiteSpace(sourcePrefix) Then Return
        ' The prefix match ignores case: prefix "news" removes "News/1" and "NEWS-2"; maps with a
        ' blank SourceId are kept.
        _maps.RemoveAll(Function(mm) mm IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(mm.SourceId) AndAlso mm.SourceId.StartsWith(sourcePrefix, StringComparison.OrdinalIgnoreCase))
    End Sub

    ' Similarity search
    Public Shared Function FindNearest(target As MeaningMap, topN As Integer) As List(Of MeaningMap)
        Dim candidates As New List(Of Tuple(Of MeaningMap, Single))
        For Each mm In _maps
            Dim sim = target.CosineSimilarity(mm)
            candidates.Add(Tuple.Create(mm, sim))
        Next
        ' Scores of 0.9, 0.2 and 0.7 with topN 2 return the first and third maps; ties keep list
        ' order, and a topN of zero or less gives an empty list.
        Return candidates.OrderByDescending(Function(t) t.Item2) _
                          .Take(topN) _
                          .Select(Function(t) t.Item1) _
                          .ToList()
    End Function
End Class
