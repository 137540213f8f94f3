''' <summary>
''' A site's login, kept by the diary — the site, its address, the user
''' name, the password and notes, with an id and the time of the last change.
''' </summary>
Public NotInheritable Class PasswordEntry

    ''' <summary>The entry's id — a fresh GUID, so that it bears no trace of
    ''' what it keeps.</summary>
    Public Property Id As String = Guid.NewGuid.ToString("N")

    ''' <summary>The site's name.</summary>
    Public Property Site As String = ""
    ''' <summary>Where the site is.</summary>
    Public Property Address As String = ""
    ''' <summary>Who logs in at the site.</summary>
    Public Property UserName As String = ""
    ''' <summary>The secret the entry keeps.</summary>
    Public Property Password As String = ""

    ''' <summary>Any notes you want to keep about the site.</summary>
    Public Property Notes As String = ""

    ''' <summary>When it last was changed.</summary>
    Public Property Changed As Date = Date.UtcNow

    ''' <summary>Whether the entry is flagged as damaged.</summary>
    Public Property Damaged As Boolean = False

    ''' <summary>A copy of the entry.</summary>
    Public Function Copy() As PasswordEntry
        ' The copy keeps the same Id and Changed time. It is the same entry, not a new one.
        Return New PasswordEntry With {.Id = Id, .Site = Site, .Address = Address,
                                       .UserName = UserName, .Password = Password,
                                       .Notes = Notes, .Changed = Changed,
                                       .Damaged = Damaged}
    End Function

    ''' <summary>The host part of an address, lower-cased, with a leading www.
    ''' taken off. Empty where no host can be read.</summary>
    Public Shared Function HostOf(Address As String) As String
        Try
            ' Nothing is treated the same as empty.
            Dim Trimmed = If(Address, "").Trim
            If Trimmed = "" Then Return ""
            Dim Site As Uri = Nothing
            If Not Uri.TryCreate(Trimmed, UriKind.Absolute, Site) OrElse Site.Host = "" Then
                If Not Uri.TryCreate("https://" & Trimmed, UriKind.Absolute, Site) OrElse Site.Host = "" Then Return ""
            End If
            Dim Host = Site.Host.ToLowerInvariant
            Return If(Host.StartsWith("www.", StringComparison.Ordinal) AndAlso Host.Length > 4,
                      Host.Substring(4), Host)
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
