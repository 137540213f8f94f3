Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports FenreVel

' <summary>
' A reference file (.dmref): a small INI "pointer" to a path elsewhere, carrying no content
' of its own.
'
' Modeled as plain path fields read from 3 INI keys rather than as a tagged variant, since every
' field here is a path to the real file. The size of the real file and an optional length are
' recorded beside them.
'
' Paths, in order of trust:
'   Target   Path relative to where the reference is placed.
'   OneDrive Path relative to a OneDrive root.
'   Full     The absolute path.
'
' `Resolve` reads them in that order (a rooted Target is taken as it stands), and then, when all
' paths have failed to match and a search is asked for, searches for a file by name and by size.
' </summary>

Public NotInheritable Class Reference

    Public Const Extension As String = ".dmref"
    Private Const Section As String = "Link"

    Public Property Target As String = ""
    Public Property OneDrive As String = ""
    Public Property Full As String = ""
    ''' <summary>
    ''' -1 means no size was recorded. The search then takes the first file with the right name.
    ''' </summary>
    Public Property Size As Long = -1
    Public Property [Length] As String = ""

    ''' <summary>
    ''' Instances come only from Read, which returns Nothing rather than a reference with no
    ''' path.
    ''' </summary>
    Private Sub New()
    End Sub

    ' <summary>
    ' Whether a full path names a reference file.
    ' </summary>

    Public Shared Function Names( FullPath as String ) As Boolean
        ' Nothing is treated as "" and any exception gives False, so a malformed path never
        ' counts as a reference.
        Try
            Return Path.GetExtension( If( FullPath, "" ) ).Equals( Extension,
                StringComparison.OrdinalIgnoreCase )
        Catch ex as Exception
            Return False
        End Try
    End Function

    Public Shared Function Read( LinkPath as String ) As Reference
        Try
            If String.IsNullOrWhiteSpace( LinkPath ) OrElse ( Not File.Exists( LinkPath ) ) Then
                Return Nothing
            End If

            Dim Ini as New IniFile( LinkPath )
            If Ini.ReadFailed Then
                Return Nothing
            End If

            Dim Link as New Reference With
                {
                    .Target   = Ini.Value( Section, "Target" ),
                    .OneDrive = Ini.Value( Section, "OneDrive" ),
                    .Full     = Ini.Value( Section, "Full" ),
                    .[Length] = Ini.Value( Section, "Length" )
                }

            ' Size is parsed with the invariant culture, matching how Write stores it. A
            ' missing or non-numeric value leaves Size at -1.
            Dim Size as Long
            If Long.TryParse( Ini.Value( Section, "Size" ), NumberStyles.Integer,
                CultureInfo.InvariantCulture, Size ) Then
                Link.Size = Size
            End If

            ' A file with none of the three paths points nowhere and is treated as unreadable.
            If Link.Target = "" AndAlso Link.OneDrive = "" AndAlso Link.Full = "" Then
                Return Nothing
            End If
            Return Link
        Catch ex as Exception
            Return Nothing
        End Try
    End Function

    ' <summary>
    ' Writes a reference file at LinkPath that points at TargetPath, recording its path relative
    ' to the reference, its full path, its OneDrive-relative path when it lies inside a OneDrive
    ' root, and its size when the file exists.
    ' </summary>

    Public Shared Function Write( LinkPath as String, TargetPath as String, Optional LengthSeconds as String = "" ) _
                                 As Boolean
        Try
            If String.IsNullOrWhiteSpace( LinkPath ) OrElse String.IsNullOrWhiteSpace( TargetPath ) Then
                Return False
            End If

            ' Both sides are made absolute before taking the relative path. For example, a
            ' link C:\A\B\x.dmref to C:\A\C\f.txt stores Target "..\C\f.txt". On another drive
            ' the relative path comes back absolute, which is why Resolve takes a rooted
            ' Target as it stands.
            Dim Real as String  = Path.GetFullPath( TargetPath )
            Dim By as String    = Path.GetDirectoryName( Path.GetFullPath( LinkPath ) )
            Dim Ini as New IniFile( LinkPath )

            Ini.Value( Section, "Target" ) = FenreVel.Net48.GetRelativePath( By, Real )
            Ini.Value( Section, "Full" )   = Real

            Dim Here as String = InsideOneDrive( Real )
            If Here <> "" Then
                Ini.Value( Section, "OneDrive" ) = Here
            Else
                ' Removing the key means an earlier OneDrive path does not outlive a move out
                ' of OneDrive.
                Ini.Remove( Section, "OneDrive" )
            End If

            ' Failing to read the size does not stop the reference from being written. It is
            ' only recorded without a Size.
            Try
                If File.Exists( Real ) Then
                    Ini.Value( Section, "Size" ) = ( New FileInfo( Real ).Length ).ToString(
                        CultureInfo.InvariantCulture )
                End If
            Catch ex as Exception
            End Try

            ' An empty LengthSeconds writes no Length key.
            If LengthSeconds <> "" Then
                Ini.Value( Section, "Length" ) = LengthSeconds
            End If

            Return Ini.Save( False )
        Catch ex as Exception
            Return False
        End Try
    End Function

    ' <summary>
    ' Returns a file name for a new reference to TargetPath that is not yet taken in InFolder.
    ' </summary>

    Public Shared Function NameFor( TargetPath as String, InFolder as String ) As String
        ' The trailing separator is trimmed so that a folder path yields the folder's name
        ' rather than "".
        Dim Base as String = Path.GetFileName( If( TargetPath, "" ).TrimEnd(
            Path.DirectorySeparatorChar ) )
        Dim Stem as String = Path.GetFileNameWithoutExtension( Base )
        Dim Type as String = Path.GetExtension( Base )

        ' For "cat.jpg" this tries "cat.jpg.dmref", then "cat (2).jpg.dmref", "cat
        ' (3).jpg.dmref" and so on. Numbering starts at 2 and the loop stops at 1000.
        Dim Name as String = Base & Extension
        Dim N    as Integer = 1
        Do While File.Exists( Path.Combine( InFolder, Name ) ) AndAlso N < 1000
            N = N + 1
            Name = Stem & " (" & N.ToString( CultureInfo.InvariantCulture ) & ")" & Type & Extension
        Loop
        Return Name
    End Function

    Public Shared Function OneDriveRoots( ) As List( Of String )
        Dim Found as New List( Of String )

        ' These variables often name the same folder. Roots are compared case-insensitively
        ' after trimming the separator, so each folder appears once. A variable that is unset
        ' or unusable is skipped.
        For Each SetName As String in { "OneDrive", "OneDriveConsumer", "OneDriveCommercial" }
            Try
                Dim Value as String = Environment.GetEnvironmentVariable( SetName )
                If String.IsNullOrWhiteSpace( Value ) Then
                    Continue For
                End If

                Dim Root as String = Path.GetFullPath( Value ).TrimEnd( Path.DirectorySeparatorChar )
                If Not Found.Contains( Root, StringComparer.OrdinalIgnoreCase ) Then
                    Found.Add( Root )
                End If
            Catch ex as Exception
            End Try
        Next
        Return Found
    End Function

    Private Shared Function InsideOneDrive( FullPath as String ) As String
        For Each Root As String in OneDriveRoots( )
            ' The separator is appended so that the root "C:\Users\x\OneDrive" does not match
            ' "C:\Users\x\OneDrive Old\f.txt". The +1 drops that separator from the result.
            If FullPath.StartsWith( Root & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase ) Then
                Return FullPath.Substring( Root.Length + 1 )
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' This budget is shared by every search, and one change affects all later calls.
    ''' </summary>
    Public Shared Property SearchBudget as TimeSpan = TimeSpan.FromSeconds( 10 )

    ' <summary>
    ' The Result of resolving a reference file.
    '
    ' How names the step that found Path ("relative", "OneDrive", "full", or "search"), and 
    ' Rewritten whether the reference file was rewritten to point at Path (it is when a rewrite was
    ' asked for and the find was not by the relative path).
    ' When Path is empty, the real file could not be found by any means.
    ' </summary>

    Public NotInheritable Class Resolution
        Public Property Path as String     = ""
        Public Property How as String      = ""
        Public Property Rewritten as Boolean

        Public ReadOnly Property Found as Boolean
            Get
                Return Path <> ""
            End Get
        End Property
    End Class

    ' <summary>
    ' Resolves a reference file. Each recorded path is tried in order of trust: relative, then 
    ' OneDrive-relative, then absolute. A rooted relative path is taken as it stands.
    '
    ' When Search is True and the recorded paths all fail, the OneDrive folders are searched for
    ' the real file by name and size, within SearchBudget.
    ' When Rewrite is True and the real file is found other than by the relative path, the
    ' reference file is rewritten to point at it.
    ' </summary>

    Public Shared Function Resolve( LinkPath as String, Optional Search as Boolean = False,
                Optional Rewrite as Boolean = False, Optional Cancel as CancellationToken = Nothing _
                ) As Resolution
        ' This Resolution is returned empty, meaning Found is False, whenever the link cannot
        ' be read or nothing matches.
        Dim Said as New Resolution

        Dim Link as Reference = Read( LinkPath )
        If Link Is Nothing Then
            Return Said
        End If

        Dim By as String = ""
        Try
            By = Path.GetDirectoryName( Path.GetFullPath( LinkPath ) )
        Catch ex as Exception
            Return Said
        End Try

        ' By the placement element, then one OneDrive root at a time, then absolute path.
        If Link.Target <> "" Then
            Try
                Dim Real as String = If( Path.IsPathRooted( Link.Target ),
                    Link.Target, Path.GetFullPath( Path.Combine( By, Link.Target ) ) )
                If There( Real ) Then 
                    Return Found( Said, Real, "relative", LinkPath, Link, Rewrite )
                End If
            Catch ex as Exception
            End Try
        End If

        If Link.OneDrive <> "" Then
            ' Every root is tried, because the same relative path may exist under a personal
            ' root or a work root.
            For Each Root As String in OneDriveRoots( )
                Try
                    Dim Real as String = Path.GetFullPath( Path.Combine( Root, Link.OneDrive ) )
                    If There( Real ) Then
                        Return Found( Said, Real, "OneDrive", LinkPath, Link, Rewrite )
                    End If
                Catch ex as Exception
                End Try
            Next
        End If

        ' Full is checked as recorded, without being normalized.
        If Link.Full <> "" AndAlso There( Link.Full ) Then
            Return Found( Said, Link.Full, "full", LinkPath, Link, Rewrite )
        End If

        ' No path was valid; look for a file with the name of the original.
        If Search Then
            Dim WantedName as String = NameWanted( Link )
            If WantedName <> "" Then
                ' With Size -1 the first file with the wanted name is accepted.
                Dim Real as String = LookedFor( WantedName, Link.Size, Cancel )
                If Real <> "" Then
                    Return Found( Said, Real, "search", LinkPath, Link, Rewrite )
                End If
            End If
        End If
        Return Said
    End Function

    ' <summary>
    ' Resolve run off the GUI thread, for a reference file on a slow drive or in a OneDrive
    ' folder that may not be synced. Searches and rewrites unless told otherwise.
    ' </summary>

    Public Shared Function ResolveAsync( LinkPath as String, Optional Search as Boolean = True,
            Optional Rewrite as Boolean = True, Optional Cancel as CancellationToken = Nothing ) _
            As Task( Of Resolution )
        ' When Cancel is already set, the task may end cancelled instead of yielding a
        ' Resolution.
        Return Task.Run( Function( ) Resolve( LinkPath, Search, Rewrite, Cancel ), Cancel )
    End Function

    Private Shared Function There( FullPath as String ) As Boolean
        Try
            Dim Find As Reach.Found = Reach.Look( FullPath )
            ' Folders count as found, since a reference may point at a folder.
            Return Find = Reach.Found.AFile OrElse Find = Reach.Found.AFolder
        Catch ex as Exception
            Return False
        End Try
    End Function

    Private Shared Function Found( Said as Resolution, FullPath as String, How as String, LinkPath as String,
            Link as Reference, Rewrite as Boolean ) As Resolution
        Said.Path = FullPath
        Said.How  = How
        ' A find by the relative path needs no rewrite, because the link already leads there.
        ' Any other find rewrites all the paths from the place actually found.
        If ( How <> "relative" ) AndAlso Rewrite Then
            Said.Rewritten = Write( LinkPath, FullPath )
        End If
        Return Said
    End Function

    ' <summary>
    ' The file name to search for: the name in the full path, else the OneDrive path's
    ' name, else the relative path's.
    ' </summary>

    Private Shared Function NameWanted( Link as Reference ) As String
        ' The order here is Full, OneDrive, Target, unlike the order of trust used for paths.
        For Each Recorded As String in { Link.Full, Link.OneDrive, Link.Target }
            If Recorded = "" Then
                Continue For
            End If
            Dim Name As String = Path.GetFileName(
                Recorded.TrimEnd( Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar ) )
            If Name <> "" Then
                Return Name
            End If
        Next
        Return ""
    End Function

    Private Shared Function LookedFor( Name as String, Size as Long, Cancel as CancellationToken ) As String
        Dim Watch as Stopwatch = Stopwatch.StartNew( )

        For Each Root As String in OneDriveRoots( )
            Try
                If Not Directory.Exists( Root ) Then
                    Continue For
                End If
                For Each Found As String in Directory.EnumerateFiles( Root, Name, SearchOption.AllDirectories )
                    ' Budget and cancellation are checked only as each name match arrives. On
                    ' either, the whole search gives "" without trying further roots.
                    If Cancel.IsCancellationRequested OrElse Watch.Elapsed > SearchBudget Then
                        Return ""
                    End If
                    If Size < 0 Then
                        Return Found
                    End If
                    If ( New FileInfo( Found ) ).Length = Size Then
                        Return Found
                    End If
                Next
            Catch ex as Exception
            End Try
        Next
        Return ""
    End Function

End Class
