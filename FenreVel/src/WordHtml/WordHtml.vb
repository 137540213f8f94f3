Imports System.IO

Namespace WordHtml

    ' =================================================================
    '  Microsoft Word, driven late.  The object comes from its ProgID
    '  (CreateObject) and every member
    '  is called by name (InvokeMember), so no Word library is
    '  referenced.  Documents are opened invisibly.
    ' =================================================================
    Friend NotInheritable Class WordSession
        Implements IDisposable

        Public App As Object

        ' Only our own Word process will be closed.
        Private ReadOnly Ours As New List(Of Process)
        Private ReadOnly Open_ As New List(Of Object)

        ''' <summary>
        ''' Arguments come in name/value pairs, such as "FileName", path, so the array must have an
        ''' even length. An odd count fails on the missing value before Word is called. Every value
        ''' is passed by name.
        ''' </summary>
        Public Shared Function Call_(target As Object, name As String, ParamArray ByVal named() As Object) As Object
            Dim ns As New List(Of String)()
            Dim vs As New List(Of Object)()
            For i = 0 To named.Length - 1 Step 2
                ns.Add(CStr(named(i)))
                vs.Add(named(i + 1))
            Next
            ' With no names, Nothing is passed instead of an empty array.
            Return target.GetType().InvokeMember(name, System.Reflection.BindingFlags.InvokeMethod, Nothing, target, vs.ToArray(), Nothing, Nothing, If(ns.Count = 0, CType(Nothing, String()), ns.ToArray()))
        End Function
        Public Shared Function Get_(target As Object, name As String, ParamArray ByVal args() As Object) As Object
            Return target.GetType().InvokeMember(name, System.Reflection.BindingFlags.GetProperty, Nothing, target, args)
        End Function
        Public Shared Sub Set_(target As Object, name As String, value As Object)
            target.GetType().InvokeMember(name, System.Reflection.BindingFlags.SetProperty, Nothing, target, New Object() {value})
        End Sub

        Public Sub New()
            ' Note the Word processes already running, so we know which one is ours.
            Dim existing = Process.GetProcessesByName("WINWORD")
            ' These IDs are taken before Word is created. Any WINWORD process that appears
            ' afterwards is counted as ours.
            Dim have As New HashSet(Of Integer)(existing.Select(Function(p) p.Id))

            App = CreateObject("Word.Application")

            For Each p In Process.GetProcessesByName("WINWORD")
                If Not have.Contains(p.Id) Then Ours.Add(p)
            Next

            ' Silence Word: no window, no dialogues.
            Call Set_(App, "Visible", False)
            Call Set_(App, "DisplayAlerts", 0) ' wdAlertsNone
            ' This is set before any document is opened, so that opening runs no macros.
            Call Set_(App, "AutomationSecurity", 3) ' macros disabled
            ' A failure on the options is swallowed so the session still starts.
            Try
                Dim opts = Get_(App, "Options")
                Set_(opts, "ConfirmConversions", False)
                ' No autosave.
                Set_(opts, "SaveInterval", 0)
            Catch ex As Exception
            End Try
        End Sub

        Public Function OpenDocument(path As String, readOnly_ As Boolean) As Object
            Dim doc = Call_(Get_(App, "Documents"), "Open", _
                "FileName", path, _
                 "ConfirmConversions", False, _
                 "ReadOnly", readOnly_, _
                 "AddToRecentFiles", False, _
                 "Visible", False, _
                 "NoEncodingDialog", True)
            ' Each opened document is kept so that Dispose can close it even when the caller did
            ' not.
            Open_.Add(doc)
            Return doc
        End Function

        Public Sub CloseDocument(doc As Object)
            Try
                ' wdDoNotSaveChanges = 0
                Call Call_(doc, "Close", "SaveChanges", 0)
            Catch ex As Exception
            End Try
            ' The document is forgotten even if Close failed, so Dispose will not try it again.
            Open_.Remove(doc)
            Try
                ' This drops every reference this process holds, so the document object must not
                ' be used after this.
                Runtime.InteropServices.Marshal.FinalReleaseComObject(doc)
            Catch ex As Exception
            End Try
        End Sub

        Public Shared Function HasMacros(doc As Object) As Boolean
            Try
                Return CBool(Get_(doc, "HasVBProject"))
            Catch ex As Exception
                ' Any failure reads as no macros, so the conversion goes ahead.
                Return False
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' This iterates over a copy, because CloseDocument removes each document from Open_.
            For Each d In Open_.ToList()
                CloseDocument(d)
            Next
            Try
                If App IsNot Nothing Then Call Call_(App, "Quit", "SaveChanges", 0) ' wdDoNotSaveChanges
            Catch ex As Exception
            End Try
            Try
                If App IsNot Nothing Then Runtime.InteropServices.Marshal.FinalReleaseComObject(App)
            Catch ex As Exception
            End Try
            App = Nothing
            ' If the COM quit does not end the process,
            ' take our own Word down.
            If Ours.Count = 1 Then
                Try
                    ' Word is only killed when exactly one new WINWORD appeared. With none, Word
                    ' joined a process that was already running. With several, another Word
                    ' started at the same moment and ours cannot be told apart. In both cases
                    ' nothing is killed. The wait is 8000 ms, 8 seconds.
                    If Not Ours(0).WaitForExit(8000) Then Ours(0).Kill()
                Catch ex As Exception
                End Try
            End If
        End Sub

    End Class
End Namespace

Namespace WordHtml

    ''' <summary>
    ''' Reading and converting Word documents through Microsoft Word.
    ''' </summary>
    Public NotInheritable Class WordDoc

        ''' <summary>
        ''' This class has only shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' True when Microsoft Word is installed here.  Probed late: a
        ''' machine without Word runs the program without it.
        ''' </summary>
        Public Shared ReadOnly Property IsWordAvailable() As Boolean
            Get
                Try
                    ' With False, an unregistered ProgID gives Nothing instead of throwing.
                    Return System.Type.GetTypeFromProgID("Word.Application", False) IsNot Nothing
                Catch ex As NotImplementedException
                    ' Without COM (Mono) the class of the program that carries the ProgID stands in.
                    Try : Return CreateObject("Word.Application") IsNot Nothing : Catch : Return False : End Try
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Converts a document to another Word format with Word itself.
        ''' </summary>
        Public Shared Function ConvertWithWord(ByVal sourcePath As String, ByVal targetPath As String, ByVal toFormat As WordFormat) As WordConversion
            If Not WordDoc.IsWordAvailable Then
                ' The third argument is True only when Word is missing. The fourth is True only
                ' when the document has macros.
                Return New WordConversion(False, "Microsoft Word is not installed on this computer.", True, False)
            End If
            If Not System.IO.File.Exists(sourcePath) Then
                Return New WordConversion(False, "The file " & sourcePath & " is not there.", False, False)
            End If
            '* Always open read-only: the user's document can never be
            '* changed, not even by accident.
            Dim session As WordSession = Nothing
            Try
                session = New WordSession()
                Dim doc = session.OpenDocument(sourcePath, True)
                '* A macro would be lost in a conversion.
                If WordSession.HasMacros(doc) Then
                    Return New WordConversion(False, "This document contains macros, which a conversion would remove.", False, True)
                End If
                '* Word reads and writes Word.
                Call WordSession.Call_(doc, "SaveAs2", _
                    "FileName", targetPath, _
                    "FileFormat", CInt(toFormat), _
                    "AddToRecentFiles", False)
                Return New WordConversion(True, "", False, False)
            Catch ex As Runtime.InteropServices.COMException
                Return New WordConversion(False, "Word could not convert " & Path.GetFileName(sourcePath) & ": " & ex.Message.Trim(), False, False)
            Catch ex As System.Reflection.TargetInvocationException
                ' InvokeMember wraps Word's error, so the inner message is shown when there is
                ' one.
                Dim inner As Exception = If(ex.InnerException, ex)
                Return New WordConversion(False, "Word could not convert " & Path.GetFileName(sourcePath) & ": " & inner.Message.Trim(), False, False)
            Catch ex As Exception
                Return New WordConversion(False, "Word could not convert " & Path.GetFileName(sourcePath) & ": " & ex.Message.Trim(), False, False)
            Finally
                ' This runs on the macro return too, so Word is always quit.
                If session IsNot Nothing Then session.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' An old Word 97-2003 .doc read as plain text with Microsoft Word.
        ''' Returns Nothing, with problem describing why, when it could not be read.
        ''' </summary>
        Public Shared Function TextWithWord(ByVal path As String, ByRef problem As String) As String
            problem = ""
            If Not WordDoc.IsWordAvailable Then
                problem = "Microsoft Word is not installed."
                Return Nothing
            End If
            '* Always open read-only: the user's document can never be changed.
            Dim session As WordSession = Nothing
            Try
                session = New WordSession()
                Dim doc = session.OpenDocument(path, True)
                Return CStr(WordSession.Get_(WordSession.Get_(doc, "Content"), "Text"))
            Catch ex As Exception
                Dim inner As Exception = If(TypeOf ex Is System.Reflection.TargetInvocationException, ex.InnerException, ex)
                ' With no inner exception, the outer message is used.
                problem = (If(inner Is Nothing, ex, inner)).Message.Trim()
                Return Nothing
            Finally
                If session IsNot Nothing Then session.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Many old Word 97-2003 .doc files read as plain text with Microsoft Word.
        ''' An un-openable file answers from its path with a string that starts with "!".
        ''' </summary>
        Public Shared Function TextsWithWord(ByVal paths As IEnumerable(Of String)) As Dictionary(Of String, String)
            ' Paths that differ only in case share one entry, and the last one wins.
            Dim results As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If Not WordDoc.IsWordAvailable Then
                For Each p In paths
                    results(p) = "!Microsoft Word is not installed."
                Next
                Return results
            End If
            '* No macro worry: macros are disabled in the session.
            Dim session As WordSession = Nothing
            Try
                session = New WordSession()
                ' One Word session serves every path.
                For Each p In paths
                    Try
                        Dim doc = session.OpenDocument(p, True)
                        Dim content = WordSession.Get_(doc, "Content")
                        results(p) = CStr(WordSession.Get_(content, "Text"))
                        ' Each document is closed before the next one opens. If a document fails,
                        ' it stays open until Dispose.
                        session.CloseDocument(doc)
                    Catch ex As Exception
                        Dim inner As Exception = If(TypeOf ex Is System.Reflection.TargetInvocationException, ex.InnerException, ex)
                        ' A leading "!" marks a failure, not the text.
                        results(p) = "!" & (If(inner Is Nothing, ex, inner)).Message.Trim()
                    End Try
                Next
            Finally
                If session IsNot Nothing Then session.Dispose()
            End Try
            Return results
        End Function

        ''' <summary>
        ''' Many old Word 97-2003 .doc files read as the count of each of their parts with Microsoft Word.
        ''' </summary>
        Public Shared Function CountsWithWord(ByVal paths As IEnumerable(Of String)) As Dictionary(Of String, Dictionary(Of String, Integer))
            Dim results As New Dictionary(Of String, Dictionary(Of String, Integer))(StringComparer.OrdinalIgnoreCase)
            If Not WordDoc.IsWordAvailable Then
                ' Without Word the result is empty, with no entry per path.
                Return results
            End If
            Dim session As WordSession = Nothing
            Try
                session = New WordSession()
                For Each p In paths
                    Dim tally As New Dictionary(Of String, Integer)()
                    Try
                        Dim doc = session.OpenDocument(p, True)
                        ' One by one, each a collection with a Count:
                        ' a part that resists the count gives -1 and the rest go on.
                        For Each kind In New String() {"Paragraphs", "Comments", "Footnotes", "Endnotes", "Revisions", "Tables", "Hyperlinks", "InlineShapes", "Bookmarks", "Fields"}
                            Try
                                ' A part that cannot be counted stores -1 and the other parts go
                                ' on.
                                tally(kind) = CInt(WordSession.Get_(WordSession.Get_(doc, kind), "Count"))
                            Catch ex As Exception
                                tally(kind) = -1 ' this part could not be counted.
                            End Try
                        Next
                        session.CloseDocument(doc)
                    Catch ex As Exception
                        ' A file that will not open gets only "error". A failure after counting
                        ' keeps the counts and adds "error".
                        tally("error") = 1
                    End Try
                    results(p) = tally
                Next
            Finally
                If session IsNot Nothing Then session.Dispose()
            End Try
            Return results
        End Function

    End Class

