Imports System.IO

''' <summary>
''' The Application facts: what a Properties sheet can say about a program, whether met itself or through a shortcut, and
''' what a shortcut that points at something other than a program points at.
''' </summary>
Public NotInheritable Class ApplicationFacts

    ''' <summary>The name the Properties sheet group gives to the Application facts.</summary>
    Public Const Group As String = "Application"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Whether this is a program, or a shortcut to one. It will not raise.
    ''' </summary>
    Public Shared Function IsProgram(ByVal FullPath As String) As Boolean
        ' Program answers "" on any failure, so this answers False rather than raising.
        Return Not Program(FullPath) = ""
    End Function

    ''' <summary>
    ''' What this thing names when it names a program, else nothing: either it is one, or it is a shortcut whose arrow names one.
    ''' </summary>
    Private Shared Function Program(ByVal FullPath As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return ""
            Dim Target As String = FullPath
            ' A shortcut is followed once: a shortcut to a shortcut fails the kind test below.
            If Shortcuts.IsShortcut(FullPath) Then Target = Shortcuts.TargetOf(FullPath)
            If String.IsNullOrWhiteSpace(Target) Then Return ""
            Dim Kind As String = IO.Path.GetExtension(Target).ToLowerInvariant()
            ' The kind is compared lower-cased, so ".EXE" counts. Only these three kinds are
            ' programs.
            If Kind = ".exe" OrElse Kind = ".com" OrElse Kind = ".scr" Then Return Target
            Return ""
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes a program's facts into the Properties sheet: a program itself, or the program a shortcut to one points at; else,
    ''' of a shortcut, at least what the arrow points at. It will not raise.
    ''' </summary>
    Public Shared Sub Describe(ByVal Sheet As PropertySheet, ByVal FullPath As String)
        If Sheet Is Nothing OrElse String.IsNullOrWhiteSpace(FullPath) Then Return
        Dim Target As String = Program(FullPath)
        If Not Target = "" Then
            Application(Sheet, FullPath, Target)
        ElseIf Shortcuts.IsShortcut(FullPath) Then
            Pointed(Sheet, FullPath)
        End If
    End Sub

    ''' <summary>
    ''' A program's own facts filed in the Application group: name, location, product, description, version, company, copyright,
    ''' size and date; and, for a shortcut, the arguments it gives, its start place and its comment. A program that cannot be
    ''' reached or is not there says so instead.
    ''' </summary>
    Private Shared Sub Application(ByVal Sheet As PropertySheet, ByVal FullPath As String, ByVal Target As String)
        Dim Fold As PropertyGroup = Sheet.GroupNamed(Group)
        Dim AShortcut As Boolean = Shortcuts.IsShortcut(FullPath)
        Fold.Add("Name", IO.Path.GetFileName(Target))
        Fold.Add("Location", IO.Path.GetDirectoryName(Target))
        ' Unreachable is tested first so a silent network computer is not reported as a removed
        ' program. A folder, like anything that is not a file, counts as not there.
        Dim How As Reach.Found = Reach.Look(Target)
        If How = Reach.Found.Unreachable Then
            Fold.Add("Status", "Cannot be reached just now: the computer it is on is not answering.")
            Return
        ElseIf Not How = Reach.Found.AFile Then
            Fold.Add("Status", "Not there: the program has moved or been removed.")
            Return
        End If
        ' A file without version facts can raise here. It is caught so that size, date and
        ' shortcut facts are still written.
        Try
            Dim Built As FileVersionInfo = FileVersionInfo.GetVersionInfo(Target)
            Put(Fold, "Product", Built.ProductName)
            Put(Fold, "Description", Built.FileDescription)
            ' The product version is preferred, and the file version is used only where the
            ' product version is blank.
            Put(Fold, "Version", If(Said(Built.ProductVersion) <> "", Built.ProductVersion, Built.FileVersion))
            Put(Fold, "Company", Built.CompanyName)
            Put(Fold, "Copyright", Built.LegalCopyright)
        Catch Ex As Exception
        End Try
        Stamped(Fold, Target)
        If AShortcut Then
            Dim Way As Shortcuts.Link = Shortcuts.Details(FullPath)
            If Not Way Is Nothing Then
                Put(Fold, "Arguments", Way.Arguments)
                Put(Fold, "Start in", Way.WorkingDirectory)
                Put(Fold, "Comment", Way.Description)
            End If
        End If
    End Sub

    ''' <summary>
    ''' What a shortcut itself points at where that is not itself a program: the Properties sheet says so, sparing the user the
    ''' chase. A file is left to the document module that would describe it.
    ''' </summary>
    Private Shared Sub Pointed(ByVal Sheet As PropertySheet, ByVal LinkPath As String)
        Dim Target As String = Shortcuts.TargetOf(LinkPath)
        If String.IsNullOrWhiteSpace(Target) Then
            Sheet.GroupNamed("Target").Add("Status", "The shortcut points at nothing that can be read.")
            Return
        End If
        Dim How As Reach.Found = Reach.Look(Target)
        Dim AFolder As Boolean = How = Reach.Found.AFolder
        ' The target's own group name is used, except that "Storage" and "Handling" are filed
        ' under "Target" instead.
        Dim Fold As String = StorageFacts.Describes(Target, AFolder)
        If Fold = "Storage" OrElse Fold = "Handling" Then Fold = "Target"
        Dim Account As PropertyGroup = Sheet.GroupNamed(Fold)
        ' The trailing separator is trimmed so a folder target such as "C:\Tools\" is named
        ' "Tools" rather than "".
        Account.Add("Name", IO.Path.GetFileName(Target.TrimEnd(Path.DirectorySeparatorChar)))
        ' A root such as "C:\" has no parent, so the target itself stands as the location.
        Account.Add("Location", If(IO.Path.GetDirectoryName(Target), Target))
        If How = Reach.Found.Unreachable Then
            Account.Add("Status", "Cannot be reached just now: the computer it is on is not answering.")
            Return
        ElseIf Not AFolder AndAlso Not How = Reach.Found.AFile Then
            Account.Add("Status", "Not there: it has moved or been removed.")
            Return
        End If
        ' A folder has no size, so only a file is stamped.
        If Not AFolder Then Stamped(Account, Target)
        Dim Way As Shortcuts.Link = Shortcuts.Details(LinkPath)
        If Not Way Is Nothing Then Put(Account, "Comment", Way.Description)
        Try
            Dim File As New FileItem(Target)
            Dim Describer As Document_Base = Document_Type_Registry.DescriberFor(File)
            If Not Describer Is Nothing Then
                ' The describer may retitle the sheet. The title is restored so the sheet keeps
                ' naming the shortcut, and a failing describer leaves the facts already written.
                Dim Title As String = Sheet.Title
                Describer.Describing(Sheet, New List(Of FileItem) From {File})
                Sheet.Title = Title
            End If
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>The target's size and when it was last written.</summary>
    Private Shared Sub Stamped(ByVal Fold As PropertyGroup, ByVal Target As String)
        Try
            Dim Stamp As New FileInfo(Target)
            Fold.Add("Size", Sized(Stamp.Length))
            Fold.Add("Modified", LocalDates.ForFacts(Stamp.LastWriteTime))
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Adds a fact only should it have anything said of it.</summary>
    Private Shared Sub Put(ByVal Fold As PropertyGroup, ByVal Label As String, ByVal Value As String)
        ' Said turns Nothing into "", so Trim is never called on Nothing.
        If Not Said(Value) = "" Then Fold.Add(Label, Value.Trim())
    End Sub

    ''' <summary>A value trimmed, or empty where there is none.</summary>
    Private Shared Function Said(ByVal Value As String) As String
        Return If(Value, "").Trim()
    End Function

    ''' <summary>A size read plainly, scaled to whether it runs to kilobytes or to megabytes.</summary>
    Private Shared Function Sized(ByVal Bytes As Long) As String
        ' Steps are 1024. For example, 1536 gives "1.5 KB (1,536 bytes)". Anything from 1,048,576
        ' bytes up is shown in MB, so gigabytes read as thousands of MB.
        If Bytes < 1024L Then Return CStr(Bytes) & " bytes"
        If Bytes < 1024L * 1024L Then Return (Bytes / 1024.0).ToString("0.0") & " KB (" & Bytes.ToString("N0") & " bytes)"
        Return (Bytes / (1024.0 * 1024.0)).ToString("0.0") & " MB (" & Bytes.ToString("N0") & " bytes)"
    End Function

End Class
