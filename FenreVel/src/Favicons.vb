Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' The little pictures web sites give of themselves (favicon.ico), fetched in the background and
''' kept for the session, one per site; and, for each site asked about, whether it is gone (it
''' answers that the page is not found), not gone, or not yet known. Also reads the pictures out
''' of an icon file.
''' </summary>
Public NotInheritable Class Favicons

    Private Sub New()
    End Sub

    Private Shared ReadOnly Faces As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Fetching As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Verdicts As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Private Const Patience As Integer = 8000

    ''' <summary>The site's picture when it has been fetched; Nothing until then, the fetch being
    ''' started in the background on the first asking.</summary>
    Public Shared Function For_(Address As String) As Image
        Dim Site As Uri = SiteOf(Address)
        If Site Is Nothing Then Return Nothing
        SyncLock Faces
            Dim Face As Image = Nothing
            If Faces.TryGetValue(Site.Host, Face) Then Return Face
            If Not Fetching.Add(Site.Host) Then Return Nothing
        End SyncLock
        Task.Run(Sub()
                     Dim Face As Image = Nothing
                     Try
                         Face = Decoded(Fetched(New Uri(Site, "/favicon.ico")))
                     Catch ex As Exception
                     End Try
                     SyncLock Faces
                         ' A site with no picture keeps Nothing, so it is not fetched again.
                         Faces(Site.Host) = Face
                         Fetching.Remove(Site.Host)
                     End SyncLock
                 End Sub)
        Return Nothing
    End Function

    ''' <summary>True when the address was found gone, False when it answered, Nothing when it has
    ''' not been checked (or could not be reached).</summary>
    Public Shared Function Verdict(Address As String) As Boolean?
        Dim Site As Uri = SiteOf(Address)
        If Site Is Nothing Then Return Nothing
        SyncLock Verdicts
            Dim Gone As Boolean
            If Verdicts.TryGetValue(Site.AbsoluteUri, Gone) Then Return Gone
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>Checks in the background whether the address is gone, and tells Heard the
    ''' verdict on the thread that asked. An address that cannot be reached gets no verdict.</summary>
    Public Shared Sub CheckLater(Address As String, Heard As Action(Of Boolean))
        Dim Site As Uri = SiteOf(Address)
        If Site Is Nothing Then Exit Sub
        Dim Home As SynchronizationContext = SynchronizationContext.Current
        Task.Run(Sub()
                     Dim Gone As Boolean
                     Try
                         Dim Asking As HttpWebRequest = CType(WebRequest.Create(Site), HttpWebRequest)
                         Asking.Method = "HEAD"
                         Asking.Timeout = Patience
                         Asking.AllowAutoRedirect = True
                         Using Answer As WebResponse = Asking.GetResponse()
                         End Using
                         Gone = False
                     Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                         Dim Status As HttpStatusCode = CType(ex.Response, HttpWebResponse).StatusCode
                         Gone = Status = HttpStatusCode.NotFound OrElse Status = HttpStatusCode.Gone
                     Catch ex As Exception
                         Exit Sub
                     End Try
                     SyncLock Verdicts
                         Verdicts(Site.AbsoluteUri) = Gone
                     End SyncLock
                     If Heard Is Nothing Then Exit Sub
                     If Home Is Nothing Then
                         Heard(Gone)
                     Else
                         Home.Post(Sub(State) Heard(Gone), Nothing)
                     End If
                 End Sub)
    End Sub

    ''' <summary>A picture read from the bytes of an icon file, or of any picture file; Nothing
    ''' when they hold none.</summary>
    Public Shared Function Decoded(Bytes As Byte()) As Image
        If Bytes Is Nothing OrElse Bytes.Length < 6 Then Return Nothing
        Dim Icon As Image = Largest(Bytes)
        If Icon IsNot Nothing Then Return Icon
        Try
            Using Stream As New MemoryStream(Bytes)
                Using Read As Image = Image.FromStream(Stream)
                    ' A free copy, so the stream can go.
                    Return New Bitmap(Read)
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The largest picture in the bytes of an icon file, or Nothing when they are not
    ''' an icon file.</summary>
    Public Shared Function Largest(Bytes As Byte()) As Image
        Try
            ' An icon file starts 0, 0, 1, 0 and the count of its pictures; 16 bytes describe each.
            If Bytes Is Nothing OrElse Bytes.Length < 22 OrElse BitConverter.ToUInt16(Bytes, 0) <> 0 OrElse BitConverter.ToUInt16(Bytes, 2) <> 1 Then Return Nothing
            Dim Count As Integer = BitConverter.ToUInt16(Bytes, 4)
            Dim Best As Integer = -1, BestSide As Integer = 0
            For I As Integer = 0 To Count - 1
                Dim At As Integer = 6 + I * 16
                If At + 16 > Bytes.Length Then Exit For
                ' A width of 0 means 256.
                Dim Side As Integer = If(Bytes(At) = 0, 256, CInt(Bytes(At)))
                If Side > BestSide Then Best = At : BestSide = Side
            Next
            If Best < 0 Then Return Nothing
            Dim Size As Integer = BitConverter.ToInt32(Bytes, Best + 8), Offset As Integer = BitConverter.ToInt32(Bytes, Best + 12)
            If Offset < 0 OrElse Size <= 0 OrElse Offset + Size > Bytes.Length Then Return Nothing
            ' A picture kept as PNG is read as it is; any other through an icon of that size.
            If Size > 8 AndAlso Bytes(Offset) = &H89 AndAlso Bytes(Offset + 1) = &H50 AndAlso Bytes(Offset + 2) = &H4E AndAlso Bytes(Offset + 3) = &H47 Then
                Using Stream As New MemoryStream(Bytes, Offset, Size)
                    Using Read As Image = Image.FromStream(Stream)
                        Return New Bitmap(Read)
                    End Using
                End Using
            End If
            Using Stream As New MemoryStream(Bytes)
                Using Read As New Icon(Stream, BestSide, BestSide)
                    Return Read.ToBitmap()
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The web site an address names, or Nothing when it names none.</summary>
    Private Shared Function SiteOf(Address As String) As Uri
        Dim Site As Uri = Nothing
        If String.IsNullOrWhiteSpace(Address) OrElse Not Uri.TryCreate(Address.Trim(), UriKind.Absolute, Site) Then Return Nothing
        If Site.Scheme <> Uri.UriSchemeHttp AndAlso Site.Scheme <> Uri.UriSchemeHttps Then Return Nothing
        Return Site
    End Function

    Private Shared Function Fetched(Address As Uri) As Byte()
        Dim Asking As HttpWebRequest = CType(WebRequest.Create(Address), HttpWebRequest)
        Asking.Timeout = Patience
        Using Answer As WebResponse = Asking.GetResponse()
            Using Body As Stream = Answer.GetResponseStream(), Kept As New MemoryStream()
                Body.CopyTo(Kept)
                Return Kept.ToArray()
            End Using
        End Using
    End Function

End Class
