Imports System.IO

Namespace WordHtml

    ''' <summary>
    ''' Wraps a .docx-based WordHtmlDocument around a .doc and owns the temporary work folder it
    ''' lives in.
    ''' </summary>
    Public NotInheritable Class LegacyWordDocument
        Implements IDisposable


        Private ReadOnly Folder As String

        ''' <summary>
        ''' The original <c>.doc</c> path, fixed when the document is opened.
        ''' </summary>
        Private ReadOnly Pristine As String

        ''' <summary>Whether a save has written the .doc, after which the opened page no longer says what it holds.</summary>
        Private Written As Boolean

        Public ReadOnly Property Inner As WordHtmlDocument

        Private _SourcePath As String

        ''' <summary>
        ''' The .doc currently aimed at. Starts as the opened path and can be moved with <see cref="MovedTo"/>; it is written
        ''' back in place via <c>File.Replace</c>.
        ''' </summary>
        Public Property SourcePath As String
            Get
                Return _SourcePath
            End Get
            Private Set(value As String)
                _SourcePath = value
            End Set
        End Property

        ''' <summary>
        ''' Only retargets later saves. No file is moved here, and Pristine keeps the opened path.
        ''' </summary>
        Public Sub MovedTo(newPath As String)

            SourcePath = newPath

        End Sub

        ''' <remarks>
        ''' The wrapper owns the temp work folder <paramref name="folder"/>. Its <see cref="Inner"/> works from the
        ''' converted .docx; <paramref name="path"/> is the original .doc.
        ''' </remarks>
        Private Sub New(path As String, folder As String, inner As WordHtmlDocument)

            _SourcePath = path
            Me.Folder = folder
            Me.Inner = inner
            Pristine = path

        End Sub

        ''' <inheritdoc cref="WordHtmlDocument.Html" />
        Public ReadOnly Property Html As String
            Get
                Return Inner.Html
            End Get
        End Property

        ''' <summary>
        ''' Opens a legacy .doc: converts it (through Word) to a .docx, then builds a <see cref="WordHtmlDocument"/>
        ''' from that .docx, exactly as for a modern .docx.
        ''' </summary>
        ''' <remarks>
        ''' The .docx is named "opened.docx" in a temporary work folder (rather than beside the original), to avoid any name
        ''' clash with a sibling (say a "Document.doc" with its own "Document.docx"). On any problem it returns Nothing with a
        ''' plain message and sets <paramref name="failure"/>; on success it returns the wrapper with
        ''' <see cref="SourcePath"/> set to the original .doc.
        ''' </remarks>
        Public Shared Function TryOpen(path As String,
                                        ByRef problem As String,
                                        ByRef failure As LegacyFailure,
                                        Optional options As WordOpenOptions = Nothing) As LegacyWordDocument

            problem = ""
            failure = LegacyFailure.None

            ' The first 8 of the Guid's 32 hex digits keep separate opens in separate folders.
            Dim folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "wordhtml-" & Guid.NewGuid().ToString("N").Substring(0, 8))

            Directory.CreateDirectory(folder)

            Dim converted = System.IO.Path.Combine(folder, "opened.docx")

            Dim conversion = WordDoc.ConvertWithWord(path, converted, WordFormat.Docx)

            If Not conversion.Succeeded Then
                problem = conversion.Message

                ' WordMissing is checked before HasMacros, so it wins if both are reported.
                failure = If(conversion.WordMissing, LegacyFailure.WordMissing,
                                  If(conversion.HasMacros, LegacyFailure.HasMacros,
                                   LegacyFailure.Other))

                ' Cleanup errors are swallowed so the conversion message is what the caller sees.
                Try : Directory.Delete(folder, True) : Catch : End Try

                Return Nothing

            End If

            Try

                ' On success the wrapper takes over the folder, and Dispose removes it.
                Return New LegacyWordDocument(path, folder, WordHtmlDocument.Open(converted, options))

            Catch ex As Exception

                problem = ex.Message

                failure = LegacyFailure.Other

                Try : Directory.Delete(folder, True) : Catch : End Try

                Return Nothing

            End Try

        End Function

        ''' <inheritdoc cref="WordHtmlDocument.Save" />
        Public Function Save(editedHtml As String, Optional options As WordSaveOptions = Nothing) As WordWriteResult

            options = If(options, New WordSaveOptions())

            ' Skips all work only when there are no tag changes, no forced rebuild and the HTML is
            ' unchanged from the .doc as opened and never since written. The file is then left
            ' untouched and no backup is made.
            If Not Written AndAlso Not (options.TagChanges IsNot Nothing AndAlso options.TagChanges.Any()) AndAlso Not options.ForceRebuild AndAlso Inner.IsUnchanged(editedHtml) Then
                Return New WordWriteResult(True, "Nothing has been changed.", True, "")
            End If

            Dim docx = System.IO.Path.Combine(Folder, "saved.docx")
            Dim doc = System.IO.Path.Combine(Folder, "saved.doc")

            ' Clears the output of an earlier save in the same folder, so each save's output is
            ' freshly written.
            If File.Exists(docx) Then File.Delete(docx)
            If File.Exists(doc) Then File.Delete(doc)

            ' BackupFolder is not passed on. It is used only below, for the backup of the .doc
            ' itself.
            Dim opts As New WordSaveOptions With {.ForceRebuild = options.ForceRebuild, .AuthorName = options.AuthorName, .BaseFolder = options.BaseFolder, .Stamp = options.Stamp, .TagChanges = options.TagChanges}

            Dim built = Inner.Save(editedHtml, docx, opts)

            If Not built.Succeeded Then Return built

            Dim fileConv = WordDoc.ConvertWithWord(docx, doc, WordFormat.Doc97)

            ' Nothing has been written to SourcePath yet, so the original is intact.
            If Not fileConv.Succeeded Then
                Return New WordWriteResult(False,
                                "Word could not write the .doc, and the original was left as it was: " & fileConv.Message,
                                False, "")
            End If

            ' File.Replace works within one volume, so saved.doc goes in a copy beside the .doc.
            Dim near = SourcePath & "." & Guid.NewGuid().ToString("N").Substring(0, 8) & ".tmp"
            Try
                ' The backup comes first. If it throws, Replace is never reached and the original
                ' stays as it was.
                Dim bak = SafeSave.MakeBackup(SourcePath, options.BackupFolder)
                File.Copy(doc, near)
                ' File.Replace needs SourcePath to exist and consumes the copy. Any failure lands
                ' in the catch below.
                File.Replace(near, SourcePath, Nothing)
                Written = True
                Return New WordWriteResult(True, "", False, bak)
            Catch ex As Exception
                Try : File.Delete(near) : Catch : End Try
                Return New WordWriteResult(False, "The .doc could not be replaced, and the original was left as it was: " & ex.Message, False, "")
            End Try

        End Function

        ''' <summary> Remove the temporary work folder, which belongs here, not to whoever holds the document. </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Dispose never throws; a locked folder is simply left behind.
            Try
                Directory.Delete(Folder, True)
            Catch
            End Try
        End Sub

    End Class

End Namespace
