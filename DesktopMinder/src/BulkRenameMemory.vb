' Keeps per-host state for the bulk rename panel: whether it was open, and its rules text. Rules
' text is cached per host in a weak table, so it lives only as long as the host. The first read
' loads it from a store in the desktop folder found above the host. Each write updates the cache
' and then saves to that store, and store errors are swallowed so the cached text still serves.
Imports System.Runtime.CompilerServices

Friend NotInheritable Class BulkRenameMemory
    Private Shared ReadOnly OpenMemory As New PanelMemory("BulkRenameOpen")
    Private Shared ReadOnly RulesKeys As New PanelMemory("BulkRenameRules")
    ''' <summary>
    ''' The StrongBox lets RememberRules replace a host's text in place without re-adding the key.
    ''' </summary>
    Private Shared ReadOnly Held As New Runtime.CompilerServices.ConditionalWeakTable(Of Document_Host, StrongBox(Of String))
    Private Sub New()
    End Sub
    Friend Shared Function Opened(Host As Document_Host) As Boolean
        Return OpenMemory.Opened(Host)
    End Function
    Friend Shared Sub RememberOpen(Host As Document_Host, Open As Boolean)
        OpenMemory.Remember(Host, Open)
    End Sub
    ''' <summary>
    ''' Walks up the Parent chain to the nearest Desktop_General, giving "" when there is none.
    ''' </summary>
    Private Shared Function DesktopFolderOf(Host As Document_Host) As String
        Dim C As Control = Host
        While C IsNot Nothing
            Dim D = TryCast(C, Desktop_General)
            If D IsNot Nothing Then Return D.DesktopFolderPath
            C = C.Parent
        End While
        Return ""
    End Function
    Friend Shared Function Rules(Host As Document_Host) As String
        If Host Is Nothing Then Return ""
        Dim Box As StrongBox(Of String) = Nothing
        If Held.TryGetValue(Host, Box) Then Return Box.Value
        Dim Text As String = ""
        Dim Key As String = RulesKeys.KeyFor(Host)
        If Key <> "" Then
            Try
                Text = New Desktop_Store(DesktopFolderOf(Host)).Value(Key)
            Catch ex As Exception
            End Try
        End If
        ' Even empty or failed loads are cached, so the store is read at most once per host.
        Held.Add(Host, New StrongBox(Of String)(Text))
        Return Text
    End Function
    Friend Shared Sub RememberRules(Host As Document_Host, Text As String)
        If Host Is Nothing Then Return
        Dim Box As StrongBox(Of String) = Nothing
        If Held.TryGetValue(Host, Box) Then Box.Value = Text Else Held.Add(Host, New StrongBox(Of String)(Text))
        Dim Key As String = RulesKeys.KeyFor(Host)
        ' With no key, the text is kept in memory only.
        If Key = "" Then Return
        Try
            Dim Store As New Desktop_Store(DesktopFolderOf(Host))
            Store.Save(New Dictionary(Of String, String) From {{Key, Text}}, New Dictionary(Of String, String))
        Catch ex As Exception
        End Try
    End Sub
End Class
