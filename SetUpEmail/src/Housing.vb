''' <summary>
''' Where mailboxes are kept: mail's house in the PIM folder beside the desktop folders (the Social
''' desktop shows it), as Desktop Minder keeps it, and each mailbox a folder of its own in it. A
''' new mailbox also gets a shortcut on the Home desktop, beside Set Up Email's own.
''' </summary>
Friend NotInheritable Class Housing

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Mail's house: the PIM folder's Mail, where the folder above the Desktop holds the PIM
    ''' folder; "" when there is no Desktop folder.
    ''' </summary>
    Public Shared ReadOnly Property HousePath As String
        Get
            Try
                Return IO.Path.Combine(IO.Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.Desktop)).FullName, "PIM", "Mail")
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>Mail's house, made when it is not there yet; "" when there is none or it cannot be made.</summary>
    Public Shared ReadOnly Property House As String
        Get
            Try
                Dim Folder As String = HousePath
                If Folder <> "" Then IO.Directory.CreateDirectory(Folder)
                Return Folder
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A name as a folder may carry it: without the characters no file name may hold, and without
    ''' spaces and dots at its ends. "Work: Old?" gives "Work Old"; a name of nothing but those gives "".
    ''' </summary>
    Public Shared Function Legal(Name As String) As String
        Dim Kept As New Text.StringBuilder
        For Each C As Char In If(Name, "")
            If Array.IndexOf(IO.Path.GetInvalidFileNameChars(), C) < 0 AndAlso "<>:""/\|?*".IndexOf(C) < 0 Then Kept.Append(C)
        Next
        Return Text.RegularExpressions.Regex.Replace(Kept.ToString, "\s+", " ").Trim(" "c, "."c)
    End Function

    ''' <summary>
    ''' The name a mailbox is offered from its address: the domain's own name, capitalised, so
    ''' "ann@mail.norbenia.com" gives "Norbenia" and "bob@yahoo.co.uk" gives "Yahoo". "" when the
    ''' domain has no dot.
    ''' </summary>
    Public Shared Function Called(Address As String) As String
        Dim Domain As String = Address.Substring(Address.LastIndexOf("@"c) + 1).Trim.TrimEnd("."c)
        Dim Labels As String() = Domain.Split("."c)
        If Labels.Length < 2 Then Return ""
        ' The label before the top level, or the one before that when it is a second level such as
        ' co or com (co.uk, com.au).
        Dim At As Integer = Labels.Length - 2
        If At > 0 AndAlso {"co", "com", "org", "net", "ac", "gov", "edu"}.Contains(Labels(At).ToLowerInvariant) Then At -= 1
        Dim Name As String = Legal(Labels(At))
        If Name = "" Then Return ""
        Return Char.ToUpperInvariant(Name(0)) & Name.Substring(1)
    End Function

    ''' <summary>
    ''' A folder in House for a new mailbox called Name, that is not there yet: "Work", then
    ''' "Work (2)", "Work (3)" and so on.
    ''' </summary>
    Public Shared Function Free(House As String, Name As String) As String
        Dim Stem As String = Legal(Name)
        Dim Folder As String = IO.Path.Combine(House, Stem)
        Dim Count As Integer = 1
        While IO.Directory.Exists(Folder) OrElse IO.File.Exists(Folder)
            Count += 1
            Folder = IO.Path.Combine(House, Stem & " (" & Count.ToString & ")")
        End While
        Return Folder
    End Function

    ''' <summary>
    ''' Puts a shortcut called Name to the mailbox in Folder on the Home desktop, where Set Up
    ''' Email's own shortcut is. Returns the shortcut, or "" when none could be made.
    ''' </summary>
    Public Shared Function Point(Name As String, Folder As String) As String
        Try
            Dim Home As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            If Home = "" OrElse Not IO.Directory.Exists(Home) Then Return ""
            Dim Link As String = IO.Path.Combine(Home, Legal(Name) & ".lnk")
            Dim Count As Integer = 1
            While IO.File.Exists(Link)
                Count += 1
                Link = IO.Path.Combine(Home, Legal(Name) & " (" & Count.ToString & ").lnk")
            End While
            Dim Shell As Object = CreateObject("WScript.Shell")
            Dim Made As Object = Shell.CreateShortcut(Link)
            Made.TargetPath = Folder
            Made.WorkingDirectory = Folder
            Made.Save()
            Return Link
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
