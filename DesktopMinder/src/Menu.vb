Imports System.Windows.Forms.Layout

''' <summary>
''' The selection that commands are made for: the selected paths, the control chosen from,
''' and values computed once for the selection.
''' </summary>
Public Class Menu_Selection

#Region "Public Readonly Properties"

    Public ReadOnly Property Paths As IList(Of String)

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' The control chosen from.
    ''' </summary>
    Public Property Owner As Control

    ''' <summary>
    ''' Run when Changed is called.
    ''' </summary>
    Public Property After_Change As Action

    ''' <summary>
    ''' Information to act upon during an Update.
    ''' </summary>
    Public Property Data As Object

    ''' <summary>
    ''' In the toolbar or the Caption_Bar's menu
    ''' </summary>
    Public Property On_Bar As Boolean

#End Region

#Region "Private Fields"

    Private ReadOnly _Known As New Dictionary(Of String, Object)

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' A value computed only once for this selection, keyed by the command asking. Make runs the
    ''' first time; every later time the same value is returned.
    ''' </summary>
    Public Function Known(Of T)(Key As String, Make As Func(Of T)) As T

        Dim So_Far As Object = Nothing

        ' A result of Nothing is stored too, so Make is not run again for it. If Make throws,
        ' nothing is stored, and Make runs again next time.
        If _Known.TryGetValue(Key, So_Far) = False Then

            So_Far = Make()
            _Known(Key) = So_Far

        End If

        ' The same key used with a different T fails here at the cast.
        Return CType(So_Far, T)

    End Function

    Public Sub New(Paths As IEnumerable(Of String), Optional Owner As Control = Nothing, Optional After_Change As Action = Nothing)

        ' The paths are copied, so later changes to the source do not reach the selection. Nothing
        ' gives an empty list.
        _Paths = If(Paths, Enumerable.Empty(Of String)()).ToList()
        Me.Owner = Owner
        Me.After_Change = After_Change

    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Paths.Count
        End Get
    End Property

    Public ReadOnly Property Single_ As Boolean
        Get
            Return Paths.Count = 1
        End Get
    End Property

    Public ReadOnly Property First As String
        Get
            ' An empty selection gives "" rather than throwing.
            Return If(Paths.Count > 0, Paths(0), "")
        End Get
    End Property

    ''' <summary>
    ''' Run After_Change, if any.
    ''' </summary>
    Public Sub Changed()

        After_Change?.Invoke()

    End Sub

#End Region

End Class

''' <summary>
''' The commands of a context menu in four groups and an escape command, to be made for a
''' selection and sent into a menu.
''' </summary>
Public Class Menu_Commands

#Region "Public Readonly Properties"

    Public ReadOnly Property Open_Commands As New Menu_List()

    Public ReadOnly Property Document_Commands As New Menu_List()

    Public ReadOnly Property Clipboard_Commands As New Menu_List()

    Public ReadOnly Property File_Commands As New Menu_List()

#End Region

#Region "Public Properties"

    Public Property Escape_Command As Menu_Item

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Add one copy of each command, made for the selection, to Into's lists.
    ''' A command that cannot be made for the selection is logged and left out.
    ''' </summary>
    Public Sub Send(Into As Menu_Basic, Selection As Menu_Selection)

        If Into Is Nothing OrElse Selection Is Nothing Then Exit Sub

        ' Set before any command is made, so each For_Selection can see where it will be shown.
        Selection.On_Bar = Into.Is_Bar

        Made(Open_Commands, Into.Open_Commands, Selection)
        Made(Document_Commands, Into.Document_Commands, Selection)
        Made(Clipboard_Commands, Into.Clipboard_Commands, Selection)
        Made(File_Commands, Into.File_Commands, Selection)

        If Escape_Command IsNot Nothing Then

            Dim Escaped As Menu_Item = Nothing

            Try

                Escaped = Escape_Command.For_Selection(Selection)

            Catch Ex As Exception

                Menu_Basic.Say("'" & Escape_Command.Caption & "' could not be made for this selection: " & Ex.Message)

            End Try

            ' If the escape cannot be made, Into keeps the escape command it had.
            If Escaped IsNot Nothing Then Into.Escape_Command = Escaped

        End If

    End Sub

    ''' <summary>
    ''' The first problem declared by any command, empty when there is none.
    ''' </summary>
    Public Function Problem() As String

        For Each List_ In {Open_Commands, Document_Commands, Clipboard_Commands, File_Commands}

            For Each One In List_
                If One Is Nothing Then Continue For
                Dim Found = One.Declared_Problem()
                If Found <> "" Then Return Found
            Next

        Next

        ' The escape command is checked last, and its result is returned even when empty.
        If Escape_Command IsNot Nothing Then Return Escape_Command.Declared_Problem()

        Return ""

    End Function

#End Region

#Region "Private Shared Methods"

    ''' <summary>
    ''' Add each command of From, made for the selection, to Into; log those that fail.
    ''' </summary>
    Private Shared Sub Made(From As Menu_List, Into As Menu_List, Selection As Menu_Selection)

        For Each One In From

            If One Is Nothing Then Continue For

            ' One failing command is logged and skipped, so the rest of the menu is still built.
            Try

                Dim [Each] = One.For_Selection(Selection)

                ' Returning Nothing leaves the command out without a report.
                If [Each] IsNot Nothing Then Into.Add([Each])

            Catch Ex As Exception

                Menu_Basic.Say("'" & One.Caption & "' could not be made for this selection: " & Ex.Message)

            End Try

        Next

    End Sub

#End Region

End Class
