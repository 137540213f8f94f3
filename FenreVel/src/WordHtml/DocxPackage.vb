Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Namespace WordHtml
''' <summary>
''' A read of a .docx package: loads the zip entries into ordered names plus a
''' by-name lookup of their bytes, with the SHA-256 of the file's bytes, and just
''' enough OPC support to find the main part (_rels/.rels), follow a part's
''' <c>_rels/X.rels</c> relationships and resolve their targets. With
''' <c>propertiesOnly</c> only the docProps/, _rels/ and package metadata entries
''' are loaded, and no hash is taken.
''' </summary>
Friend NotInheritable Class DocxPackage
   ''' <summary>
   ''' The sharing flags let the read succeed while another process holds the file open for writing
   ''' or deletion.
   ''' </summary>
   Public Shared Function ReadShared(fullPath As String) As Byte()
      Using s As New FileStream(fullPath, FileMode.Open, FileAccess.Read,
                                FileShare.ReadWrite Or FileShare.Delete)
         Using ms As New MemoryStream()
            s.CopyTo(ms)
            Return ms.ToArray()
         End Using
      End Using
   End Function

   ''' <summary>
   ''' Gives 64 uppercase hex characters.
   ''' </summary>
   Public Shared Function HashOf(bytes As Byte()) As String
      Return BitConverter.ToString(SHA256.Create().ComputeHash(bytes)).Replace("-", "")
   End Function

   Public Path As String
   ''' <summary>
   ''' Hash and RawBytes stay Nothing when the package is read with propertiesOnly.
   ''' </summary>
   Public ReadOnly Hash As String
   Public ReadOnly RawBytes As Byte()
   ''' <summary>
   ''' Keeps zip entry order. Entries are keyed ignoring case, so names differing only in case, or
   ''' repeated names, are listed here more than once while lookup returns the last one read.
   ''' </summary>
   Public ReadOnly Names As New List(Of String)

   Private ReadOnly Entries As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)

   Public Sub New(fullPath As String, Optional propertiesOnly As Boolean = False)
      Path = fullPath
      If propertiesOnly = True Then
         ' Read only the properties parts (docProps/, package relationships and
         ' package metadata), leaving the content parts alone.
         Using s As New FileStream(fullPath, FileMode.Open, FileAccess.Read,
                                   FileShare.ReadWrite Or FileShare.Delete),
               z As New ZipArchive(s, ZipArchiveMode.Read)
            For Each en As ZipArchiveEntry In z.Entries
               Dim f As String = en.FullName
               ' Directory entries end in "/" and are never stored.
               If f.EndsWith("/") Then Continue For
               If (f.StartsWith("docProps/", StringComparison.OrdinalIgnoreCase) _
                     OrElse f.StartsWith("_rels/", StringComparison.OrdinalIgnoreCase) _
                     OrElse f.StartsWith("package/services/metadata/",
                                         StringComparison.OrdinalIgnoreCase)) = True Then
                  Using entryStream As Stream = en.Open(), ms As New MemoryStream
                     entryStream.CopyTo(ms)
                     Entries(en.FullName) = ms.ToArray()
                  End Using
                  Names.Add(en.FullName)
               End If
            Next
         End Using
         Return
      End If
      ' The file is read once, so the hash and the parsed entries come from the same bytes even if
      ' the file changes afterwards.
      Dim data As Byte() = DocxPackage.ReadShared(fullPath)
      RawBytes = data
      Hash = DocxPackage.HashOf(data)
      Using stream As New MemoryStream(data),
            zip As New ZipArchive(stream, ZipArchiveMode.Read)
         For Each en As ZipArchiveEntry In zip.Entries
            If en.FullName.EndsWith("/") Then Continue For
            Using s As Stream = en.Open(), ms As New MemoryStream
               s.CopyTo(ms)
               Entries(en.FullName) = ms.ToArray()
            End Using
            Names.Add(en.FullName)
         Next
      End Using
   End Sub

   Public Function Has(name As String) As Boolean
      Return Entries.ContainsKey(name)
   End Function

   Public Function Bytes(name As String) As Byte()
      Dim ret As Byte() = Nothing
      If Entries.TryGetValue(name, ret) Then Return ret
      Return Nothing
   End Function

   ' Parses one part as XML (DTDs prohibited, no resolver), keeping whitespace;
   ' Nothing when the part is absent.
   Public Function Xml(name As String) As XDocument
      ' Malformed XML, or any part carrying a DOCTYPE, throws instead of returning Nothing.
      Dim b As Byte() = Bytes(name)
      If b Is Nothing Then Return Nothing
      Using ms As New MemoryStream(b)
         Dim settings As New XmlReaderSettings With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing}
         Using reader As XmlReader = XmlReader.Create(ms, settings)
            ' Whitespace nodes are kept so a part can be written back through ToBytes unchanged.
            Return XDocument.Load(reader, LoadOptions.PreserveWhitespace)
         End Using
      End Using
   End Function

   ' The main document part (officeDocument rel in _rels/.rels), else word/document.xml.
   Public Function MainPartName() As String
      Dim rels As XDocument = Xml("_rels/.rels")
      If rels Is Nothing Then Return "word/document.xml"
      Dim officeDocRelType As String =
         Ox.RelOfficeDocument
      For Each relElement As XElement In rels.Root.Elements(Ox.PkgRel + "Relationship")
         ' The Type match is ordinal and case-sensitive, and the first officeDocument relationship
         ' wins.
         If (CStr(relElement.Attribute("Type")) = officeDocRelType) = True Then
            Return CStr(relElement.Attribute("Target")).TrimStart("/"c)
         End If
      Next
      Return "word/document.xml"
   End Function

   ' The .rels part that governs a part ("word/comments.xml" -> "word/_rels/comments.xml.rels").
   Public Shared Function RelsNameOf(partName As String) As String
      ' A name with no "/" gets a root-level path, for example "comments.xml" ->
      ' "_rels/comments.xml.rels".
      Dim i As Integer = partName.LastIndexOf("/"c)
      Dim dir As String = If(i < 0, "", partName.Substring(0, i + 1))
      Dim file As String = If(i < 0, partName, partName.Substring(i + 1))
      Return dir & "_rels/" & file & ".rels"
   End Function

   ' rId -> Rel for a part's relationships (an empty map if the part has none).
   Public Function RelsOf(partName As String) As Dictionary(Of String, Rel)
      ' If two relationships share an Id, the later one replaces the earlier.
      Dim map As New Dictionary(Of String, Rel)(StringComparer.Ordinal)
      Dim doc As XDocument = Xml(RelsNameOf(partName))
      If doc Is Nothing Then Return map
      For Each r As XElement In doc.Root.Elements(Ox.PkgRel + "Relationship")
         Dim x As New Rel With {
            .Id = CStr(r.Attribute("Id")),
            .Type = CStr(r.Attribute("Type")),
            .Target = CStr(r.Attribute("Target")),
            .External = String.Equals(CStr(r.Attribute("TargetMode")),
                                      "External", StringComparison.OrdinalIgnoreCase)}
         map(x.Id) = x
      Next
      Return map
   End Function

   ' Resolve a relationship Target against the part that owns it: "/word/x.xml" is
   ' package-absolute, else relative to the owning part's directory (fold "..").
   Public Shared Function Resolve(fromPart As String, target As String) As String
      ' Example: from "word/document.xml", "media/a.png" -> "word/media/a.png" and
      ' "../customXml/item1.xml" -> "customXml/item1.xml". ".." above the root is dropped, so
      ' "../../x" -> "x".
      If target.StartsWith("/") Then Return target.TrimStart("/"c)
      Dim i As Integer = fromPart.LastIndexOf("/"c)
      Dim dir As String = If(i < 0, "", fromPart.Substring(0, i + 1))
      Dim segs As New List(Of String)(dir.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries))
      For Each p As String In target.Split({"/"c}, StringSplitOptions.None)
         If p = ".." Then
            If segs.Count > 0 Then segs.RemoveAt(segs.Count - 1)
         ElseIf p <> "." AndAlso p <> "" Then
            segs.Add(p)
         End If
      Next
      Return String.Join("/", segs)
   End Function

   ' Convenience: the (internal) part a relationship TYPE points at from fromPart,
   ' or "" when the part has no such relationship.
   Public Function RelatedPart(fromPart As String, relType As String) As String
      For Each item As Rel In RelsOf(fromPart).Values
         ' External targets are skipped because they point outside the package.
         If item.Type = relType AndAlso item.External = False Then
            Return Resolve(fromPart, item.Target)
         End If
      Next
      Return ""
   End Function

   ' Serialize one part back to bytes, with a UTF-8 standalone declaration.
   Public Shared Function ToBytes(doc As XDocument) As Byte()
      Using ms As New MemoryStream()
         ' UTF-8 without a BOM. Entitize writes line-break characters as character references so a
         ' later parse keeps them unnormalised.
         Dim settings As New XmlWriterSettings With {
            .Encoding = New UTF8Encoding(False),
            .OmitXmlDeclaration = False,
            .Indent = False,
            .NewLineHandling = NewLineHandling.Entitize}
         Using w As XmlWriter = XmlWriter.Create(ms, settings)
            ' This replaces the declaration on the caller's document as well.
            doc.Declaration = New XDeclaration("1.0", "UTF-8", "yes")
            doc.Save(w)
         End Using
         Return ms.ToArray()
      End Using
   End Function
End Class

''' <summary>One OPC relationship.</summary>
Friend NotInheritable Class Rel
   ''' <summary>
   ''' Each field is Nothing when its attribute is absent from the .rels entry.
   ''' </summary>
   Public Id As String
   Public Type As String
   Public Target As String
   Public External As Boolean
End Class
End Namespace
