Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports FenreVel.WordHtml
Imports Xunit
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports PIC = DocumentFormat.OpenXml.Drawing.Pictures

''' <summary>
''' The Word side of FenreVel: a .docx read as HTML and written back, and its tags.
''' </summary>
Public Class WordTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "wordtests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub

    ' A 1x1 PNG.
    Private Shared ReadOnly Dot As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8DwHwAFBQIAX8jx0gAAAABJRU5ErkJggg==")

    ''' <summary>A .docx with a heading, a numbered list, a table, a footnote and a picture.</summary>
    Private Function MakeDocx(name As String) As String
        Dim file = Path.Combine(Folder, name)
        Using doc = WordprocessingDocument.Create(file, WordprocessingDocumentType.Document)
            Dim main = doc.AddMainDocumentPart()
            Dim styles = main.AddNewPart(Of StyleDefinitionsPart)()
            styles.Styles = New Styles(
                New Style(New StyleName With {.Val = "Normal"}) With {.Type = StyleValues.Paragraph, .StyleId = "Normal", .Default = True},
                New Style(New StyleName With {.Val = "heading 1"}, New BasedOn With {.Val = "Normal"}) With {.Type = StyleValues.Paragraph, .StyleId = "Heading1"})
            Dim numbering = main.AddNewPart(Of NumberingDefinitionsPart)()
            numbering.Numbering = New Numbering(
                New AbstractNum(New Level(New StartNumberingValue With {.Val = 1}, New NumberingFormat With {.Val = NumberFormatValues.Decimal}, New LevelText With {.Val = "%1."}) With {.LevelIndex = 0}) With {.AbstractNumberId = 1},
                New NumberingInstance(New AbstractNumId With {.Val = 1}) With {.NumberID = 1})
            Dim notes = main.AddNewPart(Of FootnotesPart)()
            notes.Footnotes = New Footnotes(
                New Footnote(New Paragraph(New Run(New SeparatorMark()))) With {.Type = FootnoteEndnoteValues.Separator, .Id = -1},
                New Footnote(New Paragraph(New Run(New ContinuationSeparatorMark()))) With {.Type = FootnoteEndnoteValues.ContinuationSeparator, .Id = 0},
                New Footnote(New Paragraph(New Run(New FootnoteReferenceMark()), New Run(New Text(" The note.") With {.Space = SpaceProcessingModeValues.Preserve}))) With {.Id = 1})
            Dim picture = main.AddImagePart(ImagePartType.Png)
            Using s As New MemoryStream(Dot) : picture.FeedData(s) : End Using
            Dim item As Func(Of String, Paragraph) = Function(t) New Paragraph(New ParagraphProperties(New NumberingProperties(New NumberingLevelReference With {.Val = 0}, New NumberingId With {.Val = 1})), New Run(New Text(t)))
            main.Document = New Document(New Body(
                New Paragraph(New ParagraphProperties(New ParagraphStyleId With {.Val = "Heading1"}), New Run(New Text("The Heading"))),
                New Paragraph(New Run(New Text("Body text")), New Run(New FootnoteReference With {.Id = 1}), New Run(New Text(" goes on.") With {.Space = SpaceProcessingModeValues.Preserve})),
                item("First point"), item("Second point"),
                New Table(New TableGrid(New GridColumn With {.Width = "2000"}, New GridColumn With {.Width = "2000"}),
                    New TableRow(New TableCell(New Paragraph(New Run(New Text("A1")))), New TableCell(New Paragraph(New Run(New Text("B1"))))),
                    New TableRow(New TableCell(New Paragraph(New Run(New Text("A2")))), New TableCell(New Paragraph(New Run(New Text("B2")))))),
                New Paragraph(New Run(New Drawing(PictureOf(main.GetIdOfPart(picture))))),
                New Paragraph(New Run(New Text("The end.")))))
        End Using
        Return file
    End Function

    Private Shared Function PictureOf(rid As String) As DW.Inline
        Return New DW.Inline(
            New DW.Extent With {.Cx = 9525, .Cy = 9525},
            New DW.DocProperties With {.Id = 1UI, .Name = "Dot"},
            New A.Graphic(New A.GraphicData(
                New PIC.Picture(
                    New PIC.NonVisualPictureProperties(New PIC.NonVisualDrawingProperties With {.Id = 0UI, .Name = "dot.png"}, New PIC.NonVisualPictureDrawingProperties()),
                    New PIC.BlipFill(New A.Blip With {.Embed = rid}, New A.Stretch(New A.FillRectangle())),
                    New PIC.ShapeProperties(New A.Transform2D(New A.Offset With {.X = 0, .Y = 0}, New A.Extents With {.Cx = 9525, .Cy = 9525}), New A.PresetGeometry With {.Preset = A.ShapeTypeValues.Rectangle}))) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"}))
    End Function

    ''' <summary>The text of the body and of the footnotes, paragraph by paragraph.</summary>
    Private Shared Function TextOf(file As String) As String
        Using doc = WordprocessingDocument.Open(file, False)
            Dim main = doc.MainDocumentPart
            Dim paras = main.Document.Body.Descendants(Of Paragraph)().Select(Function(p) p.InnerText).ToList()
            If main.FootnotesPart IsNot Nothing Then paras.AddRange(main.FootnotesPart.Footnotes.Descendants(Of Paragraph)().Select(Function(p) p.InnerText))
            Return String.Join("|", paras)
        End Using
    End Function

    <Fact>
    Public Sub Explore()
        Dim file = MakeDocx("a.docx")
        Dim media = Path.Combine(Folder, "media-a")
        Dim doc = WordHtmlDocument.Open(file, New WordOpenOptions With {.MediaFolder = media})
        Console.WriteLine(doc.Html)
        Console.WriteLine(TextOf(file))
        Dim r = doc.Save(doc.Html.Replace("First point", "First changed point"), Path.Combine(Folder, "b.docx"), New WordSaveOptions With {.BaseFolder = media})
        Console.WriteLine(r.Succeeded & " " & r.Message)
        Console.WriteLine(TextOf(Path.Combine(Folder, "b.docx")))
    End Sub
    <Fact>
    Public Sub ExploreLegacy()
        Dim file = MakeDocx("old.docx")
        Dim doc = Path.Combine(Folder, "old.doc")
        IO.File.Move(file, doc)
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Console.WriteLine("available " & WordDoc.IsWordAvailable & " " & sw.ElapsedMilliseconds)
        Dim problem As String = Nothing
        Dim failure As LegacyFailure
        Using older = LegacyWordDocument.TryOpen(doc, problem, failure)
            Console.WriteLine("problem " & problem & " " & failure.ToString())
            Dim r = older.Save(older.Html.Replace("Second point", "Second changed point"), New WordSaveOptions With {.BackupFolder = Path.Combine(Folder, "bak")})
            Console.WriteLine(r.Succeeded & " " & r.Message & " " & r.BackupPath)
        End Using
        Console.WriteLine(TextOf(doc))
        Dim tags = WordTags.Read(doc)
        Console.WriteLine(tags.Format & " " & String.Join(";", tags.Tags.Select(Function(t) t.Key & "=" & t.Value)) & " / " & String.Join(";", tags.Facts.Select(Function(f) f.Caption & "=" & f.Value)))
        Dim w = WordTags.Write(doc, {New WordTag With {.Key = "title", .Value = "Old one"}, WordTag.Custom("Client", TagKind.Number, "42")}, StampPolicy.WordLike, "", Path.Combine(Folder, "bak"))
        Console.WriteLine(w.Succeeded & " " & w.Message)
        tags = WordTags.Read(doc)
        Console.WriteLine(tags.Format & " " & String.Join(";", tags.Tags.Select(Function(t) t.Key & "=" & t.Value)))
        Console.WriteLine(String.Join(";", WordDoc.CountsWithWord({doc})(doc).Select(Function(k) k.Key & "=" & k.Value)))
        Console.WriteLine(WordDoc.TextWithWord(doc, problem))
    End Sub
End Class
