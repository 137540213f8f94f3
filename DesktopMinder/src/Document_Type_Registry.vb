Imports System.IO
Imports System.Reflection

' Cross-assembly type registration.
'
' Document descendants declare which files they open by attribute.
' Any number of assemblies can contribute Document types: teach them
' with Learn, and the same registry answers "who opens/creates this
' file?" for every consumer (menus, double-click viewing, the
' Desktop grid, the "+ New" blank builder).
'
' The program's own assembly is learned once at startup; a plugin
' calls Learn(ItsOwnAssembly) so the host never has to reference it.
Public NotInheritable Class Document_Type_Registry

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs on first use of the class, so the host assembly is learned before any other call is
    ''' answered.
    ''' </summary>
    Shared Sub New()
        Learn(GetType(Document_Base).Assembly)
    End Sub

    ' ===== Learning ===============================================
    '
    ' Scans the given assembly for concrete Document_Base subclasses
    ' and puts their ownership claims into the one registry.
    Public Shared Sub Learn(ByVal Where As Assembly)

        If Where Is Nothing Then Return

        Dim DocBase As Type = GetType(Document_Base)

        Dim Types() As Type
        Try
            Types = Where.GetTypes()
        Catch Ex As ReflectionTypeLoadException
            ' Types that failed to load come back as Nothing; the rest are still learned.
            Types = Ex.Types.Where(Function(T) T IsNot Nothing).ToArray()
        Catch Ex As Exception
            ' Any other failure means this assembly contributes nothing; the registry keeps
            ' what it had.
            Return
        End Try

        ' Sorting by name makes the outcome independent of GetTypes order. For a shared
        ' extension or kind, the class whose name sorts last wins. Insert(0) below puts that
        ' class's judgment first.
        For Each T As Type In Types.OrderBy(Function(X) X.Name)

            If T.IsAbstract OrElse Not DocBase.IsAssignableFrom(T) Then Continue For

            ' Whole-folder judgment — only for classes marked with
            ' OpensFoldersAttribute that expose ClaimsFolder.
            If T.GetCustomAttributes(GetType(OpensFoldersAttribute), False).Length > 0 Then
                Dim ClaimsFolder As MethodInfo =
                    T.GetMethod("ClaimsFolder", BindingFlags.Public Or BindingFlags.Static, Nothing, {GetType(String)}, Nothing)
                If ClaimsFolder IsNot Nothing AndAlso ClaimsFolder.ReturnType Is GetType(Boolean) Then
                    Dim Fn As Func(Of String, Boolean) =
                        Function(P As String) CBool(ClaimsFolder.Invoke(Nothing, {P}))
                    Dim OwnerType As Type = T
                    ' Removing the type first means learning the same assembly again moves its
                    ' judge to the front rather than adding a duplicate.
                    Judges.RemoveAll(Function(J) J.Key Is OwnerType)
                    ' Newest first: a judge learned later, by name order or by a later Learn
                    ' call, is asked before every earlier one.
                    Judges.Insert(0, New KeyValuePair(Of Type, Func(Of String, Boolean))(OwnerType, Fn))
                End If
            End If

            ' Per-file judgment — for classes marked with
            ' OpensFilesAttribute that expose ClaimsFile. OwnerFor
            ' consults it before the name-based rules.
            If T.GetCustomAttributes(GetType(OpensFilesAttribute), False).Length > 0 Then
                Dim ClaimsFile As MethodInfo =
                    T.GetMethod("ClaimsFile", BindingFlags.Public Or BindingFlags.Static, Nothing, {GetType(String)}, Nothing)
                If ClaimsFile IsNot Nothing AndAlso ClaimsFile.ReturnType Is GetType(Boolean) Then
                    Dim Fn As Func(Of String, Boolean) =
                        Function(P As String) CBool(ClaimsFile.Invoke(Nothing, {P}))
                    Dim OwnerType As Type = T
                    FileJudges.RemoveAll(Function(J) J.Key Is OwnerType)
                    FileJudges.Insert(0, New KeyValuePair(Of Type, Func(Of String, Boolean))(OwnerType, Fn))
                End If
            End If

            ' A method turning the class away from particular files —
            ' read by OwnerFor through Willing.
            Dim DeclinesMethod As MethodInfo =
                T.GetMethod("Declines", BindingFlags.Public Or BindingFlags.Static, Nothing, {GetType(String)}, Nothing)
            If DeclinesMethod IsNot Nothing AndAlso DeclinesMethod.ReturnType Is GetType(Boolean) Then
                Dim Turn As Func(Of String, Boolean) =
                    Function(P As String) CBool(DeclinesMethod.Invoke(Nothing, {P}))
                Refusals(T) = Turn
            End If

            ' Self-registration: a Document class describes its own
            ' text conversion — returns TextConversions.Entry.
            Dim ConvertsText As MethodInfo =
                T.GetMethod("ConvertsText", BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly,
                            Nothing, Type.EmptyTypes, Nothing)
            If ConvertsText IsNot Nothing AndAlso ConvertsText.ReturnType Is GetType(TextConversions.Entry) Then
                TextConversions.Register(CType(ConvertsText.Invoke(Nothing, Nothing), TextConversions.Entry))
            End If

            ' Declared file-to-file conversion — returns FileConversions.Entry.
            Dim ConvertsFile As MethodInfo =
                T.GetMethod("ConvertsFile", BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly,
                            Nothing, Type.EmptyTypes, Nothing)
            If ConvertsFile IsNot Nothing AndAlso ConvertsFile.ReturnType Is GetType(FileConversions.Entry) Then
                FileConversions.Register(CType(ConvertsFile.Invoke(Nothing, Nothing), FileConversions.Entry))
            End If

            For Each A As OpensAttribute In T.GetCustomAttributes(GetType(OpensAttribute), False)
                If A.Extension <> "" Then
                    ' Stored exactly as the attribute gives it, without passing through
                    ' Suffix.
                    ByExtension(A.Extension) = T
                Else
                    ByKind(A.Kind) = T
                End If
            Next

        Next

        ' Runs once per Learn, after all claims are in, so no reader keeps a view object built
        ' under the old claims.
        Forget()

    End Sub

    ' Declared ownership by extension; a declaration always beats
    ' the kind map.
    Public Shared Sub Claim(ByVal Extension As String, ByVal Owner As Type)

        ' Normalised so that "txt" and ".txt" claim the same key that OwnerFor looks up.
        ByExtension(Suffix(Extension)) = Owner

        Forget()

    End Sub

    Public Shared Sub Claim(ByVal Kind As FenreVel.FileKind, ByVal Owner As Type)
        ByKind(Kind) = Owner
        Forget()
    End Sub

    ' Empties the Document_Base view objects that are kept per type,
    ' so that after any change to the registry the next reader gets
    ' the current answer rather than a stale cached one.
    Private Shared Sub Forget()

        ' Cached view objects are only dropped, not disposed, because a reader may still hold
        ' one from DescriberFor. The shared Unknown object in Nobody is left alone.
        SyncLock Asked
            Asked.Clear()
        End SyncLock

        ' Forces MadeFolderKinds to rebuild from the current judges on its next call.
        MadeFolders = Nothing

    End Sub

    ' The ownership that is declared now: every claim by kind and
    ' extension, the folder and file judgments, plus the per-type
    ' refusals. A caller that shifts ownership temporarily can take
    ' this snapshot and hand it back to Restore later.
    Public Shared Function Snapshot() As Ownership

        ' The collections are copied, so later claims do not alter the snapshot; the judgment
        ' delegates themselves are shared. The extension copy keeps OrdinalIgnoreCase. Text
        ' and file conversions registered by Learn are not part of it.
        Return New Ownership(
            New Dictionary(Of FenreVel.FileKind, Type)(ByKind),
            New Dictionary(Of String, Type)(ByExtension, StringComparer.OrdinalIgnoreCase),
            New List(Of KeyValuePair(Of Type, Func(Of String, Boolean)))(Judges),
            New List(Of KeyValuePair(Of Type, Func(Of String, Boolean)))(FileJudges),
            New Dictionary(Of Type, Func(Of String, Boolean))(Refusals)
        )

    End Function

    Public Shared Sub Restore(ByVal Taken As Ownership)

        If Taken Is Nothing Then Return

        ' The existing collections are refilled rather than replaced, so ByExtension keeps its
        ' case-insensitive comparer. The snapshot is only read, so one snapshot can be
        ' restored more than once.
        ByKind.Clear()
        For Each Pair In Taken.Kinds
            ByKind(Pair.Key) = Pair.Value
        Next

        ByExtension.Clear()
        For Each Pair In Taken.Extensions
            ByExtension(Pair.Key) = Pair.Value
        Next

        Judges.Clear()
        Judges.AddRange(Taken.Folders)

        FileJudges.Clear()
        FileJudges.AddRange(Taken.Files)

        Refusals.Clear()
        For Each Pair In Taken.Turned
            Refusals(Pair.Key) = Pair.Value
        Next

        ' The kind claims may have changed while their view objects are still held, so the
        ' cached objects are dropped here.
        Forget()

    End Sub

    ' A snapshot of the creatable kinds: one NewFile blank per
    ' owner, ordered for a menu (group, then rank, then caption).
    Public Shared Function Blanks() As List(Of NewFile)

        Dim L As New List(Of NewFile)
        Dim Seen As New HashSet(Of Type)

        ' Owners known only through a folder or file judgment count
        ' only when they declare their own Blank.
        Dim BuilderOwners As IEnumerable(Of Type) = Judges.Select(Function(J) J.Key)
        Dim Everyone As IEnumerable(Of Type) = BuilderOwners.Concat(FileJudges.Select(Function(J) J.Key))

        For Each Owner As Type In ByKind.Values.Concat(ByExtension.Values).Concat(Everyone)

            ' Seen gives one blank per owner, even when an owner holds several kinds or
            ' extensions.
            If Owner Is Nothing OrElse Not Seen.Add(Owner) Then Continue For
            ' A judge-only owner needs a Blank declared on its own class. A Blank it merely
            ' inherits does not count.
            If Everyone.Contains(Owner) AndAlso Not ByKind.Values.Contains(Owner) AndAlso Not ByExtension.Values.Contains(Owner) _
                        AndAlso Owner.GetMethod("Blank", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly) Is Nothing Then Continue For

            Try
                Dim One As NewFile = Keep(Owner).Blank()
                ' A blank that throws or returns Nothing is dropped, and the rest of the menu
                ' still builds.
                If One IsNot Nothing Then L.Add(One)
            Catch Ex As Exception
                ' A view object minting its own blank is its own business
            End Try

        Next

        ' The sort key is the group, or the caption when there is no group, so ungrouped items
        ' interleave with groups. For example, an ungrouped "Image" sorts before the group
        ' "Text"; within a group, Rank orders before Caption.
        Return L.OrderBy(Function(F) If(F.Group <> "", F.Group, F.Caption), StringComparer.CurrentCultureIgnoreCase).
                 ThenBy(Function(F) F.Rank).
                 ThenBy(Function(F) F.Caption, StringComparer.CurrentCultureIgnoreCase).
                 ToList()

    End Function

    ' Extension -> owner, but only for the folder-openers that
    ' declare their own Blank. Cached until the next Forget.
    Private Shared Function MadeFolderKinds() As Dictionary(Of String, Type)

        Dim C As Dictionary(Of String, Type) = MadeFolders
        If C IsNot Nothing Then Return C

        C = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)

        ' Copied so that view objects built by Keep below cannot disturb the loop over Judges.
        For Each Owner As Type In Judges.Select(Function(J) J.Key).ToList()
            Try
                If Owner.GetMethod("Blank", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly) Is Nothing Then Continue For

                Dim One As NewFile = Keep(Owner).Blank()
                ' A blank without an extension cannot name a folder kind.
                If One Is Nothing OrElse One.Extension = "" Then Continue For

                ' When several folder-openers make the same extension, the one later in Judges
                ' order overwrites the earlier.
                C(One.Extension) = Owner
            Catch Ex As Exception
                ' a view object's Blank is its own business
            End Try
        Next

        MadeFolders = C
        Return C

    End Function

    ' Is this path a folder made by a folder-opener, and does that
    ' opener's judgment claim it?
    Public Shared Function IsDocumentFolder(ByVal FullPath As String) As Boolean

        If String.IsNullOrEmpty(FullPath) Then Return False

        Try
            ' Trailing separators are trimmed so that a path ending in a separator still
            ' yields the folder's extension rather than "".
            Dim Ext As String = Path.GetExtension(FullPath.TrimEnd(Path.DirectorySeparatorChar,
                                                                   Path.AltDirectorySeparatorChar))
            If Ext = "" Then Return False

            Dim Owner As Type = Nothing
            If Not MadeFolderKinds().TryGetValue(Ext, Owner) Then Return False

            For Each Judge As KeyValuePair(Of Type, Func(Of String, Boolean)) In Judges
                ' Only the judge of the owner that makes this extension decides; other judges
                ' are not asked.
                If Judge.Key Is Owner Then Return Judge.Value(FullPath)
            Next
        Catch Ex As Exception
            ' a failing judgment means it is not a document folder
        End Try

        Return False

    End Function

    ' Every extension that a declared folder-opener makes.
    Public Shared Function MadeFolderExtensions() As IEnumerable(Of String)

        Return MadeFolderKinds().Keys.ToList()

    End Function

    ' One place that adds the Blanks to a menu. Groups become
    ' submenus; the caller passes what to do with the chosen blank.
    Public Shared Sub AddBlanks(ByVal Into As System.Windows.Forms.ToolStripItemCollection,
                                ByVal Chosen As Action(Of NewFile))

        ' Groups merge case-insensitively. Each submenu is titled by the first blank of its
        ' group and placed where that blank falls in Blanks order.
        Dim Groups As New Dictionary(Of String, System.Windows.Forms.ToolStripMenuItem)(StringComparer.CurrentCultureIgnoreCase)

        For Each One As NewFile In Blanks()

            Dim I As New System.Windows.Forms.ToolStripMenuItem(One.Caption)
            AddHandler I.Click, Sub() Chosen(One)

            If One.Group = "" Then
                Into.Add(I)
            Else
                Dim Head As System.Windows.Forms.ToolStripMenuItem = Nothing
                If Not Groups.TryGetValue(One.Group, Head) Then
                    Head = New System.Windows.Forms.ToolStripMenuItem(One.Group)
                    Groups(One.Group) = Head
                    Into.Add(Head)
                End If
                Head.DropDownItems.Add(I)
            End If

        Next

    End Sub

    ' ===== The judgment ===========================================

    Private Shared ReadOnly ByKind As New Dictionary(Of FenreVel.FileKind, Type)
    Private Shared ReadOnly Judges As New List(Of KeyValuePair(Of Type, Func(Of String, Boolean)))
    Private Shared ReadOnly FileJudges As New List(Of KeyValuePair(Of Type, Func(Of String, Boolean)))
    ' Refusals are per owner type (not per kind).
    Private Shared ReadOnly Refusals As New Dictionary(Of Type, Func(Of String, Boolean))
    Private Shared ReadOnly ByExtension As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Asked As New Dictionary(Of Type, Document_Base)
    Private Shared Nobody As Document_Base = Nothing
    Private Shared MadeFolders As Dictionary(Of String, Type) = Nothing


    ''' <summary>
    ''' Not cleared by Forget: whether a type declares FolderKindText cannot change at run time.
    ''' </summary>
    Private Shared ReadOnly Worded As New Dictionary(Of Type, Boolean)


    Public Shared ReadOnly Property Extensions As IReadOnlyCollection(Of String)
        Get
            ' A copy, so callers are unaffected by later claims.
            Return ByExtension.Keys.ToList()
        End Get
    End Property

    Public Shared ReadOnly Property Kinds As IReadOnlyCollection(Of FenreVel.FileKind)
        Get
            Return ByKind.Keys.ToList()
        End Get
    End Property

    ' The folder judgment, one class at a time, in Judges order.
    Public Shared Function ClaimedBy(ByVal FullPath As String) As Type

        If String.IsNullOrEmpty(FullPath) Then Return Nothing

        ' The first claiming judge wins, most recently learned first. A throwing judge counts
        ' as not claiming.
        For Each Judge As KeyValuePair(Of Type, Func(Of String, Boolean)) In Judges
            Try
                If Judge.Value(FullPath) Then Return Judge.Key
            Catch Ex As Exception
                ' a folder-opener's judgment must never bring down the host
            End Try
        Next

        Return Nothing

    End Function

    ' The kind text an owner describes for this folder, from the
    ' first judge that declares one and claims the path; empty when
    ' none does.
    Public Shared Function KindTextOf(ByVal FullPath As String) As String
        If String.IsNullOrEmpty(FullPath) Then Return ""
        For Each Judge As KeyValuePair(Of Type, Func(Of String, Boolean)) In Judges
            ' Judges without their own FolderKindText are skipped before their judgment runs,
            ' so those judgments are never called here.
            If Not HasWord(Judge.Key) Then Continue For
            Try
                ' A Nothing kind text becomes "". A failure in the judge or in building the
                ' view object moves on to the next judge.
                If Judge.Value(FullPath) Then Return If(Keep(Judge.Key).FolderKindText(), "")
            Catch
            End Try
        Next
        Return ""
    End Function

    ' Does this owner declare its own FolderKindText? One reflection, memoized.
    Private Shared Function HasWord(ByVal Owner As Type) As Boolean
        SyncLock Worded
            Dim Has As Boolean = False
            If Worded.TryGetValue(Owner, Has) Then Return Has
            Try
                Dim M As MethodInfo =
                    Owner.GetMethod("FolderKindText", BindingFlags.Public Or BindingFlags.Instance)
                ' A FolderKindText inherited from Document_Base does not count; an override
                ' anywhere below it does.
                Has = (M IsNot Nothing AndAlso Not M.DeclaringType Is GetType(Document_Base))
            Catch
                Has = False
            End Try
            Worded(Owner) = Has
            Return Has
        End SyncLock
    End Function


    Public Shared Function OwnerFor(ByVal FullPath As String,
                                    ByVal Kind As FenreVel.FileKind) As Type

        Dim Owner As Type = Nothing

        ' Folder judgment first.
        If Kind = FenreVel.FileKind.None AndAlso Not String.IsNullOrEmpty(FullPath) Then
            Dim JudgedOwner As Type = ClaimedBy(FullPath)
            ' A folder judgment is returned as is; it never passes through Willing, so
            ' Declines cannot veto it.
            If JudgedOwner IsNot Nothing Then Return JudgedOwner
        End If

        ' Then the file judgment.
        If Not Kind = FenreVel.FileKind.None AndAlso Not String.IsNullOrEmpty(FullPath) Then
            For Each Judge As KeyValuePair(Of Type, Func(Of String, Boolean)) In FileJudges
                Try
                    If Judge.Value(FullPath) Then Return Judge.Key
                Catch Ex As Exception
                    ' a file judge's failure must not bring down the judgment
                End Try
            Next
        End If

        ' Then ownership declared by extension.
        Dim Ext As String = Suffix(Path.GetExtension(If(FullPath, "")))
        If Ext <> "" AndAlso ByExtension.TryGetValue(Ext, Owner) Then
            ' An extension claim ends the search: when its owner declines the path the answer
            ' is Nothing, and the kind claim below is never tried.
            Return Willing(Owner, FullPath)
        End If

        ' Then the script kind for script files.
        If Not Kind = FenreVel.FileKind.None AndAlso ItemMenu.IsScript(FullPath) Then
            If ByKind.TryGetValue(FenreVel.FileKind.Script, Owner) Then
                Return Willing(Owner, FullPath)
            Else

                Return Nothing

            End If
        End If

        ' Then the claim by kind.
        If ByKind.TryGetValue(Kind, Owner) Then
            Return Willing(Owner, FullPath)
        End If

        Return Nothing

    End Function


    ' A turn-away applied after ownership is decided: the owner's
    ' Declines method may refuse the path. Path-less requests get
    ' no veto.
    Private Shared Function Willing(ByVal Owner As Type,
                                    ByVal FullPath As String) As Type

        Dim Refuse As Func(Of String, Boolean) = Nothing

        If Owner Is Nothing OrElse String.IsNullOrEmpty(FullPath) Then
            Return Owner
        ElseIf Not Refusals.TryGetValue(Owner, Refuse) Then
            Return Owner
        End If

        Try
            ' True means refused. An owner whose Declines throws keeps the path.
            If Refuse(FullPath) Then Return Nothing
        Catch Ex As Exception
            ' a declining method's failure must not become a refusal
        End Try

        Return Owner

    End Function


    Public Shared Function OwnerFor(ByVal Item As FileItem) As Type
        If Item Is Nothing Then Return Nothing
        Return OwnerFor(Item.FullName, Item.Kind)
    End Function

    ' Can this exact Item be viewed — is ownership assigned at all?
    Public Shared Function HasViewerFor(ByVal Item As FileItem) As Boolean
        Return OwnerFor(Item) IsNot Nothing
    End Function

    Public Shared Function HasViewerFor(ByVal Kind As FenreVel.FileKind) As Boolean
        ' Only the kind map is consulted. Extension claims, judgments and refusals do not
        ' count here.
        Return ByKind.ContainsKey(Kind)
    End Function

    ' A fresh, unloaded Document — or Nothing when nothing owns it.
    Public Shared Function CreateFor(ByVal Item As FileItem) As Document_Base
        Return Build(OwnerFor(Item))
    End Function

    Public Shared Function CreateFor(ByVal Kind As FenreVel.FileKind) As Document_Base
        Dim Owner As Type = Nothing
        ' Ignores judgments and extension claims.
        If Not ByKind.TryGetValue(Kind, Owner) Then Return Nothing
        Return Build(Owner)
    End Function

    ' A fresh Document for a yet-to-be-created item named Name,
    ' owner chosen by the same path rules as OwnerFor.
    Public Shared Function CreateForButterfly(ByVal Name As String) As Document_Base

        Try
            If String.IsNullOrWhiteSpace(Name) Then Return Nothing

            Dim Owner As Type = OwnerFor(Name, FenreVel.FileKinds.KindOf(Name, False))
            If Owner Is Nothing Then Return Nothing

            ' The owner may decline items created this way.
            If Not Keep(Owner).AcceptsButterfly Then Return Nothing

            Return Build(Owner)

        Catch Ex As Exception
            Return Nothing
        End Try

    End Function

    Private Shared Function Build(ByVal Owner As Type) As Document_Base
        If Owner Is Nothing Then Return Nothing
        Try
            ' This needs a public parameterless constructor; any failure yields Nothing. The
            ' new instance is not kept, so Forget never disposes it.
            Return DirectCast(Activator.CreateInstance(Owner), Document_Base)
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ' The kept describing Document for this file.
    Public Shared Function DescriberFor(ByVal Item As FileItem) As Document_Base
        Return Keep(OwnerFor(Item))
    End Function

    Public Shared Function DescriberFor(ByVal FullPath As String,
                                        ByVal Kind As FenreVel.FileKind) As Document_Base
        Return Keep(OwnerFor(FullPath, Kind))
    End Function

    Public Shared Function DescriberFor(ByVal Kind As FenreVel.FileKind) As Document_Base
        Dim Owner As Type = Nothing
        ByKind.TryGetValue(Kind, Owner)
        Return Keep(Owner)
    End Function

    ' Kept, one view object per owner across the program; Unknown when
    ' nothing owns — never Nothing back.
    Private Shared Function Keep(ByVal Owner As Type) As Document_Base

        If Owner Is Nothing Then Return Unknown()

        Dim Found As Document_Base = Nothing
        SyncLock Asked
            ' A stored Nothing is treated as absent and rebuilt.
            If Asked.TryGetValue(Owner, Found) AndAlso Found IsNot Nothing Then Return Found
        End SyncLock

        ' Built outside the lock: a view object's constructor may
        ' consult this registry.
        Dim Made As Document_Base = Build(Owner)
        If Made Is Nothing Then Return Unknown()

        Dim Lost As Document_Base = Nothing
        SyncLock Asked
            ' Another caller may have stored a view object while ours was built outside the
            ' lock. The first stored one is kept and ours is disposed, so every reader shares
            ' one instance per owner.
            If Asked.TryGetValue(Owner, Found) AndAlso Found IsNot Nothing Then
                Lost = Made
                Made = Found
            Else
                Asked(Owner) = Made
            End If
        End SyncLock
        ' Disposal happens outside the lock, and its failure is swallowed so that the caller
        ' still gets the kept object.
        If Lost IsNot Nothing Then
            Try
                Lost.Dispose()
            Catch Ex As Exception
                ' a view object's disposal is its own business
            End Try
        End If

        Return Made

    End Function

    Private Shared Function Unknown() As Document_Base
        SyncLock Asked
            ' Built lazily under the same lock as Asked, so only one Unknown ever exists.
            If Nobody Is Nothing Then Nobody = New Document_Unknown()
            Return Nobody
        End SyncLock
    End Function

    ''' <summary>
    ''' For example, " txt " becomes ".txt" and ".txt" stays as is, while Nothing or blank gives
    ''' "". Case is kept; lookups compare without case.
    ''' </summary>
    Public Shared Function Suffix(ByVal Extension As String) As String
        Dim E As String = If(Extension, "").Trim()
        If E = "" Then Return ""
        If Not E.StartsWith(".") Then E = "." & E
        Return E
    End Function


    ' Opaque snapshot token — internals build it, whoever changes
    ' ownership just carries it, and Restore takes it back.
    Public NotInheritable Class Ownership

        ''' <summary>
        ''' These hold the copies made by Snapshot, and Restore only reads them.
        ''' </summary>
        Friend ReadOnly Kinds As Dictionary(Of FenreVel.FileKind, Type)
        Friend ReadOnly Extensions As Dictionary(Of String, Type)
        Friend ReadOnly Folders As List(Of KeyValuePair(Of Type, Func(Of String, Boolean)))
        Friend ReadOnly Files As List(Of KeyValuePair(Of Type, Func(Of String, Boolean)))
        Friend ReadOnly Turned As Dictionary(Of Type, Func(Of String, Boolean))

        Friend Sub New(ByVal NewKinds As Dictionary(Of FenreVel.FileKind, Type),
                       ByVal NewExtensions As Dictionary(Of String, Type),
                       ByVal NewFolders As List(Of KeyValuePair(Of Type, Func(Of String, Boolean))),
                       ByVal NewFiles As List(Of KeyValuePair(Of Type, Func(Of String, Boolean))),
                       ByVal NewTurned As Dictionary(Of Type, Func(Of String, Boolean)))
            Kinds = NewKinds
            Extensions = NewExtensions
            Folders = NewFolders
            Files = NewFiles
            Turned = NewTurned
        End Sub

    End Class

End Class
