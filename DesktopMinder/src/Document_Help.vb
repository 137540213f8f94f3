Option Explicit On
Imports Microsoft.Web.WebView2.Core

' <summary>The help system</summary>
Public Class Document_Help
  Inherits Document_Web

  ' <summary>If the requested topic doesn't exist, should we show the top page?</summary>
  Private Fallen As Boolean = False

  ' <summary>Help subject to show next time a help document opens (default overview)</summary>
  Public Shared Wanted As String = ""

  Protected Overrides Function AddressFor(ByVal NewItem As FileItem) As String
    ' An empty Wanted means the overview page.
    If Wanted = "" Then Return HelpPages.AddressOf_("/")
    Return Wanted
  End Function

  Public Overrides Function TitleOf(ByVal Subject As FileItem) As String
    Return "Help"
  End Function

  Public Overrides Function HelpTopic(ByVal Mode As DocumentMode) As String
    Return "/"
  End Function

  ' <summary>Navigate to a specific help topic</summary>
  Friend Sub Show(ByVal Topic As String)
    ' Each newly shown topic gets one fallback of its own.
    Fallen = False
    GoTo_(HelpPages.AddressOf_(Topic))
  End Sub

  ' <summary>Show the top help page if a topic is missing</summary>
  Private Sub Help_NavigationCompleted(ByVal sender As Object, ByVal e As CoreWebView2NavigationCompletedEventArgs) Handles Browser.NavigationCompleted
    Try
      ' Fallen stops a second fallback, so a missing overview page cannot loop.
      If e.IsSuccess OrElse Fallen Then Exit Sub
      ' Only a missing page (404) falls back; other failures stay shown.
      If e.HttpStatusCode <> 404 Then Exit Sub
      Fallen = True
      GoTo_(HelpPages.AddressOf_("/"))
    Catch ex As Exception
      ' Do nothing
    End Try
  End Sub
End Class
