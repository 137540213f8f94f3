Imports FenreVel

''' <summary>The view of a <c>.rtf</c> file, shown and edited as an editor page.</summary>
<Opens(FileKind.RichText)>
Public Class Document_Text_Rich
    Inherits Document_Html

    '''<summary>Turn the file into the editor's page. A file that holds nothing is the blank page.</summary>
    Protected Overrides Function ReadPage(NewItem As FileItem) As String
        ' Latin1 maps each byte to one character, and saving uses Latin1 as well, so the file's
        ' bytes pass through as characters both ways.
        Dim Text As String = System.IO.File.ReadAllText(NewItem.FullName, FenreVel.Net48.Latin1)
        ' A file of only whitespace opens as the blank page and is not converted.
        If Text.Trim = "" Then Return ""

        Return TextConversion.EditorPageFromRtf(Text, NewItem.Title)
    End Function

    '''<summary>Set the page down as the file's own format.</summary>
    Protected Overrides Function SavedBytes(Text As String) As Byte()
        ' A null page is saved as the conversion of empty text.
        Return FenreVel.Net48.Latin1.GetBytes(TextConversion.RtfFromEditorPage(If(Text, "")))
    End Function

    '''<summary>A styled text file is opened in the box, where the words are edited on the page.</summary>
    Protected Overrides ReadOnly Property ReadsInBox As Boolean
        Get
            Return True
        End Get
    End Property

    '''<summary>The page's source is not written out.</summary>
    Protected Overrides ReadOnly Property WritesPaulsSource As Boolean
        Get
            Return False
        End Get
    End Property

    '''<summary>A styled text page holds no tables.</summary>
    Protected Overrides ReadOnly Property HoldsTables As Boolean
        Get
            Return False
        End Get
    End Property

    '''<summary>The modes of a styled text file — viewing and editing.</summary>
    Public Overrides ReadOnly Property SupportedModes As DocumentMode()
        Get
            Return {DocumentMode.View, DocumentMode.Edit}
        End Get
    End Property

    '''<summary>The pull-out is never shown for a styled text file.</summary>
    Protected Overrides Sub PulloutShown(Locked As Boolean)
        ' The pull-out is hidden whether or not it is locked.
        Slideout.Visible = False
    End Sub

    '''<summary>An edited file keeps its name; it does not follow the page's title.</summary>
    Protected Overrides Function KeepsNameFromTitle() As Boolean
        Return False
    End Function

    '''<summary>No blank styled text file is offered.</summary>
    Public Overrides Function Blank() As NewFile
        Return Nothing
    End Function

    '''<summary>The conversion entry for styled text files.</summary>
    Public Shared Function ConvertsFile() As FileConversions.Entry
        Return TextConversion.EntryFor(TextForm.Rich)
    End Function

    '''<summary>A loose picture may not be dropped upon a styled text page.</summary>
    Public Overrides ReadOnly Property AcceptsButterfly As Boolean
        Get
            Return False
        End Get
    End Property
End Class
