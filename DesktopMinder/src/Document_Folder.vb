' Declares the state behind a folder view that lists a directory's entries in a NoticingList, with
' sort order, columns, icon image lists, timers and Win32 list-view messages, plus shared helpers
' used by other code. WatchedOf reads a folder's stored watched mode through Folder_Settings, and
' ModeOf maps that text onto WatchedShows. SayWatchedChanged raises the shared WatchedChanged
' event. FoldersShown reports the folders open across every live instance held in the shared
' Listing. LayoutForPictures picks a large-icon layout when most of a folder's shown items are
' images.
Imports FenreVel
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<Opens(FileKind.Folder)>
Partial Public Class Document_Folder
    Inherits Document_Base
    Private Bar As Panel
    Private WithEvents cmd_Up As Button
    Private WithEvents cmd_Refresh As Button
    Private cmd_Delete As Button
    Private cmd_Spam As SpamCan
    Private _SpamShown As Boolean = False
    Private ReadOnly Tips As New ToolTip

    Public Const UpGlyph As String = ChrW(&HE74A)

    Private ReadOnly Trail As New List(Of String)
    Private Retreating As Boolean = False
    Private ReadOnly Onward As New List(Of String)
    Private Advancing As Boolean = False

    ''' <summary>
    ''' Shared by all instances. FoldersShown locks on this list itself while reading it, so
    ''' anything that changes it needs to hold the same lock.
    ''' </summary>
    Private Shared ReadOnly Listing As New List(Of Document_Folder)
    ''' <summary>
    ''' Keys here and in the other case-insensitive dictionaries use ordinal comparison that ignores
    ''' case, so "C:\Temp" and "c:\temp" land on the same entry.
    ''' </summary>
    Private ReadOnly Postures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Returning As String = ""
    Private UpChild As String = ""
    Private UpTo As String = ""

    Private WithEvents List As NoticingList
    Private Body As Panel
    Private Emptiness As LinkLabel
    Private ReadOnly Icons As New ImageList
    Private CurrentFolder As IO.DirectoryInfo

    Private SortKey As String = FolderColumns.NameKey
    Private SortAscending As Boolean = True
    Public Const NoSort As String = "None"
    Private Arranged As New List(Of String)
    ''' <summary>
    ''' Shared across every instance, unlike Ranks, which each view holds for itself.
    ''' </summary>
    Private Shared ReadOnly Carried As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private Ranks As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Private Showing As New List(Of FolderColumn)
    Private Present As New List(Of FileKind)
    Private Shared ReadOnly Boldface As New Font("Segoe UI", 8.25F, FontStyle.Bold)
    ''' <summary>
    ''' Each entry pairs a System.IO.FileAttributes bit value with the one-letter mark kept for it;
    ''' the values are single bits, so any combination can be tested entry by entry.
    ''' </summary>
    Private Shared ReadOnly Letters() As (Bit As Integer, Letter As Char) = {(1, "R"c), (2, "H"c), (4, "S"c), (16, "D"c), (32, "A"c),
        (2048, "C"c), (16384, "E"c), (1024, "L"c), (4096, "O"c), (4194304, "M"c), (524288, "P"c), (1048576, "U"c)}
    Private Possible As New List(Of FolderColumn)
    Private Readers As New Dictionary(Of FileKind, FolderColumn())

    Private _ShowHidden As Boolean = False
    Private _ShowExtensions As Boolean = True
    Private _Flat As Boolean = False
    Private _FlatOn As Boolean = False
    Private _FlatTruncated As Boolean = False
    Private _FlatSpoke As Boolean = False
    Private FlatContext As Threading.SynchronizationContext = Nothing
    ''' <summary>
    ''' ThreadStatic gives each thread its own copy of this counter, starting at 0 on every thread.
    ''' </summary>
    <ThreadStatic>
    Private Shared ReadingFor As Integer

    Private _Watched As WatchedShows = WatchedShows.All
    Public Shared Event WatchedChanged(FolderPath As String)

    Private Hearing As Boolean = False
    Private Settings As Folder_Settings
    Private Details As ShellDetails

    Public Const ImagePercent = 80

    Private _OpeningOf As String = ""
    Private _Deciding As Boolean = False
    Private _OpenedAs As String = ""
    Private _ShownHere As Integer = 0
    Private _PicturesHere As Integer = 0

    Private _MailRoot As String = ""
    Private _Unread As HashSet(Of String)
    Private _Bold As Font

    Private _HearingMail As Boolean = False
    ''' <summary>
    ''' 3,600,000 ms, so this timer ticks once an hour while enabled.
    ''' </summary>
    Private WithEvents MailHour As New Timer With {.Interval = 3_600_000}
    Private _SortWasMail As Boolean = False

    Private ListedFrom As String = ""
    ''' <summary>
    ''' Win32 list-view message numbers (LVM_FIRST 0x1000 plus an offset) for SendMessage.
    ''' LVM_GETCOLUMNWIDTH, LVM_SETCOLUMNWIDTH and LVM_GETEDITCONTROL are declared further down.
    ''' </summary>
    Private Const LVM_SCROLL As Integer = 4116
    Private Const LVM_GETCOLUMNWIDTH As Integer = 4125
    Private Relisting As Integer = 0
    Private Hourglass As Busy
    Private InPlaceAt As Date = Date.MinValue
    Private ChooseAfter As String = ""
    Private Const EchoSeconds As Integer = 4
    Private Unwritten As String = ""
    Private UnwrittenHidden As Boolean? = Nothing
    Private UnwrittenExtensions As Boolean? = Nothing
    Private UnwrittenWatched As WatchedShows? = Nothing
    Private UnwrittenFlat As Boolean? = Nothing
    Private UnwrittenSaid As Boolean = False

    Private Const Narrowest As Integer = 24
    Private Heading As Boolean = False
    Private HeadedFor As String = ""
    Private ReadOnly Given As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private WithEvents Keeper As New Timer With {.Interval = 500}
    Private Unkept As Boolean = False
    Private Measured As Integer = 0
    Private Const LVM_SETCOLUMNWIDTH As Integer = 4126

    ''' <summary>
    ''' Sized MediumSide square. Casting 32 to ColorDepth gives Depth32Bit, because that enum's
    ''' values equal their bit counts.
    ''' </summary>
    Private ReadOnly Big As New ImageList With {
        .ImageSize = New Size(MediumSide, MediumSide),
        .ColorDepth = CType(MediumSide, ColorDepth)
    }
    Private ReadOnly Slots As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private Awaited As String = ""
    Private AwaitedNaming As Boolean = False
    Private Owed As Boolean = False

    Private Choices As MenuStrip

    Friend Const MediumSide As Integer = 32
    Friend Const LargeSide As Integer = 128
    Friend Const ExtraLargeSide As Integer = 256

    Private _Side As Integer = MediumSide
    Private _Qualifier As String = ""
    Private _InCloud As Boolean = False
    Private ReadOnly Faced As New Dictionary(Of Image, Integer)
    Private FacedCount As Integer = 0
    Private ReadOnly Subjects As New Dictionary(Of String, IO.FileSystemInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Lines As New Dictionary(Of String, ListViewItem)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Asked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Fetching As Integer = 0
    Private WithEvents Sweep As New Timer With {.Interval = 80}
    Private ReadOnly Ahead As New Dictionary(Of String, Foresight)(StringComparer.OrdinalIgnoreCase)
    Private Const AheadRows = 80
    Private Const FirstPaintWait = 2
    Private Context As Threading.SynchronizationContext
    Private ReadOnly Arrivals As New List(Of Arrival)
    Private Const Handful As Integer = 24
    Private WithEvents Dresser As New Timer With {.Interval = 60}
    Private ReadOnly Cells As New Concurrent.ConcurrentQueue(Of Cell)
    Private WithEvents Setter As New Timer With {.Interval = 60}
    Private Measuring As Func(Of String, Double?) = Nothing
    Private Remembered As Dictionary(Of String, String) = Nothing
    Private _FacetsWere As String = ""
    Private _RefreshLit As Boolean = False
    ''' <summary>
    ''' Raw user32 SendMessage, used to send the LVM_ messages declared in this class straight to a
    ''' control handle.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    Private Const LVM_GETEDITCONTROL As Integer = &H1018
    Private Naming As Boolean = False
    Private CellBox As TextBox = Nothing
    Private CellRow As ListViewItem = Nothing
    Private CellColumn As Integer = -1
    Private WithEvents CellPoised As New Timer
    Private PressedRow As ListViewItem = Nothing
    Private PressedAlone As Boolean = False
    Private PressedQuickly As Boolean = False
    Private LastPress As Long = 0
    Private WithEvents NameBand As ListBand
    Private Aiming As ListViewItem = Nothing
    Private Lifting As Boolean = False
    Private Site As DropSite
    Private RuleLine As DropRule = Nothing
    Private _Ears As FolderEars
    Private Removing As Boolean = False
    Private _HiddenHere As Integer = 0
    Private _Room As Long = -1
    Private _RoomOn As String = ""
    Private _RoomAt As Date = Date.MinValue
    Private _RoomAsking As Boolean = False
    Private BulkPanel As BulkRenamePanel
    Private BulkOut As SlideBox
    Private BulkRestored As Document_Host
    Private BulkRestoring As Boolean
    Private WithEvents Settle As New Timer With {.Interval = 60}

    ''' <summary>
    ''' Compares case-insensitively, so "hide" and "HIDE" both give Hide. Any other text, including
    ''' Nothing or an empty string, falls through to All.
    ''' </summary>
    Private Shared Function ModeOf(Said As String) As WatchedShows
        If String.Equals(Said, "Hide", StringComparison.OrdinalIgnoreCase) Then
            Return WatchedShows.Hide
        ElseIf String.Equals(Said, "Only", StringComparison.OrdinalIgnoreCase) Then
            Return WatchedShows.Only
        Else
            Return WatchedShows.All
        End If
    End Function

    ''' <summary>
    ''' Never throws. A null or empty path, or any exception while building Folder_Settings or
    ''' reading its mode, gives All, the same result as an unrecognised stored value.
    ''' </summary>
    Public Shared Function WatchedOf(FolderPath As String) As WatchedShows
        Try
            If String.IsNullOrEmpty(FolderPath) Then Return WatchedShows.All
            Return ModeOf(New Folder_Settings(FolderPath).WatchedMode())
        Catch ex As Exception
            Return WatchedShows.All
        End Try
    End Function

    ''' <summary>
    ''' Any exception thrown by a handler is swallowed here, so the code raising the change carries
    ''' on regardless of subscribers.
    ''' </summary>
    Private Shared Sub SayWatchedChanged(FolderPath As String)
        Try
            RaiseEvent WatchedChanged(FolderPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Collects the full path of each instance that currently has a folder. Instances with no
    ''' CurrentFolder are skipped, and an exception on one instance skips only that one.
    ''' </summary>
    Public Shared Function FoldersShown() As List(Of String)
        Dim Found As New List(Of String)
        SyncLock Listing
            For Each Shown As Document_Folder In Listing
                Try
                    If Shown.CurrentFolder IsNot Nothing Then
                        Found.Add(Shown.CurrentFolder.FullName)
                    End If
                Catch ex As Exception
                End Try
            Next
        End SyncLock
        ' Two views open on the same folder with different letter case are reported once. Distinct
        ' keeps the first spelling met in Listing order.
        Return Found.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Returns an empty string when either count is zero or negative, so an empty folder or one
    ''' with no pictures never switches layout.
    ''' </summary>
    Public Shared Function LayoutForPictures(Images As Integer, Shown As Integer) As String
        If Shown <= 0 OrElse Images <= 0 Then
            Return ""
        Else
            ' Counts widen to Long before multiplying, so large counts can't overflow Integer. The
            ' test is Images/Shown above ImagePercent percent: 9 of 10 gives 900 > 800 and returns
            ' the large-icon layout, while exactly 8 of 10 gives 800, which is not greater, and
            ' returns "".
            Return If(CLng(Images) * 100 > CLng(Shown) * ImagePercent, Stated(View.LargeIcon, LargeSide), "")
        End If
    End Function
End Class
