''' <summary>
''' Base for things that have a caption, may sit within another thing, carry a command set declared
''' once on first use, build a bar or context menu from those commands, and answer drops. By default
''' a thing sits in nothing, declares no commands and refuses every drop.
''' </summary>
Public MustInherit Class Thing_Base

    Private _Commands As Menu_Commands
    Private ReadOnly _CommandsLock As New Object

    Public MustOverride ReadOnly Property Caption As String

    Public Overridable ReadOnly Property Within As Thing_Base
        Get
            Return Nothing
        End Get
    End Property

    'The commands are declared once, on first use
    Public ReadOnly Property Commands As Menu_Commands
        Get
            ' The lock keeps two callers from declaring twice; a set with a problem is still kept
            ' after the problem is said once
            SyncLock _CommandsLock
                If _Commands Is Nothing Then
                    Dim Made As New Menu_Commands
                    Declare_Commands(Made)
                    Dim Problem = Made.Problem()
                    If Problem <> "" Then Menu_Basic.Say(Me.GetType.Name & "'s commands: " & Problem)
                    _Commands = Made
                End If
            End SyncLock
            Return _Commands
        End Get
    End Property

    Protected Overridable Sub Declare_Commands(Declared As Menu_Commands)
    End Sub

    Public Overridable Function Menu_For(Context As MenuContext) As Menu_Basic
        Dim Made As Menu_Basic
        ' The context picks a menu bar or a context menu; both are filled from the same commands
        If Not Context.MenuBar Then
            Made = New Menu_Context
        Else
            Made = New Menu_Bar
        End If
        Commands.Send(Made, GeneralCommands.SelectionOf(Context))
        Return Made
    End Function

    Public Overridable Function Takes(Load As Handover, Held As Keys) As Landing
        Return Landing.No("Nothing can be dropped here")
    End Function

    Public Overridable Sub Take(Load As Handover, Held As Keys, Context As MenuContext)
    End Sub

    'This thing and those it sits within, outermost last
    Public Function Chain() As List(Of Thing_Base)
        Dim Links As New List(Of Thing_Base)
        Dim Link As Thing_Base = Me
        ' Stops at the outermost thing, at a thing already met, so a loop in Within cannot hang,
        ' or after 32 links
        Do While Link IsNot Nothing AndAlso Not Links.Contains(Link) AndAlso Links.Count < 32
            Links.Add(Link)
            Link = Link.Within
        Loop
        Return Links
    End Function

End Class
