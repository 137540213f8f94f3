' Shows a folder hierarchy in a TreeView and keeps a dictionary of every folder and file below the
' root, keyed by a path derived from the start folder; two such lists are compared and
' synchronised through it. At run time, setting StartFolderPath clears and rebuilds both the nodes
' and the dictionary, then raises StartFolderPathChanged. FolderTreeItemList.CompareTo marks the
' entries of two lists Newer, Older, Match or NoMatch by modification time and counts what each
' side would have to give. SyncNewer and ReplaceOlderFrom then copy this list's Newer files onto
' the matching paths of the other list after a confirmation box, so they depend on status marks
' left by CompareTo.
Imports System.ComponentModel
Imports System.IO

Partial Public Class FolderTreeView
     Inherits System.Windows.Forms.TreeView

    ''' <summary>
    ''' The control owns this list and refills it in place rather than replacing it, so a reference
    ''' taken from Items stays current across reloads.
    ''' </summary>
    Private ReadOnly _items As New FolderTreeItemList

    Private _startFolderPath As String = String.Empty

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Items() As FolderTreeItemList
        Get
            Return _items
        End Get
    End Property

    Public Event StartFolderPathChanged(ByVal sender As Object, ByVal e As EventArgs)

    <Category("Data")>
    <Description("Root folder that the tree will display.")>
    <DefaultValue("")>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property StartFolderPath() As String
         Get
             Return _startFolderPath
         End Get
         Set(ByVal value As String)
             ' Nothing is normalised to an empty path before it is stored or passed on.
             If value Is Nothing Then value = String.Empty
             _startFolderPath = value
             ' The list gets the same root so that its StartFolderPath can appear in confirmation
             ' messages.
             _items.StartFolderPath = _startFolderPath
             If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
                 ' avoid filesystem access at design-time
                 ' when serializing a default value.
                 RaiseEvent StartFolderPathChanged(Me, EventArgs.Empty)
                 Return
             End If
             Using New Busy(False)
                 LoadTreeView(value)
             End Using
             ' Raised after the rebuild, so handlers already see the new nodes and Items.
             RaiseEvent StartFolderPathChanged(Me, EventArgs.Empty)
         End Set
     End Property

     ''' <summary>
     ''' The designer finds this method and ResetStartFolderPath by name: the path is written to
     ''' generated code only when it is non-empty, and Reset sets it back to empty.
     ''' </summary>
     Private Function ShouldSerializeStartFolderPath() As Boolean
         Return Not String.IsNullOrEmpty(_startFolderPath)
     End Function

     Private Sub ResetStartFolderPath()
         StartFolderPath = String.Empty
     End Sub

     Private Sub LoadTreeView(ByVal aFolderPath As String)
         ' Both are cleared even when the new path does not exist, so a missing folder leaves an
         ' empty tree and an empty list.
         Me.Nodes.Clear()
         _items.Clear()
         If IO.Directory.Exists(aFolderPath) Then
             Dim RootDir As New IO.DirectoryInfo(aFolderPath)
             ' The root gets a node but no dictionary entry; only its descendants are keyed.
             Dim RootNode As New TreeNode(RootDir.Name) With {.Tag = RootDir}
             Me.Nodes.Add(RootNode)
             LoadSubDirectoriesAndFiles(RootNode, RootDir)
         End If
         ' Expands only the root's first level.
         If Me.Nodes.Count > 0 Then Me.Nodes(0).Expand()
     End Sub

     ''' <summary>
     ''' Loads depth-first: each subfolder is recorded and fully loaded before the next one, and
     ''' this folder's files follow, so every folder's subfolders come before its files. Each node's
     ''' Tag holds its DirectoryInfo or FileInfo.
     ''' </summary>
     Private Sub LoadSubDirectoriesAndFiles(ByVal parentNode As TreeNode, ByVal parentDir As IO.DirectoryInfo)
         Dim subDirs As IO.DirectoryInfo() = parentDir.GetDirectories()
         For i As Integer = 0 To subDirs.Length - 1 Step 1
             Dim curDir As IO.DirectoryInfo = subDirs(i)
             ' Keys come from SuperFiles.RelativePath against the control's start path;
             ' Dictionary.Add throws if a key repeats.
             _items.Add(SuperFiles.RelativePath(curDir, StartFolderPath), New FolderTreeItem(curDir))
             Dim node As TreeNode = New TreeNode(curDir.Name) With {.Tag = curDir}
             parentNode.Nodes.Add(node)
             LoadSubDirectoriesAndFiles(node, curDir)
         Next
         Dim files As IO.FileInfo() = parentDir.GetFiles()
         For i As Integer = 0 To files.Length - 1 Step 1
             Dim curFile As IO.FileInfo = files(i)
             _items.Add(SuperFiles.RelativePath(curFile, StartFolderPath), New FolderTreeItem(curFile))
             Dim node As TreeNode = New TreeNode(curFile.Name) With {.Tag = curFile}
             parentNode.Nodes.Add(node)
         Next
     End Sub

End Class

Public Class FolderTreeItemList
    Inherits Dictionary(Of String, FolderTreeItem)

    Private StartFolder As DirectoryInfo

    Public Sub New()

    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property StartFolderPath() As String
        Get
            If StartFolder Is Nothing Then Return ""
            Return StartFolder.FullName
        End Get
        Set(ByVal Value As String)
            ' An empty or Nothing value leaves the previously set folder in place.
            If Value > "" Then
                StartFolder = New DirectoryInfo(Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set by CompareTo to the number of this list's entries that are newer than, or absent from,
    ''' the other list; folder entries count as well.
    ''' </summary>
    Private FilesToMoveCount As Integer

    ''' <summary>
    ''' Only this list's keys are walked, so entries that exist only in otherList keep whatever
    ''' status they had. For example, a key modified at 10:00 here and 09:00 there marks this entry
    ''' Newer and the other Older and adds 1 to this list's count; equal times mark both Match.
    ''' </summary>
    Public Sub CompareTo(ByVal otherList As FolderTreeItemList)
        ' Both counts restart at zero so repeated comparisons do not accumulate.
        FilesToMoveCount = 0
        otherList.FilesToMoveCount = 0
        For Each Entry As KeyValuePair(Of String, FolderTreeItem) In Me
            With Entry.Value
                If otherList.ContainsKey(Entry.Key) Then
                    With otherList(Entry.Key)
                        If Entry.Value.DateModified > .DateModified Then
                            Entry.Value.Status = FolderTreeItem.StatusTypes.Newer
                            FilesToMoveCount += 1
                            .Status = FolderTreeItem.StatusTypes.Older
                        ElseIf Entry.Value.DateModified < .DateModified Then
                            Entry.Value.Status = FolderTreeItem.StatusTypes.Older
                            .Status = FolderTreeItem.StatusTypes.Newer
                            otherList.FilesToMoveCount += 1
                        Else
                            Entry.Value.Status = FolderTreeItem.StatusTypes.Match
                            .Status = FolderTreeItem.StatusTypes.Match
                        End If
                    End With
                Else
                    ' Counted here, but neither copy method acts on it, because both require the
                    ' key to exist in the other list.
                    Entry.Value.Status = FolderTreeItem.StatusTypes.NoMatch
                    FilesToMoveCount += 1
                End If
            End With
        Next Entry
    End Sub

    Private ReadOnly Property ConfirmationText(ByVal otherList As FolderTreeItemList) As String
        Get
            ' Uses this list's count, so the number only fits after a CompareTo against the same
            ' other list.
            Return String.Format("Are you sure you want to synchronize {0} with {1}? {2} files will be copied or overwritten.",
                                 StartFolderPath, otherList.StartFolderPath, FilesToMoveCount)
        End Get
    End Property

    Public Sub SyncNewer(ByVal anotherList As FolderTreeItemList)
        ' Refreshes statuses and the count itself before asking.
        CompareTo(anotherList)
        If MessageBox.Show(ConfirmationText(anotherList), "Synchronization Confirmation",
                              MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            For Each Entry As KeyValuePair(Of String, FolderTreeItem) In Me
                With Entry.Value
                    ' Only entries marked Newer whose key also exists on the other side are
                    ' considered; folders are skipped below.
                    If .Status = FolderTreeItem.StatusTypes.Newer AndAlso
                        anotherList.ContainsKey(Entry.Key) Then

                        With anotherList(Entry.Key)

                            If Not Entry.Value.IsFolder Then

                                Try
                                    ' The destination is overwritten, and both statuses become
                                    ' Match only after the copy succeeds, so a failed file stays
                                    ' Newer; each file reports its own message box.
                                    Entry.Value.FileInfo.CopyTo(.FullName, True)
                                    Entry.Value.Status = FolderTreeItem.StatusTypes.Match
                                    .Status = FolderTreeItem.StatusTypes.Match
                                    MessageBox.Show(String.Format("Successfully synchronized newer file '{0}' over '{1}'.", Entry.Value.FullName, .FullName),
                                                    "Synchronization Success",
                                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Catch ex As Exception
                                    MessageBox.Show(String.Format("Error synchronizing file '{0}': {1}", Entry.Value.FullName, ex.Message),
                                                    "Synchronization Error",
                                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try

                            End If

                        End With

                    End If
                End With
            Next
        End If
    End Sub

    Public Sub ReplaceOlderFrom(ByVal anotherList As FolderTreeItemList)
        ' Count is used as a Boolean, so if either list is empty nothing happens and no prompt
        ' appears.
        If Me.Count Then
            If anotherList.Count Then
                ' No CompareTo here, so the statuses and the count come from the last comparison.
                If MessageBox.Show(ConfirmationText(anotherList), "Confirmation",
                                               MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                    For Each Entry As KeyValuePair(Of String, FolderTreeItem) In Me
                        With Entry.Value
                            If .IsFolder OrElse .Status <> FolderTreeItem.StatusTypes.Newer OrElse Not anotherList.ContainsKey(Entry.Key) Then
                                Continue For
                            End If
                            With anotherList.Item(Entry.Key)
                                Try
                                    ' The destination folder is created first if it no longer
                                    ' exists.
                                    Dim directoryPath As String = IO.Path.GetDirectoryName(.FullName)
                                    If Directory.Exists(directoryPath) = False Then
                                        Directory.CreateDirectory(directoryPath)
                                    End If
                                    ' Statuses are left unchanged after the copy, so calling this
                                    ' again without CompareTo copies the same files again.
                                    Entry.Value.FileInfo.CopyTo(.FullName, True) ' Overwrite existing file
                                    MessageBox.Show(String.Format("Synchronized {0} with {1}", Entry.Value.FullName, .FullName), "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Catch ex As Exception
                                    MessageBox.Show(String.Format("Failed to synchronize {0}: {1}",
                                                                  Entry.Value.FullName, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End With
                        End With
                    Next
                End If
            End If
        End If
    End Sub

    Public Sub DeleteAll()

    End Sub

End Class
