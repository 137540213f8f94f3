''' <summary>
''' The user's "this sender is never spam" list, kept as a set of
''' addresses. It lives in the settings under the [Allowlist] section, with
''' a single key holding the addresses separated by semicolons.
'''
''' When an incoming message is from someone on the list, the antispam
''' chain calls it known and stops it there, as good.
''' </summary>
Public Class Allowlist

    Private ReadOnly Addresses As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly MySettings As Settings

    Private Const SectionName As String = "Allowlist"
    Private Const KeyName As String = "Addresses"

    ' The addresses are just a settings value, so the list travels wherever
    ' the rest of the settings do.
    Public Sub New(AppSettings As Settings)
        MySettings = AppSettings
        Load()
    End Sub

    Private Sub Load()
        ' Emptied first so a second load replaces the set instead of merging into it.
        Addresses.Clear()
        Dim Raw As String = MySettings.GetValue(SectionName, KeyName, "")
        For Each Piece As String In Raw.Split(";"c)
            Dim Address As String = Piece.Trim
            ' Skips the empty pieces left by a blank setting, ";;" or a trailing ";".
            If Address.Length > 0 Then Addresses.Add(Address)
        Next
    End Sub

    Private Function Persist() As Boolean
        ' Sorted before joining, so the same set always saves as the same string.
        MySettings.SetValue(SectionName, KeyName, String.Join(";", Addresses.OrderBy(Function(A) A)))
        ' A list with no file (no account) lives only in memory.
        Return MySettings.Save(False) OrElse MySettings.FullPath = ""
    End Function

    Public Function Contains(Address As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(Address) AndAlso Addresses.Contains(Address.Trim)
    End Function

    Public Sub Add(Address As String)
        ' HashSet.Add is False for a duplicate, so the settings are written only when the set
        ' really changed.
        If Not String.IsNullOrWhiteSpace(Address) AndAlso Addresses.Add(Address.Trim) AndAlso Not Persist() Then Addresses.Remove(Address.Trim)
    End Sub

    Public Sub Remove(Address As String)
        If Not String.IsNullOrWhiteSpace(Address) AndAlso Addresses.Remove(Address.Trim) AndAlso Not Persist() Then Addresses.Add(Address.Trim)
    End Sub

    Public ReadOnly Property Items As IEnumerable(Of String)
        Get
            Return Addresses.OrderBy(Function(A) A)
        End Get
    End Property

End Class
