' Stand-in for Microsoft Word's automation object, ProgID "Word.Application", which FenreVel's
' WordHtml drives late-bound (by member name) to read and convert Word 97-2003 documents. Word
' and COM are not here: the class carries Word's ProgID, so CreateObject makes it instead.
' It holds only the members the program calls. It reads and writes Office Open XML packages
' (.docx, and a .doc that is one inside) through DocumentFormat.OpenXml; a Word 97-2003 binary
' document it cannot read and refuses, as Word refuses a file it cannot open. Saving in any
' format writes the package as it is.
Imports System.IO
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports VT = DocumentFormat.OpenXml.VariantTypes
Imports Custom = DocumentFormat.OpenXml.CustomProperties
Imports Extended = DocumentFormat.OpenXml.ExtendedProperties

Namespace WordStandIn

    ''' <summary>Word itself: its settings, its open documents, and Quit.</summary>
    <ProgId("Word.Application")>
    Public Class WordApplication
        Public Property Visible As Boolean
        ''' <summary>
        ''' DisplayAlerts and AutomationSecurity are only stored and start at 0, and nothing here
        ''' reads them, whereas Word starts DisplayAlerts at -1 (all alerts) and acts on both
        ''' settings.
        ''' </summary>
        Public Property DisplayAlerts As Integer
        Public Property AutomationSecurity As Integer
        Public ReadOnly Property Options As New WordOptions()
        Public ReadOnly Property Documents As New WordDocuments()

        ''' <summary>Closes every open document; SaveChanges as Close takes it.</summary>
        Public Sub Quit(SaveChanges As Object)
            ' Word's Quit also ends Word itself; here only the open documents are closed, and this
            ' object stays usable afterwards.
            For Each d In Documents.Open_.ToList()
                d.Close(SaveChanges)
            Next
        End Sub
    End Class

    Public Class WordOptions
        Public Property ConfirmConversions As Boolean
        Public Property SaveInterval As Integer
    End Class

    Public Class WordDocuments
        Friend ReadOnly Open_ As New List(Of WordDocument)

        ''' <summary>
        ''' Only FileName and ReadOnly are used here; ConfirmConversions, AddToRecentFiles, Visible
        ''' and NoEncodingDialog are ignored, whereas Word acts on each of them.
        ''' </summary>
        Public Function Open(FileName As Object, ConfirmConversions As Object, [ReadOnly] As Object, AddToRecentFiles As Object, Visible As Object, NoEncodingDialog As Object) As WordDocument
            Dim path As String = CStr(FileName)
            If Not File.Exists(path) Then Throw New COMException("This file could not be found. (" & path & ")")
            Dim d As New WordDocument(Me, path, CBool([ReadOnly]))
            Open_.Add(d)
            Return d
        End Function
    End Class

    ''' <summary>One open document, held in memory as its package.</summary>
    Public Class WordDocument
        Private ReadOnly Owner As WordDocuments
        Private ReadOnly FullName As String
        Private ReadOnly IsReadOnly As Boolean
        Private ReadOnly Bytes As MemoryStream
        Friend Package As WordprocessingDocument

        Friend Sub New(from As WordDocuments, path As String, readOnly_ As Boolean)
            Owner = from
            FullName = path
            IsReadOnly = readOnly_
            Bytes = New MemoryStream()
            Bytes.Write(File.ReadAllBytes(path), 0, CInt(New FileInfo(path).Length))
            Try
                Package = WordprocessingDocument.Open(Bytes, True)
                If Package.MainDocumentPart?.Document?.Body Is Nothing Then Throw New InvalidDataException("no document body")
            Catch ex As Exception
                Throw New COMException("Word cannot read " & IO.Path.GetFileName(path) & ": only Office Open XML documents can be opened here (" & ex.Message & ").")
            End Try
        End Sub

        Private ReadOnly Property Body As Body
            Get
                Return Package.MainDocumentPart.Document.Body
            End Get
        End Property

        Public ReadOnly Property HasVBProject As Boolean
            Get
                Return Package.MainDocumentPart.VbaProjectPart IsNot Nothing
            End Get
        End Property

        ''' <summary>The text, each paragraph ended by a carriage return as Word gives it.</summary>
        Public ReadOnly Property Content As New WordRange(Me)

        Public ReadOnly Property Paragraphs As WordCount
            Get
                Return New WordCount(Body.Descendants(Of Paragraph)().Count())
            End Get
        End Property
        Public ReadOnly Property Comments As WordCount
            Get
                Dim part = Package.MainDocumentPart.WordprocessingCommentsPart
                Return New WordCount(If(part?.Comments Is Nothing, 0, part.Comments.Elements(Of Comment)().Count()))
            End Get
        End Property
        Public ReadOnly Property Footnotes As WordCount
            Get
                Return New WordCount(Body.Descendants(Of FootnoteReference)().Count())
            End Get
        End Property
        Public ReadOnly Property Endnotes As WordCount
            Get
                Return New WordCount(Body.Descendants(Of EndnoteReference)().Count())
            End Get
        End Property
        Public ReadOnly Property Revisions As WordCount
            Get
                Return New WordCount(Body.Descendants().Count(Function(e) e.LocalName = "ins" OrElse e.LocalName = "del" OrElse e.LocalName = "moveFrom" OrElse e.LocalName = "moveTo"))
            End Get
        End Property
        Public ReadOnly Property Tables As WordCount
            Get
                Return New WordCount(Body.Descendants(Of Table)().Count(Function(t) Not t.Ancestors(Of Table)().Any()))
            End Get
        End Property
        Public ReadOnly Property Hyperlinks As WordCount
            Get
                Return New WordCount(Body.Descendants(Of Hyperlink)().Count())
            End Get
        End Property
        Public ReadOnly Property InlineShapes As WordCount
            Get
                Return New WordCount(Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline)().Count())
            End Get
        End Property
        Public ReadOnly Property Bookmarks As WordCount
            Get
                ' Word leaves out its hidden bookmarks, whose names start with "_".
                Return New WordCount(Body.Descendants(Of BookmarkStart)().Count(Function(b) Not If(b.Name?.Value, "_").StartsWith("_")))
            End Get
        End Property
        Public ReadOnly Property Fields As WordCount
            Get
                Return New WordCount(Body.Descendants(Of SimpleField)().Count() + Body.Descendants(Of FieldChar)().Count(Function(f) f.FieldCharType IsNot Nothing AndAlso f.FieldCharType.Value = FieldCharValues.Begin))
            End Get
        End Property

        Public ReadOnly Property BuiltInDocumentProperties As New BuiltInProperties(Me)
        Public ReadOnly Property CustomDocumentProperties As New CustomProperties(Me)

        Public Sub Save()
            If IsReadOnly Then Throw New COMException("This document is read-only, so it cannot be saved under its own name.")
            WriteTo(FullName)
        End Sub

        ''' <summary>Writes the document as it now stands to FileName.</summary>
        Public Sub SaveAs2(FileName As Object, FileFormat As Object, AddToRecentFiles As Object)
            WriteTo(CStr(FileName))
        End Sub

        Private Sub WriteTo(path As String)
            Package.Save()
            File.WriteAllBytes(path, Bytes.ToArray())
        End Sub

        ''' <summary>SaveChanges: -1 saves first, 0 and anything else closes without saving.</summary>
        Public Sub Close(SaveChanges As Object)
            If SaveChanges IsNot Nothing AndAlso CInt(SaveChanges) = -1 Then Save()
            Package.Dispose()
            Owner.Open_.Remove(Me)
        End Sub
    End Class

    ''' <summary>A document's content, as far as its text goes.</summary>
    Public Class WordRange
        Private ReadOnly Doc As WordDocument
        Friend Sub New(d As WordDocument)
            Doc = d
        End Sub
        Public ReadOnly Property Text As String
            Get
                Return String.Concat(Doc.Package.MainDocumentPart.Document.Body.Descendants(Of Paragraph)().Select(Function(p) p.InnerText & vbCr))
            End Get
        End Property
    End Class

    ''' <summary>A collection that is only counted.</summary>
    Public Class WordCount
        Public ReadOnly Property Count As Integer
        Friend Sub New(n As Integer)
            Count = n
        End Sub
    End Class

    ''' <summary>One document property: Value, and for a custom one its Name, Type and Delete.</summary>
    Public Class WordProperty
        Private ReadOnly Getter As Func(Of Object)
        Private ReadOnly Setter As Action(Of Object)
        Private ReadOnly Remover As Action
        Public ReadOnly Property Name As String
        ''' <summary>Word's kinds: 1 number, 2 yes/no, 3 date, 4 text, 5 float.</summary>
        Public ReadOnly Property Type As Integer
        Friend Sub New(propertyName As String, kind As Integer, read As Func(Of Object), write As Action(Of Object), Optional drop As Action = Nothing)
            Name = propertyName
            Type = kind
            Getter = read
            Setter = write
            Remover = drop
        End Sub
        Public Property Value As Object
            Get
                Return Getter()
            End Get
            Set(v As Object)
                If Setter Is Nothing Then Throw New COMException("The property " & Name & " cannot be set.")
                Setter(v)
            End Set
        End Property
        Public Sub Delete()
            Remover()
        End Sub
    End Class

    ''' <summary>The builtin properties by Word's names: the package's core properties and the
    ''' extended ones of app.xml.</summary>
    Public Class BuiltInProperties
        Private ReadOnly Doc As WordDocument
        Friend Sub New(d As WordDocument)
            Doc = d
        End Sub

        Private Function App(make As Boolean) As Extended.Properties
            Dim part = Doc.Package.ExtendedFilePropertiesPart
            If part Is Nothing AndAlso make Then
                part = Doc.Package.AddExtendedFilePropertiesPart()
                part.Properties = New Extended.Properties()
            End If
            Return part?.Properties
        End Function

        Private Function AppText(name As String) As Object
            Return App(False)?.ChildElements.FirstOrDefault(Function(e) e.LocalName = name)?.InnerText
        End Function

        Private Sub SetAppText(name As String, value As Object)
            Dim props = App(True)
            Dim el = props.ChildElements.FirstOrDefault(Function(e) e.LocalName = name)
            If el Is Nothing Then
                el = If(name = "Company", New Extended.Company(), If(name = "Manager", CType(New Extended.Manager(), OpenXmlElement), New Extended.HyperlinkBase()))
                props.AppendChild(el)
            End If
            CType(el, OpenXmlLeafTextElement).Text = CStr(value)
        End Sub

        Private Shared Function Local(d As Date?) As Object
            If Not d.HasValue Then Return Nothing
            Return Date.SpecifyKind(d.Value.ToLocalTime(), DateTimeKind.Unspecified)
        End Function

        ''' <summary>
        ''' Only a name is taken: a number is turned into its text, matches no case and throws,
        ''' whereas Word also accepts a builtin property's index.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As WordProperty
            Get
                Dim p = Doc.Package.PackageProperties
                Dim name As String = CStr(Index)
                Select Case name.ToLowerInvariant()
                    Case "title" : Return New WordProperty(name, 4, Function() p.Title, Sub(v) p.Title = CStr(v))
                    Case "subject" : Return New WordProperty(name, 4, Function() p.Subject, Sub(v) p.Subject = CStr(v))
                    Case "author" : Return New WordProperty(name, 4, Function() p.Creator, Sub(v) p.Creator = CStr(v))
                    Case "keywords" : Return New WordProperty(name, 4, Function() p.Keywords, Sub(v) p.Keywords = CStr(v))
                    Case "comments" : Return New WordProperty(name, 4, Function() p.Description, Sub(v) p.Description = CStr(v))
                    Case "category" : Return New WordProperty(name, 4, Function() p.Category, Sub(v) p.Category = CStr(v))
                    Case "content status" : Return New WordProperty(name, 4, Function() p.ContentStatus, Sub(v) p.ContentStatus = CStr(v))
                    Case "last author" : Return New WordProperty(name, 4, Function() p.LastModifiedBy, Nothing)
                    Case "revision number" : Return New WordProperty(name, 4, Function() p.Revision, Nothing)
                    Case "creation date" : Return New WordProperty(name, 3, Function() Local(p.Created), Nothing)
                    Case "last save time" : Return New WordProperty(name, 3, Function() Local(p.Modified), Nothing)
                    Case "last print date" : Return New WordProperty(name, 3, Function() Local(p.LastPrinted), Nothing)
                    Case "company", "manager", "hyperlink base"
                        Dim el = If(name.ToLowerInvariant() = "hyperlink base", "HyperlinkBase", CultureInfo.InvariantCulture.TextInfo.ToTitleCase(name.ToLowerInvariant()))
                        Return New WordProperty(name, 4, Function() AppText(el), Sub(v) SetAppText(el, v))
                    Case "template" : Return New WordProperty(name, 4, Function() AppText("Template"), Nothing)
                    Case "application name" : Return New WordProperty(name, 4, Function() AppText("Application"), Nothing)
                    ' These counts come back as the text stored in app.xml, or Nothing when it is
                    ' absent, not as the number Word gives.
                    Case "number of pages" : Return New WordProperty(name, 1, Function() AppText("Pages"), Nothing)
                    Case "number of words" : Return New WordProperty(name, 1, Function() AppText("Words"), Nothing)
                    Case "number of characters" : Return New WordProperty(name, 1, Function() AppText("Characters"), Nothing)
                    Case "number of lines" : Return New WordProperty(name, 1, Function() AppText("Lines"), Nothing)
                    Case "number of paragraphs" : Return New WordProperty(name, 1, Function() AppText("Paragraphs"), Nothing)
                End Select
                Throw New COMException("Word has no builtin property named " & name & ".")
            End Get
        End Property
    End Class

    ''' <summary>The custom properties (custom.xml), counted from 1 as Word counts them.</summary>
    Public Class CustomProperties
        Private Const FormatId As String = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
        Private ReadOnly Doc As WordDocument
        Friend Sub New(d As WordDocument)
            Doc = d
        End Sub

        Private Function All() As List(Of Custom.CustomDocumentProperty)
            Dim part = Doc.Package.CustomFilePropertiesPart
            If part?.Properties Is Nothing Then Return New List(Of Custom.CustomDocumentProperty)
            Return part.Properties.Elements(Of Custom.CustomDocumentProperty)().ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property

        ''' <summary>
        ''' Only a position from 1 is taken: a name fails in CInt, whereas Word also finds a custom
        ''' property by its name.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As WordProperty
            Get
                Dim one = All()(CInt(Index) - 1)
                Dim v = one.FirstChild
                Dim kind As Integer = If(TypeOf v Is VT.VTBool, 2, If(TypeOf v Is VT.VTFileTime OrElse TypeOf v Is VT.VTDate, 3,
                    If(TypeOf v Is VT.VTInt32 OrElse TypeOf v Is VT.VTInteger, 1, If(TypeOf v Is VT.VTDouble OrElse TypeOf v Is VT.VTFloat, 5, 4))))
                ' A custom property gets no setter here, so setting its Value throws, whereas Word
                ' lets a custom property's Value be changed.
                Return New WordProperty(one.Name?.Value, kind, Function() ValueOf(kind, v), Nothing, Sub() one.Remove())
            End Get
        End Property

        Private Shared Function ValueOf(kind As Integer, v As OpenXmlElement) As Object
            Dim text As String = If(v Is Nothing, "", v.InnerText)
            Select Case kind
                Case 1 : Return Integer.Parse(text, CultureInfo.InvariantCulture)
                Case 5 : Return Double.Parse(text, CultureInfo.InvariantCulture)
                Case 2 : Return text = "1" OrElse text.ToLowerInvariant() = "true"
                Case 3 : Return Date.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal).ToLocalTime()
                Case Else : Return text
            End Select
        End Function

        ''' <summary>
        ''' LinkToContent is ignored here, whereas Word links the property to content in the
        ''' document when it is True.
        ''' </summary>
        Public Function Add(Name As Object, LinkToContent As Object, Type As Object, Value As Object) As WordProperty
            Dim part = Doc.Package.CustomFilePropertiesPart
            If part Is Nothing Then
                part = Doc.Package.AddCustomFilePropertiesPart()
                part.Properties = New Custom.Properties()
            End If
            Dim kind As Integer = CInt(Type)
            Dim v As OpenXmlElement
            Select Case kind
                Case 1 : v = New VT.VTInt32(CInt(Value).ToString(CultureInfo.InvariantCulture))
                Case 5 : v = New VT.VTDouble(CDbl(Value).ToString("R", CultureInfo.InvariantCulture))
                Case 2 : v = New VT.VTBool(If(CBool(Value), "true", "false"))
                Case 3 : v = New VT.VTFileTime(CDate(Value).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture))
                Case Else : v = New VT.VTLPWSTR(CStr(Value))
            End Select
            ' Property ids start at 2 and each new one takes the next.
            Dim pid As Integer = 1
            For Each p In part.Properties.Elements(Of Custom.CustomDocumentProperty)()
                pid = System.Math.Max(pid, If(p.PropertyId?.Value, 1))
            Next
            Dim one As New Custom.CustomDocumentProperty(v) With {.FormatId = FormatId, .PropertyId = pid + 1, .Name = CStr(Name)}
            part.Properties.AppendChild(one)
            Return New WordProperty(CStr(Name), kind, Function() ValueOf(kind, v), Nothing, Sub() one.Remove())
        End Function
    End Class

End Namespace
