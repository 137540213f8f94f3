Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Namespace WordHtml
''' <summary>
''' Writes a minimal, valid, empty .docx file: a main-document part holding one
''' empty paragraph and a US Letter single-column section, a styles part with
''' document defaults and a <c>Normal</c> style, and the package's core properties
''' (created/modified time and, when given, the author).
''' </summary>
Public NotInheritable Class BlankDocument
   ''' <summary>
   ''' Only shared members are used, so the class cannot be instantiated.
   ''' </summary>
   Private Sub New()
   End Sub

   ''' <summary>
   ''' Creates a blank .docx at <paramref name="path"/> (replacing any existing file),
   ''' stamped with the current UTC time as created/modified and recording
   ''' <paramref name="author"/> as creator/last-modified-by (omitted when blank).
   ''' </summary>
   Public Shared Sub Create(path As String, author As String)
      ' Any existing file is deleted first, so the package is always built from nothing.
      If IO.File.Exists(path) Then IO.File.Delete(path)

      Using doc As WordprocessingDocument = WordprocessingDocument.Create(
            path, WordprocessingDocumentType.Document)

         ' Page sizes and margins below are in twentieths of a point: 12240 x 15840 is 8.5 x 11
         ' inches, 1440 is one inch and 720 half an inch.
         Dim mainPart As MainDocumentPart = doc.AddMainDocumentPart()

         ' document.xml: a single empty paragraph, then a US Letter single-column
         ' section with one-inch margins.
         mainPart.Document = New Document(
            New Body(
               New Paragraph(),
               New SectionProperties(
                  New PageSize() With {.Width = 12240UI, .Height = 15840UI},
                  New PageMargin() With {.Top = 1440, .Right = 1440UI,
                     .Bottom = 1440, .Left = 1440UI, .Header = 720UI, .Footer = 720UI,
                     .Gutter = 0UI})))

         ' A styles part with the document defaults and a Normal style.
         Dim stylePart As StyleDefinitionsPart = mainPart.AddNewPart(Of StyleDefinitionsPart)()
         ' Font sizes are half-points, so "22" is 11 pt. Spacing After 160 is 8 pt, and an Auto
         ' line of 259 is in 240ths of a line, about 1.08 lines.
         stylePart.Styles = New Styles(
            New DocDefaults(
               New RunPropertiesDefault(
                  New RunPropertiesBaseStyle(
                     New RunFonts With {.Ascii = "Calibri", .HighAnsi = "Calibri",
                        .EastAsia = "Calibri", .ComplexScript = "Times New Roman"},
                     New FontSize With {.Val = "22"},
                     New FontSizeComplexScript With {.Val = "22"})),
               New ParagraphPropertiesDefault(
                  New ParagraphPropertiesBaseStyle(
                     New SpacingBetweenLines() With {.After = "160", .Line = "259",
                        .LineRule = LineSpacingRuleValues.Auto}))),
            New Style(
               New StyleName() With {.Val = "Normal"},
               New PrimaryStyle()) With {
                  .Type = StyleValues.Paragraph, .StyleId = "Normal", .[Default] = True})

         ' Core package properties: created/modified time and the author as
         ' creator/last-modified-by.
         Dim nowUtc As Date = Date.UtcNow
         ' Created and Modified share one timestamp, so a new file shows no gap between them.
         doc.PackageProperties.Created = nowUtc
         doc.PackageProperties.Modified = nowUtc
         ' A null, empty or whitespace author leaves both properties unset rather than writing
         ' empty values.
         If Not String.IsNullOrWhiteSpace(author) Then
            doc.PackageProperties.Creator = author
            doc.PackageProperties.LastModifiedBy = author
         End If

         ' The package itself is written out when the Using block disposes it.
         mainPart.Document.Save()
      End Using
   End Sub
End Class
End Namespace
