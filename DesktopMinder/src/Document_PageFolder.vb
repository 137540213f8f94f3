' Opens a folder as a web page when it holds Default.aspx and belongs to a site without being a
' site itself, reusing Document_Aspx with the page file inside that folder. ClaimsFolder is the
' one test, shared by the page command and by Thumbnail.
Imports System.IO
Imports System.Drawing
Imports FenreVel

<OpensFolders>
Public Class Document_PageFolder
    Inherits Document_Aspx

    Public Const PageName As String = "Default.aspx"

    ''' <summary>
    ''' Tested in order: a blank path or no Default.aspx gives False, a folder that is itself a
    ''' website gives False, and otherwise the result is True only when SiteOf returns a non-empty
    ''' site; any exception gives False.
    ''' </summary>
    Public Shared Function ClaimsFolder(FullPath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(FullPath) OrElse Not File.Exists(Path.Combine(FullPath, PageName)) Then Return False
            If Websites.IsWebsite(FullPath) Then Return False
            Return Websites.SiteOf(FullPath) <> ""
        Catch
            Return False
        End Try
    End Function

    Public Overrides Function FolderKindText() As String
        Return "Web Page"
    End Function

    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)
        ' The page command is offered when the first selected path passes ClaimsFolder.
        InternetVerbs.Add_Page_Command(Declared, Nothing, Function(S) ClaimsFolder(S.First))
    End Sub

    Protected Overrides ReadOnly Property PageFile() As String
        Get
            Return Path.Combine(Item.FullName, PageName)
        End Get
    End Property

    Protected Overrides Function PageFileOf(NewItem As FileItem) As String
        Return Path.Combine(NewItem.FullName, PageName)
    End Function

    Protected Overrides Function KeepsNameFromTitle() As Boolean
        Return False
    End Function

    Public Overrides Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
        ' An empty path or a side of zero or less gives no image at all.
        If String.IsNullOrEmpty(FullPath) OrElse Side <= 0 Then Return Nothing

        Try
            If Directory.Exists(FullPath) AndAlso ClaimsFolder(FullPath) Then
                Return Badge(Side)
            End If
        Catch
            ' An exception while testing the folder still gives the badge; folders that are not
            ' claimed, and plain files, fall through to the shell picture.
            Return Badge(Side)
        End Try

        Return FileItem.ShellPicture(FullPath, Side, OrIcon)
    End Function

End Class
