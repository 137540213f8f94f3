' A borderless splash window, a dense vector record, and a base model that turns text chunks into
' those records. Begin builds the splash on its own STA thread, which runs a message loop. Under
' Mono, or when that build doesn't finish within 5 seconds, it builds the splash on the caller's
' thread instead. The caller then sets Status and Progress from its own thread, and Marshalled
' queues each change onto the window's thread. Between updates, a timer creeps the bar toward 95.
' Done plays the bar out to full over whatever minimum display time is left, then closes the
' window. MeaningMap compares vectors by cosine similarity and round-trips through a binary layout
' and XML, and MeaningMapModel splits text into word chunks that a subclass turns into
' MeaningMaps.
Option Strict Off
Imports System.Text
Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Every child control is placed at fixed pixel positions inside a 360x170 client area, and no
''' layout or docking is used.
''' </summary>
Public Class InitializationBox
    Inherits Form

    Private ReadOnly Logo As New PictureBox
    Private ReadOnly Title As New Label
    Private ReadOnly Status_ As New Label
    Private ReadOnly Bar As New ProgressBar
    Private ReadOnly Versioned_ As New Label
    Private ReadOnly Powered_ As New Label

    ''' <summary>
    ''' The backing fields let the getters return the latest assigned value even while the label
    ''' update is still queued on the window thread.
    ''' </summary>
    Private _AppVersion As String = ""

    Private _PoweredBy As String = ""

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property PoweredBy As String
        Get
            PoweredBy = _PoweredBy
        End Get
        Set(value As String)
            _PoweredBy = value

            Marshalled(Sub()
                           Powered_.Text = value
                           ' An empty string hides the label, so its row stays blank.
                           Powered_.Visible = value <> ""
                       End Sub)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AppVersion As String
        Get
            AppVersion = _AppVersion
        End Get
        Set(value As String)
            _AppVersion = value

            Marshalled(Sub()
                           ' The label is shown only when a version string was given, and its text
                           ' is whatever AboutBox.VersionText returns for it.
                           Versioned_.Text = AboutBox.VersionText(value)
                           Versioned_.Visible = value <> ""
                       End Sub)
        End Set
    End Property

    ''' <summary>
    ''' Date.MinValue means the box has not appeared yet, and WaitOutMinimum treats that as no
    ''' minimum time to wait out.
    ''' </summary>
    Private Appeared As Date = Date.MinValue
    ''' <summary>
    ''' Runner is the thread running the box's message loop. It stays Nothing in fallback mode,
    ''' which makes Done close the form directly instead of marshalling.
    ''' </summary>
    Private Runner As Threading.Thread = Nothing
    ''' <summary>
    ''' Up is signalled from OnShown, so Begin can wait until the window is actually visible before
    ''' setting the first status.
    ''' </summary>
    Private ReadOnly Up As New Threading.ManualResetEventSlim(False)

    ''' <summary>
    ''' Creep is created with the form, so in threaded mode it ticks on the box thread's message
    ''' loop. It only starts once the form is shown.
    ''' </summary>
    Private WithEvents Creep As New Timer() With {.Interval = 100}
    ''' <summary>
    ''' The creep never passes Ceiling on its own, so the bar reaches 100 only during Done.
    ''' </summary>
    Private Const Ceiling As Integer = 95
    ''' <summary>
    ''' Floor is the caller's last Progress value clamped to 0..100. Along is the fractional creep
    ''' position, never below Floor. Shown_ is the integer value last pushed to the bar.
    ''' </summary>
    Private Floor As Integer = 0
    Private Along As Double = 0.0
    Private Shown_ As Integer = 0

    Private _LogoPath As String = ""
    Private _MinimumDisplay As TimeSpan

    Public Sub New()
        ' This 2-second default is overwritten by Begin and Fallback with their MinimumSeconds
        ' argument.
        MinimumDisplay = TimeSpan.FromSeconds(2)

        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        TopMost = True

        ClientSize = New Size(360, 170)
        BackColor = Color.White
        Padding = New Padding(1)

        With Logo
            .Location = New Point(20, 20)
            .Size = New Size(64, 64)
            .SizeMode = PictureBoxSizeMode.Zoom
            .BackColor = Color.Transparent
        End With

        With Title
            .Location = New Point(100, 22)
            .Size = New Size(240, 26)
            .Font = New Font("Segoe UI", 13, FontStyle.Bold)
            .AutoEllipsis = True
        End With

        With Status_
            .Location = New Point(100, 52)
            .Size = New Size(240, 34)
            .Font = New Font("Segoe UI", 9)
            .ForeColor = Color.DimGray
            .AutoEllipsis = True
        End With

        With Bar
            .Location = New Point(20, 104)
            .Size = New Size(320, 8)
            .Style = ProgressBarStyle.Continuous
            .Minimum = 0
            .Maximum = 100
            .Value = 0
        End With

        With Versioned_
            .Location = New Point(20, 120)
            .Size = New Size(320, 30)
            .Font = New Font("Segoe UI", 8)
            .ForeColor = Color.DimGray
            .TextAlign = ContentAlignment.MiddleRight
            .Visible = False
        End With

        With Powered_
            .Location = New Point(20, 150)
            .Size = New Size(320, 16)
            .Font = New Font("Segoe UI", 8)
            .ForeColor = Color.DimGray
            .AutoEllipsis = True
            .Visible = False
        End With

        Controls.AddRange({Logo, Title, Status_, Bar, Versioned_, Powered_})
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Stamping the appearance time here makes the minimum display time count from when the
        ' window became visible, not from when it was built.
        Appeared = Date.Now
        Creep.Start()
        Up.Set()
    End Sub

    Private Sub Marshalled(Change As Action)
        Try
            If IsDisposed Then Exit Sub
            ' A change made from another thread once the handle exists is queued with BeginInvoke
            ' and not awaited. Before the handle exists, the change runs inline on the caller's
            ' thread.
            If IsHandleCreated AndAlso InvokeRequired Then
                BeginInvoke(Change)
            Else
                Change.Invoke()
            End If
        Catch ex As Exception

        End Try
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AppName As String
        Get
            AppName = Title.Text
        End Get
        Set(value As String)
            Marshalled(Sub()
                           Title.Text = value
                           Text = value
                       End Sub)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Status As String
        Get
            Status = Status_.Text
        End Get
        Set(value As String)
            Marshalled(Sub()
                           Status_.Text = value
                           ' Refresh paints synchronously, so the new text appears even if the
                           ' owning thread is busy and not pumping messages.
                           Repaint()
                       End Sub)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Progress As Integer
        Get
            ' This returns the displayed value, which can be higher than the last value assigned
            ' because of creeping.
            Progress = Shown_
        End Get
        Set(value As Integer)
            Marshalled(Sub()
                           ' The value is clamped to the bar's range: 140 becomes 100 and -5
                           ' becomes 0. Along is only ever raised, so setting 30 while the bar
                           ' shows 60 leaves the bar at 60 and it never moves backwards.
                           Floor = Math.Max(Bar.Minimum, Math.Min(Bar.Maximum, value))
                           If Along < Floor Then Along = Floor
                           Show_(CInt(Along))
                       End Sub)
        End Set
    End Property

    Private Sub Show_(Value As Integer)
        Try
            Dim Shown As Integer = Math.Max(Bar.Minimum, Math.Min(Bar.Maximum, Value))
            ' Bar.Value is written only when it differs, which avoids redundant redraws of the
            ' progress bar.
            If Bar.Value <> Shown Then Bar.Value = Shown
            Shown_ = Shown
        Catch ex As Exception
        End Try
        Repaint()
    End Sub

    Private Sub Creep_Tick(sender As Object, e As EventArgs) Handles Creep.Tick
        Try
            If Along < Floor Then Along = Floor
            ' The exit is reached only when Floor has pushed Along to 95 or more, since the creep
            ' alone never gets there.
            If Along >= Ceiling Then Exit Sub
            ' Each 100 ms tick closes 2% of the gap to 95. From 50, the gap of 45 gives a step of
            ' 0.9, so the next value is 50.9. The gap halves roughly every 34 ticks (about 3.4 s),
            ' so the bar approaches 95 without reaching it.
            Along += (Ceiling - Along) * 0.02
            ' The creep floors its value, while the Progress setter rounds with CInt, so the two
            ' paths can differ by one step.
            Show_(CInt(Math.Floor(Along)))
        Catch ex As Exception

        End Try
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LogoPath As String
        Get
            LogoPath = _LogoPath
        End Get
        Set(path As String)
            _LogoPath = path
            Try
                ' An empty or missing path leaves the current logo unchanged.
                If path <> "" AndAlso IO.File.Exists(path) Then
                    Using img = Image.FromFile(path)
                        ' Copying into a new Bitmap lets the Using dispose the loaded image, which
                        ' releases the file that Image.FromFile keeps open.
                        Logo.Image = New Bitmap(img)
                    End Using
                End If
            Catch ex As Exception
                ' An unreadable or invalid image file clears the logo instead of throwing.
                Logo.Image = Nothing
            End Try
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property MinimumDisplay As TimeSpan
        Get
            MinimumDisplay = _MinimumDisplay
        End Get
        Set(value As TimeSpan)
            _MinimumDisplay = value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property BackColor As Color
        Get
            BackColor = MyBase.BackColor
        End Get
        Set(value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' An omitted Background arrives as Color.Empty, which keeps the white default set in the
    ''' constructor.
    ''' </summary>
    Public Shared Function Begin(Name As String, Optional FirstStatus As String = "Setting things up...", Optional Logo As String = "", Optional MinimumSeconds As Double = 2, Optional Background As Color = Nothing, Optional AppVersion As String = "", Optional PoweredBy As String = "") As InitializationBox
        Dim Box As InitializationBox = Nothing
        ' Mono's Windows Forms does not bear a second thread drawing windows beside the first (its
        ' drawing library's memory is spoiled), so there the box is built on the calling thread.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Return Fallback(Name, FirstStatus, Logo, MinimumSeconds, Background, AppVersion, PoweredBy)
        Dim Built As New Threading.ManualResetEventSlim(False)

        ' The box is built inside this thread so that its window handle, timer and message loop
        ' all belong to it. Box is a captured local that the caller reads after the wait.
        Dim Thread As New Threading.Thread(Sub()
                                               Try
                                                   Box = New InitializationBox()
                                                   Box.MinimumDisplay = TimeSpan.FromSeconds(Math.Max(0, MinimumSeconds))
                                                   Box.AppName = Name
                                                   Box.LogoPath = Logo
                                                   If Not Background.IsEmpty Then Box.BackColor = Background
                                                   Box.AppVersion = AppVersion
                                                   Box.PoweredBy = PoweredBy
                                               Finally
                                                   ' Setting Built in Finally ends the caller's wait as
                                                   ' soon as setup stops, whether or not the box was
                                                   ' created.
                                                   Built.Set()
                                               End Try
                                               If Box IsNot Nothing Then Application.Run(Box)
                                           End Sub)
        ' Windows Forms needs an STA thread. IsBackground keeps this thread from holding the
        ' process open once the main thread ends.
        Thread.SetApartmentState(Threading.ApartmentState.STA)
        Thread.IsBackground = True
        Thread.Name = "InitializationBox"
        Thread.Start()
        ' The caller waits at most 5 seconds. If Box is still Nothing by then, a box is built on
        ' the caller's thread instead.
        Built.Wait(5000)

        If (Box Is Nothing) Then
            Return Fallback(Name, FirstStatus, Logo, MinimumSeconds, Background, AppVersion, PoweredBy)
        Else
            Box.Runner = Thread
            ' The first status is set only after the window has shown or 5 seconds have passed.
            ' Because it arrives from another thread, it goes through BeginInvoke.
            Box.Up.Wait(5000)
            Box.Status = FirstStatus
            Return Box
        End If
    End Function

    Private Shared Function Fallback(Name As String, FirstStatus As String, Logo As String, MinimumSeconds As Double, Background As Color, AppVersion As String, PoweredBy As String) As InitializationBox
        Dim Box As New InitializationBox With {.MinimumDisplay = TimeSpan.FromSeconds(Math.Max(0, MinimumSeconds))}
        Box.AppName = Name
        Box.LogoPath = Logo
        If Not Background.IsEmpty Then Box.BackColor = Background
        Box.AppVersion = AppVersion
        Box.PoweredBy = PoweredBy
        ' The form is shown on the calling thread and gets no Runner, so Done later takes its
        ' direct close path.
        Box.Show()
        ' Shown is raised only once messages are pumped, so the appearance time is stamped here
        ' for the minimum display to count from now.
        Box.Appeared = Date.Now
        Box.Status = FirstStatus
        Return Box
    End Function

    Public Sub Done(Optional Wait As Boolean = True)
        Try
            ' The marshalled path is used only when a separate loop thread owns the window and the
            ' caller is not that thread.
            If Runner IsNot Nothing AndAlso Runner IsNot Threading.Thread.CurrentThread AndAlso IsHandleCreated Then
                Dim Finish As Action =
                    Sub()
                        Creep.Stop()
                        WaitOutMinimum()
                        Close()
                    End Sub
                If Wait Then
                    ' Invoke blocks until the fill animation and Close finish on the box thread.
                    ' Closing the form ends Application.Run, and Join then waits up to 5 s for the
                    ' thread to exit.
                    Invoke(Finish)
                    Runner.Join(5000)
                Else
                    ' With Wait False, the finish is queued and Done returns immediately while the
                    ' box plays out on its own thread.
                    BeginInvoke(Finish)
                End If
            Else
                ' In the direct path, the fill animation blocks the calling thread, and the form
                ' is disposed as well.
                Creep.Stop()
                WaitOutMinimum()
                Close()
                Dispose()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub WaitOutMinimum()
        Dim From As Integer = Bar.Value
        ' The deadline is the appearance time plus MinimumDisplay, or now if the box never
        ' appeared or no minimum is set. For example, shown at T with a 2 s minimum and Done at
        ' T+0.5 s, the bar fills over 1.5 s.
        Dim EndsAt As Date = If(Appeared = Date.MinValue OrElse MinimumDisplay <= TimeSpan.Zero, Date.Now, Appeared.Add(MinimumDisplay))
        ' A floor of 250 ms from now means the fill animation always plays briefly, even when the
        ' minimum time has already passed.
        If EndsAt < Date.Now.AddMilliseconds(250) Then EndsAt = Date.Now.AddMilliseconds(250)

        Dim Start As Date = Date.Now
        Dim Span As Double = Math.Max(1.0, (EndsAt - Start).TotalMilliseconds)
        Do While Date.Now < EndsAt
            ' The fill is linear from the current bar value to 100. Starting from 60, the halfway
            ' point shows 60 + CInt(40 × 0.5) = 80.
            Dim Fraction As Double = Math.Min(1.0, (Date.Now - Start).TotalMilliseconds / Span)
            Show_(From + CInt((Bar.Maximum - From) * Fraction))
            ' This loop blocks the box's own thread, so DoEvents keeps the window painting. The 25
            ' ms sleep gives about 40 updates a second.
            Application.DoEvents()
            Threading.Thread.Sleep(25)
        Loop
        ' The full bar is shown and held for 80 ms so it is visible before the window closes.
        Show_(Bar.Maximum)
        Application.DoEvents()
        Threading.Thread.Sleep(80)
    End Sub

    Private Sub Repaint()
        Try
            Refresh()
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using Pen As New Pen(Color.Silver)
            ' Subtracting one from the width and height keeps the 1-pixel silver border inside the
            ' client area, because DrawRectangle covers width+1 by height+1 pixels.
            e.Graphics.DrawRectangle(Pen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Using
    End Sub
End Class

Public Class MeaningMap
    ''' <summary>
    ''' Dense semantic embedding representing meaning.
    ''' </summary>
    Public Property Values() As Single()

    ''' <summary>
    ''' Identifier of the source information.
    ''' </summary>
    Public Property SourceId() As String

    ''' <summary>
    ''' Optional metadata (e.g. text, chunk index, source id).
    ''' </summary>
    Public Property Metadata() As Dictionary(Of String, String)

    ''' <summary>
    ''' Parameterless constructor.
    ''' </summary>
    Public Sub New()
        Metadata = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Convenience constructor for creating a MeaningMap with values and source ID.
    ''' </summary>
    Public Sub New(values As Single(), sourceId As String)
        Me.New()
        Me.Values = values
        Me.SourceId = sourceId
    End Sub

    Public Function CosineSimilarity(other As MeaningMap) As Single
        ' A missing vector on either side scores 0 instead of throwing.
        If other Is Nothing OrElse other.Values Is Nothing OrElse Values Is Nothing Then Return 0.0F

        ' Compute cosine similarity over the overlapping range of values
        Dim dot As Double = 0.0
        Dim magA As Double = 0.0
        Dim magB As Double = 0.0

        ' Only the common prefix is compared, and any extra values are ignored. Comparing (1,0)
        ' with (1,1,5) gives a dot product of 1 and magnitudes 1 and √2, for about 0.707.
        Dim len As Integer = Math.Min(Values.Length, other.Values.Length)
        For i As Integer = 0 To len - 1
            ' Each product is computed in Single and then added to the Double sum.
            dot += Values(i) * other.Values(i)
            magA += Values(i) * Values(i)
            magB += other.Values(i) * other.Values(i)
        Next

        ' A zero magnitude returns 0 instead of dividing by zero and producing NaN.
        If magA = 0.0 OrElse magB = 0.0 Then Return 0.0F

        Return CSng(dot / (Math.Sqrt(magA) * Math.Sqrt(magB)))
    End Function

    ''' <summary>
    ''' The layout is an Int32 count, then that many 4-byte Singles, then a length-prefixed UTF-8
    ''' string. Three values with SourceId "ab" take 4+12+1+2 = 19 bytes. Metadata is not written.
    ''' </summary>
    Public Function ToBinary() As Byte()
        Using ms As New IO.MemoryStream()
            Using bw As New IO.BinaryWriter(ms)
                ' Nothing values are written as a count of 0 and a Nothing SourceId as an empty
                ' string, so reading back yields empty values rather than Nothing.
                Dim vals As Single() = If(Values, Array.Empty(Of Single)())
                bw.Write(vals.Length)
                For Each v As Single In vals
                    bw.Write(v)
                Next
                bw.Write(If(SourceId, String.Empty))
            End Using
            Return ms.ToArray()
        End Using
    End Function

    Public Shared Function FromBinary(bytes As Byte()) As MeaningMap
        Dim mm As New MeaningMap()
        Using ms As New IO.MemoryStream(bytes)
            Using br As New IO.BinaryReader(ms)
                Dim len As Integer = br.ReadInt32()
                ' A negative count gives an empty array and the loop does not run. Data that ends
                ' early makes the reader throw.
                Dim vals As Single() = New Single(Math.Max(0, len) - 1) {}
                For i As Integer = 0 To len - 1
                    vals(i) = br.ReadSingle()
                Next
                mm.Values = vals
                mm.SourceId = br.ReadString()
            End Using
        End Using
        Return mm
    End Function

    ''' <summary>Sanitize text for safe XML emission: strips XML 1.0 illegal control chars.</summary>
    Private Shared Function SanitizeForXml(text As String) As String
        If String.IsNullOrEmpty(text) Then Return If(text, String.Empty)
        Dim sb As New System.Text.StringBuilder(text.Length)
        For Each ch As Char In text
            Dim c As Integer = AscW(ch)
            ' Keep printable ASCII, common whitespace (tab/LF/CR), and all Unicode >= 0x20
            If c = 9 OrElse c = 10 OrElse c = 13 OrElse c >= 32 Then
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    Public Function ToXml() As System.Xml.Linq.XElement
        Return New System.Xml.Linq.XElement("MeaningMap",
            New System.Xml.Linq.XAttribute("SourceId", SanitizeForXml(If(SourceId, String.Empty))),
            New System.Xml.Linq.XElement("Values", String.Join(",", If(Values, Array.Empty(Of Single)()).Select(Function(f) f.ToString(CultureInfo.InvariantCulture)))),
            New System.Xml.Linq.XElement("Metadata",
                If(Metadata, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)).Select(
                    Function(kvp) New System.Xml.Linq.XElement("Item",
                        New System.Xml.Linq.XAttribute("Key", SanitizeForXml(kvp.Key)),
                        New System.Xml.Linq.XAttribute("Value", SanitizeForXml(If(kvp.Value, String.Empty)))))))
    End Function

    Public Shared Function FromXml(x As System.Xml.Linq.XElement) As MeaningMap
        Dim mm As New MeaningMap()
        Dim s As System.Xml.Linq.XAttribute = x.Attribute("SourceId")
        mm.SourceId = If(s IsNot Nothing, s.Value, String.Empty)

        Dim v As System.Xml.Linq.XElement = x.Element("Values")
        Dim csv As String = If(v IsNot Nothing, v.Value, String.Empty)
        ' An empty Values element, which ToXml writes for no values, reads back as an empty array.
        If String.IsNullOrWhiteSpace(csv) Then
            mm.Values = Array.Empty(Of Single)()
        Else
            ' Any malformed entry, including an empty one such as in "1,,2", makes Single.Parse
            ' throw.
            mm.Values = csv.Split(","c).Select(Function(z) Single.Parse(z, CultureInfo.InvariantCulture)).ToArray()
        End If

        Dim m As System.Xml.Linq.XElement = x.Element("Metadata")
        If m IsNot Nothing Then
            For Each item As System.Xml.Linq.XElement In m.Elements("Item")
                Dim k As System.Xml.Linq.XAttribute = item.Attribute("Key")
                If k IsNot Nothing Then
                    Dim val As System.Xml.Linq.XAttribute = item.Attribute("Value")
                    ' Item elements without a Key are skipped. Keys differing only in case collide
                    ' in the case-insensitive dictionary, and the later one wins.
                    mm.Metadata(k.Value) = If(val IsNot Nothing, val.Value, String.Empty)
                End If
            Next
        End If
        Return mm
    End Function

End Class

Public MustInherit Class MeaningMapModel
    ''' <summary>
    ''' Fixed dimension of generated MeaningMaps.
    ''' </summary>
    Public MustOverride ReadOnly Property Dimension() As Integer

    ''' <summary>
    ''' Create a MeaningMap from raw text.
    ''' </summary>
    Public MustOverride Function CreateMeaningMap(text As String, sourceId As String) As MeaningMap

    ''' <summary>
    ''' Default simple chunking strategy. Override for smarter splitting.
    ''' </summary>
    Public Overridable Function CreateMeaningMaps(text As String, sourceId As String, chunkSize As Integer) As List(Of MeaningMap)
        Dim results As New List(Of MeaningMap)()
        If String.IsNullOrEmpty(text) Then Return results
        ' Only spaces and CRLF pairs split words, so tabs and lone LF characters stay inside
        ' tokens.
        Dim tokens As String() = text.Split({" ", vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim current As New List(Of String)()
        Dim idx As Integer = 0
        For Each t As String In tokens
            current.Add(t)
            ' With chunkSize 2, the words "a b c d e" give chunks "a b", "c d" and "e" with ids
            ' src#chunk0 to src#chunk2. A chunkSize of zero or less makes every word its own
            ' chunk.
            If current.Count >= chunkSize Then
                Dim chunkText As String = String.Join(" ", current)
                Dim chunkId As String = sourceId & "#chunk" & idx.ToString()
                Dim mm As MeaningMap = CreateMeaningMap(chunkText, chunkId)
                If mm IsNot Nothing Then
                    If mm.Metadata Is Nothing Then mm.Metadata = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    ' These keys overwrite any the subclass set. The sourceId key holds the parent
                    ' id, while the map's SourceId holds the chunk id.
                    mm.Metadata("text") = chunkText
                    mm.Metadata("chunkIndex") = idx.ToString()
                    mm.Metadata("sourceId") = sourceId
                End If
                ' A Nothing result from CreateMeaningMap is still added, so the list keeps one
                ' entry per chunk.
                results.Add(mm)
                current.Clear()
                idx += 1
            End If
        Next
        ' Leftover words fewer than chunkSize form a final, shorter chunk under the next index.
        If current.Count > 0 Then
            Dim chunkText As String = String.Join(" ", current)
            Dim chunkId As String = sourceId & "#chunk" & idx.ToString()
            Dim mm As MeaningMap = CreateMeaningMap(chunkText, chunkId)
            If mm IsNot Nothing Then
                If mm.Metadata Is Nothing Then mm.Metadata = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                mm.Metadata("text") = chunkText
                mm.Metadata("chunkIndex") = idx.ToString()
                mm.Metadata("sourceId") = sourceId
            End If
            results.Add(mm)
        End If
        Return results
    End Function
End Class
