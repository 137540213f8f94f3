Imports System.IO

''' <summary>
''' What OneDrive keeps on this PC: a file or folder in OneDrive can be kept here always (pinned),
''' given back to the cloud to free up space (unpinned), or left for OneDrive to decide. The
''' choice is the item's own pinned and unpinned attribute bits, which OneDrive acts on.
''' </summary>
Public NotInheritable Class Pinning

    Private Const PinnedBit As Integer = &H80000
    Private Const UnpinnedBit As Integer = &H100000
    ' The contents are elsewhere until asked for.
    Private Const OnlineBits As Integer = &H1000 Or &H40000 Or &H400000

    ''' <summary>What is wished of an item.</summary>
    Public Enum Wishes
        ''' <summary>Always keep a copy on this PC.</summary>
        Keeping
        ''' <summary>Let OneDrive decide again: neither kept nor freed.</summary>
        Downloading
        ''' <summary>Take the copy off this PC; it comes back when opened.</summary>
        Freeing
    End Enum

    Private Sub New()
    End Sub

    ''' <summary>Whether the path lies in one of the user's OneDrive folders.</summary>
    Public Shared Function InOneDrive(FullPath As String) As Boolean
        If String.IsNullOrWhiteSpace(FullPath) Then Return False
        Try
            Dim Full As String = Path.GetFullPath(FullPath)
            Return Reference.OneDriveRoots().Any(Function(Root) Full.StartsWith(Root & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Whether the OneDrive choices are offered: for items that are all in OneDrive.</summary>
    Public Shared Function Offered(Paths As IEnumerable(Of String)) As Boolean
        Return Paths IsNot Nothing AndAlso Paths.Any() AndAlso Paths.All(AddressOf InOneDrive)
    End Function

    Public Shared Function IsKept(FullPath As String) As Boolean
        Return (Bits(FullPath) And PinnedBit) <> 0
    End Function

    ''' <summary>Whether the item is given back to the cloud, or is there only already.</summary>
    Public Shared Function IsFreed(FullPath As String) As Boolean
        Return (Bits(FullPath) And (UnpinnedBit Or OnlineBits)) <> 0
    End Function

    ''' <summary>Sets the wish on the item; False when it is not in OneDrive or cannot be set.</summary>
    Public Shared Function Choose(FullPath As String, Wish As Wishes) As Boolean
        If Not InOneDrive(FullPath) Then Return False
        Dim Was As Integer = Bits(FullPath)
        If Was = 0 Then Return False
        Dim Made As Integer = Was And Not (PinnedBit Or UnpinnedBit)
        If Wish = Wishes.Keeping Then Made = Made Or PinnedBit
        If Wish = Wishes.Freeing Then Made = Made Or UnpinnedBit
        Try
            File.SetAttributes(FullPath, CType(Made, FileAttributes))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Keeps the item here for the time being, as footage being worked on; True only
    ''' when this call made it kept, so that Release undoes just that.</summary>
    Public Shared Function Keep(FullPath As String) As Boolean
        If IsKept(FullPath) Then Return False
        Return Choose(FullPath, Wishes.Keeping)
    End Function

    ''' <summary>Lets OneDrive decide about the item again.</summary>
    Public Shared Sub Release(FullPath As String)
        Choose(FullPath, Wishes.Downloading)
    End Sub

    ''' <summary>Frees up the space of an item done with, such as a film watched, unless the user
    ''' chose to keep it here.</summary>
    Public Shared Sub FreeUp(FullPath As String)
        If Not IsKept(FullPath) Then Choose(FullPath, Wishes.Freeing)
    End Sub

    ' The item's attribute bits, or 0 when it cannot be read.
    Private Shared Function Bits(FullPath As String) As Integer
        Try
            If String.IsNullOrWhiteSpace(FullPath) OrElse Not (File.Exists(FullPath) OrElse Directory.Exists(FullPath)) Then Return 0
            Return CInt(File.GetAttributes(FullPath))
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Class
