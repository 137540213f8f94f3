Imports System.IO

Namespace WordHtml

    ''' <summary>
    ''' A .docx opened as one HTML page for the editor, and that page written back into the .docx.
    ''' The package as read stays in hand: every save is built from it, so what the editor does
    ''' not show comes back as it was, and a paragraph the editor did not touch keeps its XML.
    ''' </summary>
    Public NotInheritable Class WordHtmlDocument

        Private ReadOnly Side As WordSide

        ''' <summary>The document as one HTML page.</summary>
        Public ReadOnly Property Html As String

        ''' <summary>The document's paragraph styles, for the editor's style list.</summary>
        Public ReadOnly Property ParagraphStyles As List(Of WordStyleInfo)

        ''' <summary>The .docx that saves go to. Starts as the opened path; see <see cref="MovedTo"/>.</summary>
        Public ReadOnly Property SourcePath As String

        Private Sub New(opened As WordSide, page As String, styles As List(Of WordStyleInfo))
            Side = opened
            Html = page
            ParagraphStyles = styles
            _SourcePath = opened.OriginalPath
        End Sub

        ''' <summary>Reads a .docx into HTML. Pictures go into the options' media folder, or
        ''' into the page itself when there is none.</summary>
        Public Shared Function Open(path As String, Optional options As WordOpenOptions = Nothing) As WordHtmlDocument
            Dim pkg As New DocxPackage(path)
            Dim side As New WordSide With {.Package = pkg, .OriginalPath = path, .OriginalHash = pkg.Hash}
            side.MainPart = pkg.MainPartName()
            side.Document = pkg.Xml(side.MainPart)
            If side.Document Is Nothing Then Throw New InvalidDataException(IO.Path.GetFileName(path) & " has no document part, so it is not a Word document.")
            side.RelsAtOpen = pkg.RelsOf(side.MainPart)
            ' The check of the original runs meanwhile; a save only counts the trouble it adds.
            side.Baseline = Task.Run(Function() New HashSet(Of String)(SafeSave.Problems(New MemoryStream(pkg.RawBytes))))

            Dim writer As New HtmlWriter(pkg, side, options)
            Dim page As String = writer.Convert()

            ' Each block's signature and text as shown, so a save knows what the editor left alone.
            Dim shown = HtmlCanon.Parse(page)
            For Each b In shown.Body.QuerySelectorAll("p,h1,h2,h3,h4,h5,h6,li")
                Dim u As Unit = Nothing
                Dim key As String = b.GetAttribute("data-w")
                If key Is Nothing OrElse Not side.Units.TryGetValue(key, u) Then Continue For
                u.Sig = HtmlCanon.SigOf(b)
                u.Text = HtmlCanon.OwnText(b)
                side.BlockOrder.Add(key)
            Next
            side.OpenSig = HtmlCanon.BodySig(shown.Body)

            Dim settingsPart = pkg.RelatedPart(side.MainPart, RelSettings)
            Dim settings = If(settingsPart <> "", pkg.Xml(settingsPart), Nothing)
            side.TrackChanges = settings IsNot Nothing AndAlso Toggle(settings.Root.Element(W + "trackRevisions")) = 1
            side.HasWords = side.Document.Root.Descendants(W + "t").Any(Function(t) t.Value.Trim() <> "")

            Return New WordHtmlDocument(side, page, writer.ParagraphStyles)
        End Function

        ''' <summary>True when the document holds no words at all.</summary>
        Public ReadOnly Property IsBlank As Boolean
            Get
                Return Not Side.HasWords
            End Get
        End Property

        ''' <summary>True when Word tracks changes in this document.</summary>
        Public ReadOnly Property TrackChangesOn As Boolean
            Get
                Return Side.TrackChanges
            End Get
        End Property

        ''' <summary>The document was moved: later saves go to the new path.</summary>
        Public Sub MovedTo(newPath As String)
            _SourcePath = newPath
            Side.Package.Path = newPath
        End Sub

        ''' <summary>True when the page is, as far as the document goes, the one last read or saved.</summary>
        Public Function IsUnchanged(editedHtml As String) As Boolean
            Return HtmlCanon.BodySig(HtmlCanon.Parse(editedHtml).Body) = Side.OpenSig
        End Function

        ''' <summary>
        ''' Writes the edited page, and the tag changes of the options, as a .docx at
        ''' <paramref name="targetPath"/>. The original is checked, and backed up when it is
        ''' written over, before anything is replaced.
        ''' </summary>
        Public Function Save(editedHtml As String, targetPath As String, Optional options As WordSaveOptions = Nothing) As WordWriteResult
            options = If(options, New WordSaveOptions())
            Dim changes As List(Of WordTag) = If(options.TagChanges, Enumerable.Empty(Of WordTag)()).ToList()
            Dim sameFile As Boolean = String.Equals(Path.GetFullPath(targetPath), Path.GetFullPath(SourcePath), StringComparison.OrdinalIgnoreCase)
            If sameFile AndAlso changes.Count = 0 AndAlso Not options.ForceRebuild AndAlso IsUnchanged(editedHtml) Then
                Return New WordWriteResult(True, "Nothing has been changed.", True, "")
            End If
            Try
                ' A document changed on disk since it was read here is not written over.
                If sameFile AndAlso File.Exists(targetPath) AndAlso
                   DocxPackage.HashOf(DocxPackage.ReadShared(targetPath)) <> If(Side.LastWrittenHash <> "", Side.LastWrittenHash, Side.OriginalHash) Then
                    Return New WordWriteResult(False, "The document was changed by another program after it was opened here, so it was left as it was.", False, "")
                End If
                Dim page = HtmlCanon.Parse(editedHtml)
                Dim sig As String = HtmlCanon.BodySig(page.Body)
                Side.Diagnostics.Clear()
                Dim reader As New HtmlReader(Side.Package, Side, page, options)
                Dim main = reader.Build()
                ' Every save starts from the package as read, so the tags of earlier saves go again.
                Dim tags As New TagEdit(Side.Package, reader.Parts)
                tags.Apply(Side.PendingTags.Values.Concat(changes).ToList())
                tags.Stamp(options.Stamp, options.AuthorName)
                tags.Commit()
                reader.Parts.Flush()
                reader.Parts.Output(Side.MainPart) = DocxPackage.ToBytes(main)
                Dim result = SafeSave.Commit(Side.Package, reader.Parts.Output, targetPath, options.BackupFolder, Side.Baseline?.Result)
                If Not result.Succeeded OrElse Not sameFile Then Return result
                Side.LastWrittenHash = DocxPackage.HashOf(DocxPackage.ReadShared(targetPath))
                Side.OpenSig = sig
                For Each t In changes : Side.PendingTags(t.Key) = t.Copy() : Next
                If Side.Diagnostics.Count = 0 Then Return result
                Return New WordWriteResult(True, String.Join(" ", Side.Diagnostics), False, result.BackupPath)
            Catch ex As Exception
                Return New WordWriteResult(False, "The document could not be saved, and the original was left as it was: " & ex.Message, False, "")
            End Try
        End Function

    End Class

End Namespace
