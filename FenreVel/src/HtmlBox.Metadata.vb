Imports System.Text.Json

Partial Public Class HtmlBox
    Inherits UserControl

    ' Properties.

    '''<summary>
    ''' A short reliable title text, for HtmlBoxChapter, really just the #pagetitle.
    '''</summary>
    Public Async Function GetTitleAsync() As Task(Of String)
        Return Await Ask("hb.getTitle()")
    End Function
    Public Async Function SetTitleAsync(Value As String) As Task
        ' The trailing '' makes the script's last value an empty string, so nothing returned by
        ' setTitle comes back through Ask.
        Await Ask("hb.setTitle(" & Quoted(Value) & ");''")
        _Modified = True
        ' The snapshot is taken after the change, so it already holds the new title.
        Await Ask("hb.snapshot();''")
    End Function

    '''<summary>
    ''' Returns the content of a meta tag with the given name.
    '''</summary>
    Public Async Function GetMetaAsync(Name As String) As Task(Of String)
        Return Await Ask("hb.getMeta(" & Quoted(Name) & ")")
    End Function
    Public Async Function SetMetaAsync(Name As String, Value As String) As Task
        ' The trailing '' makes the script's last value an empty string, so nothing returned by
        ' setMeta comes back.
        Await Ask("hb.setMeta(" & Quoted(Name) & "," & Quoted(Value) & ");''")
        _Modified = True
        Await Ask("hb.snapshot();''")
    End Function

    '''<summary>
    ''' Returns all meta tags as a dictionary of name to content value.
    '''</summary>
    Public Async Function GetMetasAsync() As Task(Of Dictionary(Of String, String))

        ' Keys ignore case, so "Description" and "description" find the same entry.
        Dim Result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Json As String = Await Ask("hb.metas()")
        ' An empty reply gives an empty dictionary, because JsonDocument.Parse throws on empty
        ' input.
        If Json = "" Then Return Result

        Using doc = JsonDocument.Parse(Json)
            For Each Prop In doc.RootElement.EnumerateObject()
                ' Names differing only in case overwrite each other, and the last one wins. A JSON
                ' null becomes Nothing, and any other non-string value throws.
                Result(Prop.Name) = Prop.Value.GetString()
            Next
        End Using

        Return Result

    End Function

    ' Swap.

    '''<summary>
    ''' Inserts an HTML string at the caret, replacing selection if present. Returns true if it inserted something.
    '''</summary>
    Public Async Function InsertInlineAsync(Html As String) As Task(Of Boolean)
        Return Await Inserted("hb.insertInline(" & Quoted(Html) & ")")
    End Function

    '''<summary>
    ''' Replaces the given selector with the passed html. Selector is a CSS selector, so you can use things like "b" or "#id".
    ''' Returns true if it replaced something.
    '''</summary>
    Public Async Function ReplaceInAsync(Selector As String, Html As String) As Task(Of Boolean)
        Return Await Inserted("hb.replaceIn(" & Quoted(Selector) & "," & Quoted(Html) & ")")
    End Function

    '''<summary>
    ''' Wraps the current selection in Before/After. If nothing's selected and WordIfNothingSelected is true, select the word and wrap in.
    '''</summary>
    Public Async Function InsertAroundAsync(Before As String, After As String, Optional WordIfNothingSelected As Boolean = True) As Task(Of Boolean)
        Return Await Inserted("hb.insertAround(" & Quoted(Before) & "," & Quoted(After) & "," & Flag(WordIfNothingSelected) & ")")
    End Function

    '''<summary>
    ''' Inserts an HTML string right after the element containing the selection's anchor. Returns true if it inserted something.
    '''</summary>
    Public Async Function InsertBlockAfterAsync(Html As String, Optional Write As Boolean = True) As Task(Of Boolean)
        Return Await Inserted("hb.insertBlockAfter(" & Quoted(Html) & "," & Flag(Write) & ")")
    End Function

    '''<summary>
    ''' Inserts HTML into the section of the given class at the cursor / selection.
    ''' Returns true if it inserted something.
    '''</summary>
    Public Async Function InsertIntoSectionAsync(Html As String, SectionClass As String, ByChapter As Boolean, Optional Write As Boolean = True) As Task(Of Boolean)
        Return Await Inserted("hb.insertIntoSection(" & Quoted(Html) & "," & Quoted(SectionClass) & "," & Flag(ByChapter) & "," & Flag(Write) & ")")
    End Function

End Class
