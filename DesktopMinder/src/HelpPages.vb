Imports System.Windows.Forms

''' <summary>Finds the help page that belongs to what the user is working with, and
''' gives the address of a help page.</summary>
Public NotInheritable Class HelpPages

    ''' <summary>The front page of the help.</summary>
    Public Const Front As String = "/"

    ''' <summary>The help page about torrents.</summary>
    Public Const TorrentsPage As String = "Download/Torrents"

    ''' <summary>The address the help pages are found at, unless the environment
    ''' names another.</summary>
    Public Const SiteRoot As String = "https://norbenia.net/Contents/Computers/03.Desktop/"

    ''' <summary>
    ''' The class holds only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>(Read-only) The address the help pages are found at.</summary>
    Public Shared ReadOnly Property Root() As String
        Get
            ' The environment variable is read each time Root is used, so changing it within the
            ' process takes effect at once.
            Dim MotherLand As String = Environment.GetEnvironmentVariable("DM_HELPBASE")
            If String.IsNullOrWhiteSpace(MotherLand) Then Return SiteRoot
            ' Surrounding spaces and every trailing slash are dropped, then exactly one slash is
            ' added. A value ending in "//" ends in a single "/".
            Return MotherLand.Trim().TrimEnd("/"c) & "/"
        End Get
    End Property

    ''' <summary>Gives the full address of a help page.</summary>
    ''' <param name="Topic">The page, relative to the root, possibly followed by "#" and
    ''' a place on that page.</param>
    ''' <returns>The full address.</returns>
    ' -----------------------------------------------------------------------------
    Public Shared Function AddressOf_(Topic As String) As String

        Dim TopicPath As String = If(Topic, "")
        Dim Anchor As String = ""
        Dim HashAt As Integer = TopicPath.IndexOf("#"c)
        ' The "#" part is split off first, so trimming below never touches it.
        If HashAt >= 0 Then Anchor = TopicPath.Substring(HashAt) : TopicPath = TopicPath.Substring(0, HashAt)

        ' Leading and trailing slashes and spaces are dropped. "/Panels/#Calculator" gives Root &
        ' "Panels" & "#Calculator".
        TopicPath = TopicPath.Trim("/"c, " "c)
        ' A topic that is empty, or only an anchor, leads to the root itself.
        If TopicPath = "" Then Return Root & Anchor
        Return Root & TopicPath & Anchor

    End Function


    ''' <summary>The help topic of a control, or else of the nearest of its parents
    ''' that names one, up to the form.</summary>
    ''' <param name="Start">The control to begin with.</param>
    ''' <returns>The topic, or "" if none is named.</returns>
    Public Shared Function TopicAt(Start As Control) As String

        Dim Body As Control = Start
        ' The walk stops at the form, so neither the form nor anything beyond it lends a topic.
        Do While Body IsNot Nothing AndAlso Not TypeOf Body Is Form

            Dim Named As IHelpTopic = TryCast(Body, IHelpTopic)
            If Named IsNot Nothing Then
                Dim Topic As String = Named.HelpTopic
                ' An empty topic does not end the search; the panel check and the parents still
                ' follow.
                If Not String.IsNullOrEmpty(Topic) Then Return Topic
            End If

            ' A panel's topic is found from its caption.

            Dim Pane As FenreVel.SlidePanel = TryCast(Body, FenreVel.SlidePanel)
            If Pane IsNot Nothing Then
                Dim Topic As String = OfPanel(Pane.Caption)
                ' A caption with no known help lets the search continue to the parents.
                If Topic <> "" Then Return Topic
            End If

            Body = Body.Parent
        Loop

        Return ""
    End Function


    ''' <summary>The help topic of a desktop panel by its caption.</summary>
    ''' <param name="Caption">The caption of the panel.</param>
    ''' <returns>The topic, or "" if the panel has no help.</returns>
    ' -----------------------------------------------------------------------------
    Public Shared Function OfPanel(ByVal Caption As String) As String
        ' Nothing is treated as "". Captions must match exactly; any other caption has no help.
        Select Case If(Caption, "")
            Case "Properties" : Return "Panels#Properties"
            Case "Jukebox" : Return "Documents/30.Audio#TheJukebox"
            Case "Calculator" : Return "Panels#Calculator"
            Case "Claude" : Return "Panels#Claude"
            Case Else : Return ""
        End Select
    End Function


    ''' <summary>The help topic of what the user is working with in a window.</summary>
    ''' <param name="Window">The window in which the help was asked for.</param>
    ' -----------------------------------------------------------------------------
    Public Shared Function TopicFor(Window As Form) As String

        If Window Is Nothing Then Return ""

        ' First the control that has the focus.

        Dim Topic As String = TopicAt(Innermost(Window))
        ' The last control pressed with the mouse serves when nothing around the focus names a
        ' topic.
        If Topic <> "" Then Return Topic

        ' Else the control last pressed with the mouse.

        Return TopicAt(Touches.Last(Window))

    End Function


    ''' <summary>The innermost active control of a window.</summary>
    ''' <param name="Window">The window.</param>
    ''' <returns>The innermost active control, or the window itself.</returns>
    ' ------------------------------------------------------------------------------------
    Public Shared Function Innermost(Window As Form) As Control

        Innermost = Window
        ' This descends through nested containers by their active control. It stops at a control
        ' that is not a container, or one with no active control.
        Do While TypeOf Innermost Is ContainerControl _
            AndAlso DirectCast(Innermost, ContainerControl).ActiveControl IsNot Nothing

            Innermost = DirectCast(Innermost, ContainerControl).ActiveControl
        Loop

    End Function


    ''' <summary>Begins remembering which control of the window is pressed with the
    ''' mouse.</summary>
    ' ------------------------------------------------------------------------------------
    Public Shared Sub Watch(Window As Form)
        ' Only the first window given is watched; later calls change nothing.
        Touches.Begin(Window)
    End Sub


    ''' <summary>The help topic of a document in a given mode.</summary>
    ' ------------------------------------------------------------------------------------
    Public Shared Function ForDocument(Doc As Document_Base, Mode As DocumentMode) As String
        If Doc Is Nothing Then Return ""
        ' The runtime type is used, so a derived document finds its own entry before its base
        ' type's.
        Return ForType(Doc.GetType(), Doc, Mode)
    End Function


    ''' <summary>The help topic of a kind of document in a given mode, looked up for the
    ''' kind or else for the nearest of its base types.</summary>
    ''' <param name="Kind">The type of the document.</param>
    ''' <param name="Doc">The document.</param>
    ''' <returns>The topic, or "" if none is known.</returns>
    ' -----------------------------------------------------------------------------
    Public Shared Function ForType(Kind As Type, Doc As Document_Base, Mode As DocumentMode) As String

        Dim A As Type = Kind
        Do While A IsNot Nothing
            Dim Route As Func(Of Document_Base, DocumentMode, String) = Nothing
            ' An entry for the type itself wins over one for any base type.
            If Documents.TryGetValue(A, Route) Then Return Route(Doc, Mode)
            ' The walk ends after Object, whose base type is Nothing.
            A = A.BaseType
        Loop

        Return ""
    End Function


    ''' <summary>The help topic of a folder, which depends on what the folder holds.</summary>
    ''' <param name="Doc">The folder document.</param>
    ''' <returns>The topic.</returns>
    ' ------------------------------------------------------------------------------------
    Private Shared Function FolderTopic(Doc As Document_Base, Mode As DocumentMode) As String

        Dim Path As String = ""
        Try
            ' If the path cannot be read, the general folders page is given.
            Path = If(Doc Is Nothing OrElse Doc.Item Is Nothing, "", Doc.Item.FullName)
        Catch ex As Exception
        End Try

        Try
            If Path <> "" Then
                ' The checks run in this order, and the first that holds decides. If none holds,
                ' or any of them fails, the general folders page is given.
                If Mailboxes.IsContactsFolder(Path) Then Return "Documents/60.Contacts"
                If Mailboxes.IsCalendarsFolder(Path) Then Return "Documents/70.Calendar"
                If Mailboxes.IsMailbox(Path) OrElse Mailboxes.BasketOf(Path).HasValue Then
                    Return "Documents/50.Email/10.Mailboxes#TheBaskets"
                End If
            End If
        Catch ex As Exception
        End Try

        Return "Documents/05.Folders"
    End Function


    ''' <summary>Remembers the control of the watched window last pressed with the
    ''' mouse.</summary>

    Private NotInheritable Class Touches : Implements IMessageFilter
        ''' <summary>
        ''' Only button-down presses of the left, right and middle buttons are seen.
        ''' </summary>
        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_RBUTTONDOWN As Integer = &H204
        Private Const WM_MBUTTONDOWN As Integer = &H207



        ''' <summary>The one filter, once begun.</summary>
        Private Shared Filter As Touches = Nothing

        ''' <summary>The control last pressed.</summary>
        Private Shared LastPressed As WeakReference(Of Control) = Nothing

        ''' <summary>The watched window.</summary>
        Private ReadOnly Window As Form

        Private Sub New(Owner As Form)
            Window = Owner
        End Sub


        ''' <summary>Begins watching a window, unless one is watched already.</summary>
        Public Shared Sub Begin(Owner As Form)
            ' Once begun, the filter is never removed or replaced.
            If Filter IsNot Nothing OrElse Owner Is Nothing Then Exit Sub
            Filter = New Touches(Owner)
            ' A message filter sees the messages pumped by the application loop on the thread that
            ' adds it.
            Call Application.AddMessageFilter(Filter)
        End Sub


        ''' <summary>The control last pressed, if it still lives on the given window.</summary>
        Public Shared Function Last(Owner As Form) As Control

            Dim [On] As Control = Nothing
            ' A weak reference keeps the remembered control from holding a closed window in
            ' memory.
            If LastPressed Is Nothing OrElse Not LastPressed.TryGetTarget([On]) Then Return Nothing
            ' A control that was disposed, or now sits on another window, no longer counts.
            If [On].IsDisposed OrElse [On].FindForm() IsNot Owner Then Return Nothing
            Return [On]

        End Function


        Public Function PreFilterMessage(ByRef m As Message) As Boolean _
                        Implements IMessageFilter.PreFilterMessage
            Try
                If m.Msg = WM_LBUTTONDOWN _
                    OrElse m.Msg = WM_RBUTTONDOWN _
                    OrElse m.Msg = WM_MBUTTONDOWN Then

                    ' FromChildHandle also maps a press on an inner native window to the control
                    ' that owns it.
                    Dim Pressed As Control = Control.FromChildHandle(m.HWnd)
                    ' Presses on other windows leave the remembered control unchanged.
                    If Pressed IsNot Nothing AndAlso Pressed.FindForm() Is Window Then
                        LastPressed = New WeakReference(Of Control)(Pressed)
                    End If
                End If
            Catch ex As Exception
            End Try

            ' Returning False lets every message through; the filter only watches.
            Return False
        End Function
    End Class


    ''' <summary>For each kind of document, how its help topic is found.</summary>
    Private Shared ReadOnly Documents As New Dictionary(Of Type, Func(Of Document_Base, DocumentMode, String)) From {
        {GetType(Document_App), Function(D, M) "Desktops#TheMiddleTheView"},
        {GetType(Document_Audio), Function(D, M) If(M = DocumentMode.Edit, "Documents/30.Audio#Editing", "Documents/30.Audio#Listening")},
        {GetType(Document_Audio_MIDI), Function(D, M) "Documents/30.Audio#Editing"},
        {GetType(Document_Calendar), Function(D, M) "Documents/70.Calendar"},
        {GetType(Document_Claude), Function(D, M) "Panels#Claude"},
        {GetType(Document_Compose), Function(D, M) "Documents/50.Email/30.Writing"},
        {GetType(Document_Contact), Function(D, M) "Documents/60.Contacts"},
        {GetType(Document_Contacts), Function(D, M) "Documents/60.Contacts"},
        {GetType(Document_ContactBook), Function(D, M) "Documents/60.Contacts"},
        {GetType(Document_DesktopSettings), Function(D, M) "Settings"},
        {GetType(Document_Email), Function(D, M) "Documents/50.Email/20.Reading"},
        {GetType(Document_Folder), AddressOf FolderTopic},
        {GetType(Document_Formatted), Function(D, M)
                                          ' Source mode has its own page; every mode other than
                                          ' Source and Edit gets the reading page.
                                          Select Case M
                                              Case DocumentMode.Source : Return "Documents/10.Text#Source"
                                              Case DocumentMode.Edit : Return "Documents/10.Text#Editing"
                                              Case Else : Return "Documents/10.Text#Reading"
                                          End Select
                                      End Function},
        {GetType(Document_Image), Function(D, M) If(M = DocumentMode.Edit, "Documents/20.Image#Changing", "Documents/20.Image#Looking")},
        {GetType(Document_Library), Function(D, M) "Documents/30.Audio#MusicLibraries"},
        {GetType(Document_Link), Function(D, M) "Documents"},
        {GetType(Document_Media), Function(D, M) If(M = DocumentMode.Edit, "Documents/40.Video#Editing", "Documents/40.Video#Watching")},
        {GetType(Document_Player), Function(D, M) "Documents/30.Audio#TheJukebox"},
        {GetType(Document_Reference), Function(D, M) "Documents"},
        {GetType(Document_Settings), Function(D, M) "Settings"},
        {GetType(Document_Table), Function(D, M) If(M = DocumentMode.Edit, "Documents/75.Tables#Editing", "Documents/75.Tables#Reading")},
        {GetType(Document_TablePage), Function(D, M) If(M = DocumentMode.Edit, "Documents/75.Tables#Editing", "Documents/75.Tables#Reading")},
        {GetType(Document_Tags), Function(D, M) "Documents/30.Audio#EditTags"},
        {GetType(Document_Torrent), Function(D, M) TorrentsPage},
        {GetType(Document_Torrents), Function(D, M) TorrentsPage},
        {GetType(Document_Text), Function(D, M) If(M = DocumentMode.Edit, "Documents/10.Text#Editing", "Documents/10.Text#Reading")},
        {GetType(Document_Unknown), Function(D, M) "Documents"},
        {GetType(Document_Web), Function(D, M) "Documents/80.Web"},
        {GetType(Document_Help), Function(D, M) HelpPages.Front}
    }


End Class
