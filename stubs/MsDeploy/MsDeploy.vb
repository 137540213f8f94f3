' Stands in for Microsoft Web Deploy's msdeploy.exe, a Windows program that is not here. It takes
' the command lines Desktop Minder's Upload gives it (HostUpload: -verb:sync of a folder or of a
' manifest, -verb:dump -xml, -verb:delete of a manifest, with -skip, -whatif and DoNotDeleteRule)
' and does the work on this computer: the host account's server (computerName) names the folder
' the host keeps its sites in, and a content path is a folder below it. It answers in Web Deploy's
' own lines ("Info: Adding file (...)."), which the program reads back. A server that is not a
' folder is not reached.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Module MsDeploy

    ''' <summary>One side of a verb: its provider (contentPath, manifest) and its settings.</summary>
    Private NotInheritable Class Side
        Public Provider As String = ""
        Public Value As String = ""
        Public ReadOnly Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private Verb As String = ""
    Private Source As Side
    Private Dest As Side
    Private WhatIf As Boolean = False
    Private ReadOnly Skips As New List(Of KeyValuePair(Of String, Regex))

    Function Main(Args As String()) As Integer
        Try
            For Each Arg As String In Args
                If Arg.StartsWith("-verb:", StringComparison.OrdinalIgnoreCase) Then
                    Verb = Arg.Substring(6).ToLowerInvariant()
                ElseIf Arg.StartsWith("-source:", StringComparison.OrdinalIgnoreCase) Then
                    Source = Sided(Arg.Substring(8))
                ElseIf Arg.StartsWith("-dest:", StringComparison.OrdinalIgnoreCase) Then
                    Dest = Sided(Arg.Substring(6))
                ElseIf String.Equals(Arg, "-whatif", StringComparison.OrdinalIgnoreCase) Then
                    WhatIf = True
                ElseIf Arg.StartsWith("-skip:", StringComparison.OrdinalIgnoreCase) Then
                    Dim Rule As Side = Sided(Arg.Substring(6))
                    Dim Kind As String = If(Rule.Settings.ContainsKey("objectName"), Rule.Settings("objectName"), Rule.Value)
                    If Rule.Settings.ContainsKey("absolutePath") Then
                        Skips.Add(New KeyValuePair(Of String, Regex)(Kind, New Regex(Rule.Settings("absolutePath"))))
                    End If
                End If
                ' -enableRule:DoNotDeleteRule, -verbose and -xml change nothing here: a sync never deletes.
            Next
            Select Case Verb
                Case "sync" : Return Synced()
                Case "dump" : Return Dumped()
                Case "delete" : Return Deleted()
            End Select
            Console.WriteLine("Error: The verb """ & Verb & """ is not one this stand-in of Web Deploy knows.")
            Return 1
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>A provider and its settings, from "contentPath=""x"",computerName=""y"",...".</summary>
    Private Function Sided(Text As String) As Side
        Dim Made As New Side
        Dim First As Boolean = True
        For Each Part As Match In Regex.Matches(Text, "([^=,]+)(?:=(""[^""]*""|[^,]*))?")
            Dim Key As String = Part.Groups(1).Value.Trim()
            Dim Value As String = Part.Groups(2).Value.Trim().Trim(""""c)
            If First Then
                Made.Provider = Key
                Made.Value = Value
                First = False
            Else
                Made.Settings(Key) = Value
            End If
        Next
        Return Made
    End Function

    ''' <summary>The folder the host keeps its sites in, from the destination's computerName.</summary>
    Private Function HostFolder(Of_ As Side) As String
        Dim Named As String = ""
        If Of_ IsNot Nothing Then Of_.Settings.TryGetValue("computerName", Named)
        Named = If(Named, "").Trim()
        Dim Address As Uri = Nothing
        If Uri.TryCreate(Named, UriKind.Absolute, Address) AndAlso Address.IsFile Then Named = Address.LocalPath
        If Named = "" OrElse Not Path.IsPathRooted(Named) OrElse Not Directory.Exists(Named) Then
            Throw New IOException("ERROR_DESTINATION_NOT_REACHABLE: Could not connect to " & Named &
                                  ". This stand-in of Web Deploy reaches only a folder of this computer.")
        End If
        Return Named
    End Function

    ''' <summary>A content path of the host ("site/folder") as a path below the host's folder.</summary>
    Private Function OnHost(Host As String, Content As String) As String
        Dim Parts As String() = Content.Split({"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries)
        If Parts.Any(Function(P) P = "..") Then Throw New IOException("The content path " & Content & " leaves the host's folder.")
        Return Path.Combine({Host}.Concat(Parts).ToArray())
    End Function

    ''' <summary>Whether a skip rule of that kind leaves the path out; rules are written with Windows' backslashes.</summary>
    Private Function Skipped(Kind As String, FullPath As String) As Boolean
        Dim Windows As String = FullPath.Replace("/"c, "\"c)
        Return Skips.Any(Function(S) String.Equals(S.Key, Kind, StringComparison.OrdinalIgnoreCase) AndAlso
                                     (S.Value.IsMatch(FullPath) OrElse S.Value.IsMatch(Windows)))
    End Function

    ''' <summary>Copies one file to the host unless it is there already the same; says what it did.</summary>
    Private Sub Sent(FromFile As String, ToFile As String, Shown As String)
        Dim There As New FileInfo(ToFile)
        If There.Exists AndAlso There.Length = New FileInfo(FromFile).Length AndAlso
           File.ReadAllBytes(ToFile).SequenceEqual(File.ReadAllBytes(FromFile)) Then Return
        Console.WriteLine("Info: " & If(There.Exists, "Updating", "Adding") & " file (" & Shown & ").")
        If WhatIf Then Return
        Directory.CreateDirectory(Path.GetDirectoryName(ToFile))
        File.Copy(FromFile, ToFile, True)
    End Sub

    Private Function Synced() As Integer
        If Source Is Nothing OrElse Dest Is Nothing Then Throw New ArgumentException("A sync needs a -source and a -dest.")
        Dim Host As String = HostFolder(Dest)
        If String.Equals(Source.Provider, "manifest", StringComparison.OrdinalIgnoreCase) Then
            ' Two manifests list the same files in the same order: here, and there.
            Dim Here As List(Of String) = Listed(Source.Value)
            Dim There As List(Of String) = Listed(Dest.Value)
            If Here.Count <> There.Count Then Throw New InvalidDataException("The two manifests do not list as many paths.")
            For Index As Integer = 0 To Here.Count - 1
                Sent(Here(Index), OnHost(Host, There(Index)), There(Index))
            Next
        Else
            Dim From As String = Source.Value.TrimEnd("\"c, "/"c)
            If Not Directory.Exists(From) Then Throw New DirectoryNotFoundException("There is no folder " & From & ".")
            Dim Into As String = OnHost(Host, Dest.Value)
            If Not WhatIf Then Directory.CreateDirectory(Into)
            Walked(From, Into, Dest.Value.Trim("/"c))
        End If
        Console.WriteLine("Total changes: done.")
        Return 0
    End Function

    ' Sends a folder's files, and its folders that no rule leaves out.
    Private Sub Walked(From As String, Into As String, Shown As String)
        For Each One As String In Directory.GetFiles(From).OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase)
            If Skipped("filePath", One) Then Continue For
            Sent(One, Path.Combine(Into, Path.GetFileName(One)), Shown & "/" & Path.GetFileName(One))
        Next
        For Each Folder As String In Directory.GetDirectories(From).OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase)
            If Skipped("dirPath", Folder) Then Continue For
            Walked(Folder, Path.Combine(Into, Path.GetFileName(Folder)), Shown & "/" & Path.GetFileName(Folder))
        Next
    End Sub

    ''' <summary>The paths a sitemanifest lists, in its order.</summary>
    Private Function Listed(Manifest As String) As List(Of String)
        Return XDocument.Load(Manifest).Root.Elements("contentPath").
            Select(Function(E) CStr(E.Attribute("path"))).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList()
    End Function

    ' Writes the host's folder as Web Deploy's dump -xml does: an output holding a contentPath
    ' whose dirPath holds the folder's dirPath and filePath entries, by name.
    Private Function Dumped() As Integer
        If Source Is Nothing Then Throw New ArgumentException("A dump needs a -source.")
        Dim Host As String = HostFolder(Source)
        Dim Folder As String = OnHost(Host, Source.Value)
        If Not Directory.Exists(Folder) Then Throw New IOException("ERROR_DESTINATION_NOT_REACHABLE: The site " & Source.Value & " is not on the host (404).")
        Dim Shown As New XElement("output", New XElement("contentPath", New XAttribute("path", Source.Value), Dumping(Folder, Source.Value)))
        Console.WriteLine(Shown.ToString())
        Return 0
    End Function

    Private Function Dumping(Folder As String, Named As String) As XElement
        Dim Made As New XElement("dirPath", New XAttribute("path", Named))
        For Each Inside As String In Directory.GetDirectories(Folder).OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase)
            Made.Add(Dumping(Inside, Path.GetFileName(Inside)))
        Next
        For Each One As String In Directory.GetFiles(Folder).OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase)
            Made.Add(New XElement("filePath", New XAttribute("path", Path.GetFileName(One)), New XAttribute("size", New FileInfo(One).Length)))
        Next
        Return Made
    End Function

    ' Deletes from the host what the destination manifest lists, files and whole folders.
    Private Function Deleted() As Integer
        If Dest Is Nothing Then Throw New ArgumentException("A delete needs a -dest.")
        Dim Host As String = HostFolder(Dest)
        For Each Named As String In Listed(Dest.Value)
            Dim There As String = OnHost(Host, Named)
            If File.Exists(There) Then
                Console.WriteLine("Info: Deleting file (" & Named & ").")
                If Not WhatIf Then File.Delete(There)
            ElseIf Directory.Exists(There) Then
                For Each One As String In Directory.GetFiles(There, "*", SearchOption.AllDirectories)
                    Console.WriteLine("Info: Deleting file (" & Named & "/" & One.Substring(There.Length + 1).Replace("\"c, "/"c) & ").")
                Next
                If Not WhatIf Then Directory.Delete(There, True)
            End If
        Next
        Console.WriteLine("Total changes: done.")
        Return 0
    End Function

End Module
