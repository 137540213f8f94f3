' Backs .wiki files with a browser document whose link handling defers to WikiRules, logs each
' successful page load to WikiPlugIn.History, and takes its title from the current page when
' WikiRules can derive one.
Imports DesktopMinder
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

<Opens(".wiki")>
Public Class Document_Wiki
    Inherits Document_Web

    ''' <summary>
    ''' Deciding which URIs count as Wikipedia is left entirely to WikiRules.
    ''' </summary>
    Protected Overrides Function Follows(Uri As String) As Boolean
        Return WikiRules.IsWikipedia(Uri)
    End Function

    Private Sub Wiki_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles Browser.NavigationCompleted
        Try
            ' Failed loads, an unready browser or absent history record nothing; any exception is
            ' swallowed so logging cannot disturb navigation.
            If Not e.IsSuccess OrElse Not Ready OrElse WikiPlugIn.History Is Nothing Then Return
            If Browser.Source Is Nothing Then Return
            WikiPlugIn.History.Visit(Browser.Source.AbsoluteUri, Browser.CoreWebView2.DocumentTitle)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function HelpTopic(Mode As DocumentMode) As String
        Return "Panels/20.Wikipedia"
    End Function


    Public Overrides Function TitleOf(Subject As FileItem) As String
        Try
            If Ready AndAlso Browser.Source IsNot Nothing Then
                Dim t = WikiRules.TitleOf(Browser.Source.AbsoluteUri, Browser.CoreWebView2.DocumentTitle)
                ' An empty result or any exception falls through to the base title.
                If t <> "" Then Return t
            End If
        Catch ex As Exception
        End Try
        Return MyBase.TitleOf(Subject)
    End Function

End Class