End Namespace

Namespace WordHtml
    ' =================================================================
    '  Word 97-2003 (.doc) builtin and custom document details: the
    '  builtin ones like Title, Subject and Author come from
    '  BuiltInDocumentProperties, the custom ones from
    '  CustomDocumentProperties.  Reading opens the document read-only;
    '  a change is saved back to the same file after a backup.
    ' =================================================================
    Friend NotInheritable Class WordDocTags
        ' Our tag key per builtin detail, with Word's property name.
        Private Shared ReadOnly Names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From { _
            {"title", "Title"}, {"subject", "Subject"}, {"author", "Author"}, _
            {"keywords", "Keywords"}, {"description", "Comments"}, {"category", "Category"}, _
            {"status", "Content status"}, {"company", "Company"}, {"manager", "Manager"}, _
            {"hyperlinkBase", "Hyperlink base"}}

        Private Shared Function Builtin(doc As Object, name As String) As String
            Try
                Dim value As Object = WordSession.Get_(WordSession.Get_(WordSession.Get_(doc, "BuiltInDocumentProperties"), "Item", name), "Value")
                If value Is Nothing Then Return ""
                ' Word hands back a Date with no kind, so it is read as local time. At UTC+2,
                ' 10:00 local becomes "…T08:00:00Z".
                If TypeOf value Is Date Then
                    ' dates as UTC in ISO form
                    Return CDate(value).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)
                End If
                Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                ' A missing detail and an empty one both read as "".
                Return "" ' this detail has no value yet in this doc.
            End Try
        End Function

        Private Shared Sub SetBuiltin(doc As Object, name As String, value As String)
            ' Every builtin detail is written as text. A detail Word refuses throws to Write's
            ' catch.
            WordSession.Set_(WordSession.Get_(WordSession.Get_(doc, "BuiltInDocumentProperties"), "Item", name), "Value", value)
        End Sub

        ' Reads the tags and facts of a single .doc through Word.
        Public Shared Function Read(path As String) As WordTagSet
            ' This throws rather than returning, unlike Write.
            If Not WordDoc.IsWordAvailable Then
                Throw New InvalidOperationException("Microsoft Word is not installed, so the tags of a Word 97-2003 document cannot be read.")
            End If
            Dim list As New List(Of WordTag)()
            Dim facts As New List(Of WordFact)()

            Dim session As WordSession = Nothing
            Try
                session = New WordSession()
                Dim doc = session.OpenDocument(path, True) ' read-only: reading changes nothing
                Dim propsRoot As Object

                ' Every key in WordTags.Standards must be in Names, or this lookup throws.
                For Each entry In WordTags.Standards
                    list.Add(New WordTag() With {.Key = entry.Key, .Caption = entry.Caption, .Value = Builtin(doc, Names(entry.Key))})
                Next
                ' the custom details come after the builtin ones
                propsRoot = WordSession.Get_(doc, "CustomDocumentProperties")
                ' Word's collections count from 1.
                For i = 1 To CInt(WordSession.Get_(propsRoot, "Count"))
                    Dim prop = WordSession.Get_(propsRoot, "Item", i)
                    Dim name As String = CStr(WordSession.Get_(prop, "Name"))
                    Dim mstype As Integer = CInt(WordSession.Get_(prop, "Type"))
                    Dim value As Object = Nothing
                    Try
                        ' A value that cannot be read stays Nothing. A number or text then reads
                        ' as "" and a yes/no as "false".
                        value = WordSession.Get_(prop, "Value")
                    Catch ex As Exception
                        ' a value Word cannot give stays Nothing.
                    End Try
                    ' Word sorts its details into kinds with numbers from 1 to 5:
                    ' anything not number, yes/no or date is read as text.
                    Select Case mstype
                        Case 1, 5 ' numbers and floats
                            list.Add(WordTag.Custom(name, TagKind.Number, Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
                        Case 2 ' yes/no
                            list.Add(WordTag.Custom(name, TagKind.YesNo, If(CBool(value), "true", "false")))
                        Case 3 ' date
                            list.Add(WordTag.Custom(name, TagKind.Date, _
                                DirectCast(value, Date).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)))
                        Case Else ' 4 is text, and so is the rest
                            list.Add(WordTag.Custom(name, TagKind.Text, Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
                    End Select
                Next

                ' -- the fact sheet --
                Dim fact = Sub(group As String, caption As String, comName As String)
                               Dim value As String = Builtin(doc, comName)
                               ' An empty value and "0" are both left out, so zero counts never
                               ' show as facts.
                               If value <> "" AndAlso value <> "0" Then
                                   facts.Add(New WordFact(group, caption, value))
                               End If
                           End Sub
                fact("Document", "Created", "Creation date")
                fact("Document", "Modified", "Last save time")
                fact("Document", "Last modified by", "Last author")
                fact("Document", "Revision", "Revision number")
                fact("Document", "Last printed", "Last print date")
                fact("Document", "Template", "Template")
                fact("Document", "Program", "Application name")
                fact("Content", "Pages", "Number of pages")
                fact("Content", "Words", "Number of words")
                fact("Content", "Characters", "Number of characters")
                fact("Content", "Lines", "Number of lines")
                fact("Content", "Paragraphs", "Number of paragraphs")
            Finally
                If session IsNot Nothing Then session.Dispose()
            End Try

            Return New WordTagSet(list, facts, "doc")
        End Function

        Public Shared Function Write(path As String, changed As List(Of WordTag), backupFolder As String) As WordWriteResult
            If Not WordDoc.IsWordAvailable Then
                Return New WordWriteResult(False, "Microsoft Word is not installed, so a Word 97-2003 document cannot be changed.", False, "")
            End If
            ' An empty list returns success without a backup and without starting Word.
            If changed.Count = 0 Then Return New WordWriteResult(True, "Nothing to change.", True, "")
            ' The backup is made before Word opens the file. If MakeBackup throws, nothing has
            ' been touched. The backup path is returned on failure too.
            Dim backup As String = SafeSave.MakeBackup(path, backupFolder)
            Dim session As WordSession = Nothing
            Try
                session = New WordSession()
                ' The document is opened read-write, the only place that does so.
                Dim doc = session.OpenDocument(path, False)
                For Each tag In changed
                    If tag.Key.StartsWith("custom:", StringComparison.OrdinalIgnoreCase) Then
                        WriteCustom(doc, tag)
                    ElseIf Names.ContainsKey(tag.Key) Then
                        ' A Nothing value is written as an empty string.
                        SetBuiltin(doc, Names(tag.Key), If(tag.Value, ""))
                    End If
                Next
                ' If any tag throws before this point, Save is skipped and Dispose closes the
                ' document without saving. The file then stays as it was.
                Call WordSession.Call_(doc, "Save")
                session.CloseDocument(doc)
                Return New WordWriteResult(True, "", False, backup)
            Catch ex As Exception
                Dim inner As Exception = If(TypeOf ex Is System.Reflection.TargetInvocationException, ex.InnerException, ex)
                Return New WordWriteResult(False, "Word could not change the tags: " & (If(inner Is Nothing, ex, inner)).Message.Trim(), False, backup)
            Finally
                If session IsNot Nothing Then session.Dispose()
            End Try
        End Function

        ' An existing custom detail of the same name is deleted, then added anew.
        Private Shared Sub WriteCustom(doc As Object, tag As WordTag)
            ' This skips the 7 characters of "custom:".
            Dim name As String = tag.Key.Substring(7)
            Dim propsRoot = WordSession.Get_(doc, "CustomDocumentProperties")
            Dim oldOne As Object = Nothing
            For i = 1 To CInt(WordSession.Get_(propsRoot, "Count"))
                Dim prop = WordSession.Get_(propsRoot, "Item", i)
                If String.Equals(CStr(WordSession.Get_(prop, "Name")), name, StringComparison.OrdinalIgnoreCase) Then
                    oldOne = prop
                    Exit For
                End If
            Next
            ' Only the first name match, ignoring case, is deleted. Deleting first lets a tag
            ' change its kind.
            If oldOne IsNot Nothing Then Call WordSession.Call_(oldOne, "Delete")

            ' Removing a tag that does not exist does nothing.
            If tag.Remove Then Return ' a removed tag is only deleted.
            Dim t As Integer
            Dim v As Object
            Select Case tag.Kind
                Case TagKind.Number
                    Dim d As Double = Double.Parse(tag.Value, Globalization.CultureInfo.InvariantCulture)
                    ' A whole number with a magnitude below 2147483647 is stored as kind 1. For
                    ' example, "42" becomes 1 with 42. "2.5" or "3000000000" becomes 5 with a
                    ' Double, and so does -2147483648. Text that is not a number throws here and
                    ' fails the whole write.
                    If d = Math.Floor(d) AndAlso Math.Abs(d) < 2147483647 Then
                        t = 1 : v = CInt(d)
                    Else
                        t = 5 : v = d
                    End If
                Case TagKind.YesNo
                    ' Only "true", in any case, is yes. Any other text is stored as no.
                    t = 2 : v = (tag.Value.ToLowerInvariant() = "true")
                Case TagKind.Date
                    ' A value with an offset is turned into UTC. A value without one is taken as
                    ' UTC already.
                    t = 3 : v = Date.Parse(tag.Value, Globalization.CultureInfo.InvariantCulture, _
                        Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal).ToLocalTime()
                Case Else
                    ' A Nothing value is stored as an empty string.
                    t = 4 : v = If(tag.Value, "")
            End Select
            ' With LinkToContent False, Word stores the Value itself.
            Call WordSession.Call_(propsRoot, "Add", "Name", name, "LinkToContent", False, "Type", t, "Value", v)
        End Sub
    End Class

End Namespace
