' Turns a video project's XML instructions into a VideoProject and back again. Parse stores a copy
' of the root, each asset, each layer and each moment on the objects it builds. On write, Rooted,
' Filled and the element builders start from those copies and set only the attributes they own, so
' unknown attributes, children and comments carry over. Read wraps Parse and turns any exception
' into a message in a Reading. Write serializes through Bytes into a .part file, may keep a copy
' of the old file, and then lets SideFile swap the part file into place. Recover finishes or
' discards a part file left behind by a write that stopped midway.
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text
Imports System.Xml

Imports DesktopMinder.FenreVel.Tools
Imports System.Xml.Linq

''' <summary>The XML instructions file behind a video project.</summary>
''' <remarks>
''' Reading picks out the settings and keeps the XML of each asset, moment and
''' layer as it was read, so writing it back changes nothing it had no reason
''' to change. A file written by a newer build is never written over.
''' </remarks>
Public NotInheritable Class ProjectFile

  ''' <summary>The version of the instruction format this build knows and writes.</summary>
  Public Const Known As Integer = 4

  ''' <summary>The earliest version of the instruction format this build leaves as it is.</summary>
  Public Const Lowest As Integer = 4

  ''' <summary>
  ''' When true, Write hands the kept copy to SideFile.Binned, and reports "Recycle Bin" as where it
  ''' went only if that call returns true; otherwise the copy's file name is reported.
  ''' </summary>
  Public Shared Property Binning As Boolean = True

  ''' <summary>
  ''' Returned by Write from both of its newer-format checks, one on the project in memory and one
  ''' on the file on disk.
  ''' </summary>
  Private Const NewerWhy As String =
    "These instructions were written by a newer version of Desktop Minder, so they are not written over."

  ''' <summary>
  ''' Root children that Rooted never copies over unchanged. Each one is either rebuilt from the
  ''' project or dropped. Frame and Background are dropped from an audio project, Sound is dropped
  ''' when it is back at 48000 and 2, and an old Tracks element is dropped because Layers is written
  ''' in its place.
  ''' </summary>
  Private Shared ReadOnly KnownChildren As String() = {
      "Tags", "Frame", "Rate", "Background", "Film", "Sound",
      "Assets", "Layers", "Tracks"}

  ''' <summary>
  ''' Every member is Shared, and the private constructor keeps the class from being created.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>The full path of a video's instructions file.</summary>
  Public Shared Function PathFor(VideoFolder As String) As String
    ' Trailing separators are trimmed, because GetFileNameWithoutExtension of "C:\Videos\Trip\"
    ' would give "". With them gone, the file becomes "C:\Videos\Trip\Trip.xml". The extension is
    ' also stripped, so a folder named "Trip.v2" gives "Trip.xml".
    Dim Folder As String = VideoFolder.TrimEnd(IO.Path.DirectorySeparatorChar,
                                               IO.Path.AltDirectorySeparatorChar)
    Return IO.Path.Combine(Folder, IO.Path.GetFileNameWithoutExtension(Folder) & ".xml")
  End Function

  ''' <summary>Read the instructions file at the given full path.</summary>
  ''' <param name="FullPath">The path of the instructions file.</param>
  Public Shared Function Read(FullPath As String) As Reading
    ' On failure Project stays Nothing and Why holds the message, so callers must check Why or
    ' Project before using the result.
    Dim Result As New Reading
    Try
      ' The exceptions caught here include those from the file system, the FormatExceptions that
      ' Parse and its attribute readers throw, and CInt overflow on an oversized whole number.
      Result.Project = Parse(IO.File.ReadAllText(FullPath, Encoding.UTF8))
    Catch Ex As Exception
      Result.Why = "The instructions could not be read: " & Ex.Message
      Return Result
    End Try
    ' A newer format is still returned with its project, but it is marked read-only. Write refuses
    ' it separately through the same Format check.
    If Result.Project.Format > Known Then
      Result.IsReadOnly = True
      Result.Why = "These instructions were written by a newer version of Desktop Minder, so they can be looked at but not changed."
    End If
    Return Result
  End Function

  ''' <summary>Puts back the instructions of a video whose last write was left half done. A part
  ''' file that reads whole holds the newest instructions and is swapped into place; one cut short
  ''' is removed, and the instructions stay as they were. Returns "" or what went wrong.</summary>
  ''' <param name="VideoFolder">The video's folder.</param>
  Public Shared Function Recover(VideoFolder As String) As String
    Dim FullPath As String = PathFor(VideoFolder)
    Dim Part As String = FullPath & ".part"
    ' With no part file left behind there is nothing to put back, and the instructions file is
    ' left alone.
    If Not IO.File.Exists(Part) Then Return ""
    Try
      ' The part file's text only has to parse for it to count as whole. The parsed project is
      ' thrown away, and its Format is not checked here.
      Parse(IO.File.ReadAllText(Part, Encoding.UTF8))
    Catch Ex As Exception
      ' A part file that does not parse is removed, and "" is returned because the instructions
      ' file itself was never touched.
      SideFile.Tidy(Part)
      Return ""
    End Try
    Return SideFile.Swapped(Part, FullPath, "The instructions")
  End Function

  ''' <summary>Write a project into its instructions file at the given full
  ''' path, by way of a part file that is swapped in.</summary>
  ''' <param name="Project">The project.</param>
  ''' <param name="FullPath">The full path of the instructions file.</param>
  ''' <param name="FirstOfSession">Whether the instructions were not yet
  ''' written over this session, so a copy of them is kept first.</param>
  ''' <param name="KeptAt">Set to where the kept copy went, or left empty.</param>
  Public Shared Function Write(Project As VideoProject,
                               FullPath As String,
                               FirstOfSession As Boolean,
                               ByRef KeptAt As String) As String
    ' KeptAt is cleared first, so every early return leaves it empty.
    KeptAt = ""
    If Project.Format > Known Then Return NewerWhy
    ' Instructions written by a later build than this one are not written over.
    If IO.File.Exists(FullPath) AndAlso FormatOnDisk(FullPath) > Known Then Return NewerWhy
    Dim Folder As String = IO.Path.GetDirectoryName(FullPath)
    If String.IsNullOrEmpty(Folder) OrElse Not IO.Directory.Exists(Folder) Then
      Return "The video's folder is no longer where it was."
    End If
    Dim Part As String = FullPath & ".part"
    ' The part file is written before any copy is kept. If writing it fails, nothing on disk has
    ' changed yet.
    Dim Problem As String = SideFile.Written(Part, Bytes(Project))
    If Problem <> "" Then Return "The instructions could not be written: " & Problem
    Dim Kept As String = ""
    ' A copy is kept only on the first write of a session and only when the old file holds
    ' moments. HoldsMoments answers True for a file it cannot load, so an unreadable old file is
    ' also copied.
    If FirstOfSession AndAlso IO.File.Exists(FullPath) AndAlso HoldsMoments(FullPath) Then
      Try
        Kept = SideFile.BackupName(FullPath)
        IO.File.Copy(FullPath, Kept)
      Catch Ex As Exception
        ' If the copy cannot be made, the part file is removed and the old instructions stay in
        ' place uncopied.
        SideFile.Tidy(Part)
        Return "The instructions as they were could not be kept, so they were not written over: " & Ex.Message
      End Try
    End If
    Problem = SideFile.Swapped(Part, FullPath, "The instructions")
    If Problem <> "" Then
      ' When the swap reports a problem, but the part file is gone and the instructions file
      ' exists, the kept copy is tidied away before the problem is returned.
      If Kept <> "" AndAlso IO.File.Exists(FullPath) AndAlso Not IO.File.Exists(Part) Then SideFile.Tidy(Kept)
      Return Problem
    End If
    If Kept <> "" Then
      ' Only the file name is given back, not the full path of the copy.
      KeptAt = IO.Path.GetFileName(Kept)
      If Binning AndAlso SideFile.Binned(Kept) Then KeptAt = "Recycle Bin"
    End If
    Return ""
  End Function

  ''' <summary>The format number a file on disk gives on its root, or 0.</summary>
  Private Shared Function FormatOnDisk(FullPath As String) As Integer
    ' Any load failure, a missing root, or a Format that is missing or not a whole number gives 0,
    ' which is below Known.
    Try
      Dim Root As XElement = XDocument.Load(FullPath).Root
      Dim Found As Integer
      If Root IsNot Nothing AndAlso
         Integer.TryParse(CStr(Root.Attribute("Format")),
                          NumberStyles.Integer, CultureInfo.InvariantCulture, Found) Then
        Return Found
      End If
    Catch Ex As Exception
    End Try
    Return 0
  End Function

  ''' <summary>Whether a file on disk holds any moments, or cannot be read.</summary>
  Private Shared Function HoldsMoments(FullPath As String) As Boolean
    ' The search is by Descendants, so a Moment element at any depth counts, even one outside
    ' Layers.
    Try
      Return XDocument.Load(FullPath).Descendants("Moment").Any
    Catch Ex As Exception
      ' An unreadable file is treated as holding moments, so Write keeps a copy rather than risk
      ' losing it.
      Return True
    End Try
  End Function

  ''' <summary>Parse the text of an instructions file.</summary>
  Public Shared Function Parse(Text As String) As VideoProject
    Dim Root As XElement = XDocument.Parse(Text).Root
    ' The root is matched by local name only, so a Video root in any namespace is accepted.
    If Root Is Nothing OrElse Root.Name.LocalName <> "Video" Then
      Throw New FormatException("This is not a video's instructions.")
    End If
    ' A missing Format counts as 1. A Format that is present but not a number throws instead of
    ' falling back to 1.
    Dim Format As Integer = 1
    Dim FormatAsText As String = CStr(Root.Attribute("Format"))
    If FormatAsText IsNot Nothing AndAlso
       Not Integer.TryParse(FormatAsText, NumberStyles.Integer, CultureInfo.InvariantCulture, Format) Then
      Throw New FormatException("Its Format, """ & FormatAsText & """, is not a number.")
    End If
    Dim Tags As New List(Of KeyValuePair(Of String, String))
    Dim TagsElement As XElement = Root.Element("Tags")
    If TagsElement IsNot Nothing Then
      For Each Attribute As XAttribute In TagsElement.Attributes
        ' Tag names are stored encoded by XmlConvert, and DecodeName undoes TagsElement's
        ' EncodeLocalName. A key "My Tag" is written as "My_x0020_Tag" and read back as "My Tag".
        Tags.Add(New KeyValuePair(Of String, String)(XmlConvert.DecodeName(Attribute.Name.LocalName), Attribute.Value))
      Next
    End If
    Dim FrameAs As XElement = Root.Element("Frame")
    Dim RateAs As XElement = Root.Element("Rate")
    Dim FilmAs As XElement = Root.Element("Film")
    Dim Assets As New List(Of VideoAsset)
    Dim AssetsElement As XElement = Root.Element("Assets")
    If AssetsElement IsNot Nothing Then
      For Each AssetElement As XElement In AssetsElement.Elements("Asset")
        ' The asset's XML is copied whole into the asset, and AssetElement later starts from that
        ' copy. SampleRate and Channels are read after construction through WithSound, and both
        ' default to 0.
        Assets.Add((New VideoAsset(Words(AssetElement, "Id"),
                                   Words(AssetElement, "Name"),
                                   Whole(AssetElement, "Size", 0),
                                   Time(AssetElement, "Length", Instant.Zero),
                                   Time(AssetElement, "TimeBase", New Instant(1, 1)),
                                   Time(AssetElement, "Rate", Instant.Zero),
                                   CInt(Whole(AssetElement, "Width", 0)),
                                   CInt(Whole(AssetElement, "Height", 0)),
                                   New XElement(AssetElement))).WithSound(CInt(Whole(AssetElement, "SampleRate", 0)),
                                                                          CInt(Whole(AssetElement, "Channels", 0))))
      Next
    End If
    Dim Layers As New List(Of VideoLayer)
    ' Tracks is preferred over Layers when both exist, which is the same preference Rooted uses
    ' when choosing the old element to fill.
    Dim LayersElement As XElement = Root.Element("Tracks")
    If LayersElement Is Nothing Then LayersElement = Root.Element("Layers")
    If LayersElement IsNot Nothing Then
      ' Both Layer and Track children count as layers. Any other child of the container is skipped
      ' here, but Filled keeps it on write.
      For Each LayerElement As XElement In LayersElement.Elements.Where(Function(E) E.Name.LocalName = "Layer" OrElse
                                                                                     E.Name.LocalName = "Track")
        Dim MomentAs As New List(Of VideoMoment)
        For Each MomentElement As XElement In LayerElement.Elements("Moment")
          Dim Moment As New VideoMoment(Words(MomentElement, "Id"),
                                        Words(MomentElement, "Asset"),
                                        Time(MomentElement, "In", Instant.Zero),
                                        Time(MomentElement, "Out", Instant.Zero),
                                        Time(MomentElement, "Start", Instant.Zero),
                                        Truth(MomentElement, "Picture", True),
                                        Truth(MomentElement, "Sound", True),
                                        TimingOf(CStr(MomentElement.Attribute("Timing"))),
                                        New XElement(MomentElement))
          ' A moment with no Volume element gets VolumeCurve.Flat from CurveOf.
          MomentAs.Add(Moment.WithVolume(CurveOf(MomentElement.Element("Volume"))))
        Next
        ' This holds whether the layer is excluded: either Exclude is true or
        ' Plays is false. Include or Solo makes it included.
        Dim Excluded As Boolean = Truth(LayerElement, "Exclude", False) OrElse
                               Not Truth(LayerElement, "Plays", True)
        ' Include and Solo are read into Included separately, and a layer can come out both
        ' Excluded and Included, as WithExclusion receives both.
        Dim Included As Boolean = Truth(LayerElement, "Include", False) OrElse
                                  Truth(LayerElement, "Solo", False)
        Dim LayerVolume As Double = Number(LayerElement, "Volume", 1)
        ' Muted is folded into the other settings. On a layer with any picture moment, it silences
        ' the sound by setting the volume to 0, unless Plays is false, which already excludes the
        ' layer. On a layer with no picture moment, it excludes the layer. For example,
        ' Muted="true" on a layer whose only moment has Picture="false" gives Excluded = True and
        ' a volume of 1.
        If Truth(LayerElement, "Muted", False) Then
          If MomentAs.Any(Function(Said) Said.Picture) Then
            If Truth(LayerElement, "Plays", True) Then LayerVolume = 0
          Else
            Excluded = True
          End If
        End If
        Dim Layer As New VideoLayer(Words(LayerElement, "Id"),
                                    MomentAs,
                                    New XElement(LayerElement))
        ' LayerElement writes the result back as Volume, Exclude and Include, and removes Plays,
        ' Muted and Solo. A Muted layer therefore comes back on its next write in those terms.
        Layers.Add(Layer.WithName(Words(LayerElement, "Name")).
                          WithMix(LayerVolume, Number(LayerElement, "Pan", 0)).
                          WithExclusion(Excluded, Included))
      Next
    End If
    Dim BackgroundColor As Color = Color.Black
    Dim BackgroundElement As XElement = Root.Element("Background")
    ' A missing background is black, but a Color that is present and malformed throws from
    ' ColorOf.
    If BackgroundElement IsNot Nothing AndAlso BackgroundElement.Attribute("Color") IsNot Nothing Then
      BackgroundColor = ColorOf(BackgroundElement.Attribute("Color").Value)
    End If
    ' Frame defaults to 1920 by 1080 and Rate to 30/1 when their elements or attributes are
    ' missing. OtherRates goes through TimingOf, so anything but "Frames" means by rate.
    Dim Project As VideoProject = VideoProject.Assembled(
        Format, Tags,
        CInt(Whole(FrameAs, "Width", 1920)), CInt(Whole(FrameAs, "Height", 1080)),
        Words(FrameAs, "SetBy"),
        Time(RateAs, "Value", New Instant(30, 1)),
        Words(RateAs, "SetBy"),
        TimingOf(CStr(RateAs?.Attribute("OtherRates"))),
        BackgroundColor,
        Words(FilmAs, "Name"),
        If(FilmAs?.Attribute("Build") Is Nothing, "Build.mp4", Words(FilmAs, "Build")),
        Assets, Layers,
        New XElement(Root))
    Dim Sound As XElement = Root.Element("Sound")
    ' Any Kind other than "Audio", in any case, including a missing Kind, means the project has a
    ' picture. Sound defaults to 48000 and 2, which are the same values Rooted checks before
    ' leaving the Sound element out.
    Return Project.WithSound(Not String.Equals(Words(Root, "Kind"), "Audio", StringComparison.OrdinalIgnoreCase),
                             CInt(Whole(Sound, "Rate", 48000)),
                             CInt(Whole(Sound, "Channels", 2)))
  End Function

  ''' <summary>A volume curve read off a moment's Volume element.</summary>
  Private Shared Function CurveOf(Where As XElement) As VolumeCurve
    ' No Volume element gives the flat curve. A Volume element with no Point children still builds
    ' a curve, from an empty list.
    If Where Is Nothing Then Return VolumeCurve.Flat
    Dim Points As New List(Of VolumeCurve.GainPoint)
    For Each PointElement As XElement In Where.Elements("Point")
      ' Each point's At defaults to zero and its Gain to 1 when not given.
      Points.Add(New VolumeCurve.GainPoint(Time(PointElement, "At", Instant.Zero),
                                           Number(PointElement, "Gain", 1)))
    Next
    Return New VolumeCurve(Points)
  End Function

  ''' <summary>A decimal attribute of an element, when it is told.</summary>
  Private Shared Function Number(Where As XElement, Name As String, Otherwise As Double) As Double
    ' A missing element or missing attribute gives Otherwise. Only text that is present and
    ' unparsable throws, so Where is never Nothing by the time the message uses its name.
    Dim AsText As String = If(Where Is Nothing, Nothing, CStr(Where.Attribute(Name)))
    If AsText Is Nothing Then Return Otherwise
    Dim Value As Double
    ' The invariant culture means "0.5" parses the same under any system locale.
    ' NumberStyles.Float accepts a sign, an exponent and surrounding spaces, but not group
    ' separators such as "1,000".
    If Not Double.TryParse(AsText, NumberStyles.Float, CultureInfo.InvariantCulture, Value) Then
      Throw New FormatException(Where.Name.LocalName & "'s " & Name & ", """ & AsText & """, is not a number.")
    End If
    Return Value
  End Function

  ''' <summary>A text attribute of an element, or empty text when it is not told.</summary>
  Private Shared Function Words(Where As XElement, Name As String) As String
    ' Concatenating with "" turns a missing attribute's Nothing into "", so callers never see
    ' Nothing from this function.
    Return If(Where Is Nothing, "", CStr(Where.Attribute(Name)) & "")
  End Function

  ''' <summary>A whole number attribute of an element, when it is told.</summary>
  Private Shared Function Whole(Where As XElement, Name As String, Otherwise As Long) As Long
    ' The value is read as a Long, and callers narrow it with CInt. A value such as
    ' Width="3000000000" parses here but then throws an OverflowException, which Read reports like
    ' any other failure.
    Dim AsText As String = If(Where Is Nothing, Nothing, CStr(Where.Attribute(Name)))
    If AsText Is Nothing Then Return Otherwise
    Dim Value As Long
    If Not Long.TryParse(AsText, NumberStyles.Integer, CultureInfo.InvariantCulture, Value) Then
      Throw New FormatException(Where.Name.LocalName & "'s " & Name & ", """ & AsText & """, is not a whole number.")
    End If
    Return Value
  End Function

  ''' <summary>A time attribute of an element, when it is told.</summary>
  Private Shared Function Time(Where As XElement, Name As String, Otherwise As Instant) As Instant
    Dim AsText As String = If(Where Is Nothing, Nothing, CStr(Where.Attribute(Name)))
    If AsText Is Nothing Then Return Otherwise
    Dim Value As New Instant
    ' Whatever Instant.TryParse rejects becomes a FormatException naming the element, the
    ' attribute and the text.
    If Not Instant.TryParse(AsText, Value) Then
      Throw New FormatException(Where.Name.LocalName & "'s " & Name & ", """ & AsText & """, is not a time.")
    End If
    Return Value
  End Function

  ''' <summary>A yes or no attribute of an element, when it is told.</summary>
  Private Shared Function Truth(Where As XElement, Name As String, Otherwise As Boolean) As Boolean
    ' Unlike the other readers, this one has no check for a Nothing element. Every caller passes
    ' an element that exists.
    Dim AsText As String = CStr(Where.Attribute(Name))
    If AsText Is Nothing Then Return Otherwise
    ' Only "true", trimmed and in any case, reads as True. Every other text, such as "1" or "yes",
    ' reads as False without throwing.
    Return AsText.Trim.Equals("true", StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>How a moment's times are meant, by rate when nothing else is said.</summary>
  Private Shared Function TimingOf(Said As String) As MomentTiming
    ' Only "Frames", in any case, selects frames. Nothing, "", and every other text fall back to
    ' Rate.
    If String.Equals(Said, "Frames", StringComparison.OrdinalIgnoreCase) Then Return MomentTiming.Frames
    Return MomentTiming.Rate
  End Function

  ''' <summary>The background color written as RRGGBB hex, with or without a
  ''' leading #.</summary>
  Private Shared Function ColorOf(Said As String) As Color
    ' TrimStart removes every leading '#', not just one. The remaining text must be exactly six
    ' hex digits, so "#abc" or "0x1A2B3C" throws.
    Dim Worded As String = Said.Trim.TrimStart("#"c)
    Dim Value As Integer
    If Worded.Length <> 6 OrElse
       Not Integer.TryParse(Worded, NumberStyles.HexNumber, CultureInfo.InvariantCulture, Value) Then
      Throw New FormatException("The background, """ & Said & """, is not a color.")
    End If
    ' Each byte is picked out by shifting and masking. "#1A2B3C" gives Value &H1A2B3C, which
    ' splits into red 26, green 43 and blue 60.
    Return Color.FromArgb((Value >> 16) And &HFF, (Value >> 8) And &HFF, Value And &HFF)
  End Function

  ''' <summary>The text of a project's instructions file, as UTF-8 without a
  ''' byte order mark.</summary>
  Public Shared Function Text(Project As VideoProject) As String
    ' The bytes are the same ones Write puts in the part file, decoded as UTF-8 for showing or
    ' comparing.
    Return New UTF8Encoding(False).GetString(Bytes(Project))
  End Function

  ''' <summary>The bytes of a project's instructions.</summary>
  Private Shared Function Bytes(Project As VideoProject) As Byte()
    Dim Settings As New XmlWriterSettings With {.Indent = True,
                                                .Encoding = New UTF8Encoding(False),
                                                .NewLineChars = ControlChars.CrLf}
    ' The writer is disposed before ToArray, so all of its buffered output is flushed into the
    ' stream first. Reading the stream inside the inner Using could miss the tail of the document.
    Using Stream As New MemoryStream
      Using Writer As XmlWriter = XmlWriter.Create(Stream, Settings)
        Dim Document As New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
                                      Rooted(Project))
        Document.Save(Writer)
      End Using
      Return Stream.ToArray
    End Using
  End Function

  ''' <summary>The tree to write, the parts written from the project with
  ''' the rest of the old tree kept as it was.</summary>
  Private Shared Function Rooted(Project As VideoProject) As XElement
    Dim Previous As XElement = Project.Kept
    Dim Root As New XElement("Video")
    ' Every attribute of the old root is carried over, including attributes this code does not
    ' know. Format and Kind are then set over them.
    If Previous IsNot Nothing Then Root.Add(From Said As XAttribute In Previous.Attributes
                                            Select New XAttribute(Said))
    Root.SetAttributeValue("Format", (If(Project.NeedsNewerFormat, Known, Known)).
                                      ToString(CultureInfo.InvariantCulture))
    ' Setting Nothing removes Kind, so a project with a picture drops an old Kind="Audio". That
    ' matches Parse, which reads a missing Kind as a picture project.
    Root.SetAttributeValue("Kind", If(Project.HasPicture, Nothing, "Audio"))
    Dim Children As New List(Of XElement)
    Children.Add(TagsElement(Project, If(Previous Is Nothing, Nothing, Previous.Element("Tags"))))
    If Project.HasPicture Then Children.Add(FrameElement(Project, If(Previous Is Nothing, Nothing, Previous.Element("Frame"))))
    Children.Add(RateElement(Project, If(Previous Is Nothing, Nothing, Previous.Element("Rate"))))
    If Project.HasPicture Then Children.Add(BackgroundElement(Project, If(Previous Is Nothing, Nothing, Previous.Element("Background"))))
    Children.Add(FilmElement(Project, If(Previous Is Nothing, Nothing, Previous.Element("Film"))))
    ' Sound is always written for an audio project. For a project with a picture, it is written
    ' only when the rate or channels differ from Parse's defaults of 48000 and 2.
    If Not Project.HasPicture OrElse Project.SoundRate <> 48000 OrElse Project.SoundChannels <> 2 Then
      Children.Add(SoundElement(Project, If(Previous Is Nothing, Nothing, Previous.Element("Sound"))))
    End If
    Children.Add(Filled(If(Previous Is Nothing, Nothing, Previous.Element("Assets")), "Assets", "Asset",
                        (From Said As VideoAsset In Project.Assets Select AssetElement(Said)).ToList))
    ' An old Tracks element goes through Renamed, so that its Track children become Layer children
    ' that Filled can replace one by one.
    Children.Add(Filled(Renamed(If(Previous Is Nothing, Nothing, If(Previous.Element("Tracks"), Previous.Element("Layers")))), "Layers", "Layer",
                        (From Said As VideoLayer In Project.Layers Select LayerElement(Said)).ToList))
    If Previous Is Nothing Then
      Root.Add(Children)
    Else
      ' Old root children keep their order. A child that was rebuilt takes its old place, and a
      ' comment is copied where it stood. A known child that was not rebuilt is dropped.
      ' Whitespace text is dropped too, and the writer indents again.
      For Each Node As XNode In Previous.Nodes
        Dim One As XElement = TryCast(Node, XElement)
        If One Is Nothing Then
          If TypeOf Node Is XComment Then Root.Add(New XComment(CType(Node, XComment)))
          Continue For
        End If
        ' Names are compared as full XNames, so an old child in a namespace never matches a
        ' rebuilt child.
        Dim Ours As XElement = Children.FirstOrDefault(Function(Child) Child.Name = One.Name)
        If Ours IsNot Nothing Then
          Root.Add(Ours)
          Children.Remove(Ours)
        ElseIf Not KnownChildren.Contains(One.Name.LocalName) Then
          Root.Add(New XElement(One))
        End If
      Next
      ' Rebuilt children with no old counterpart go at the end, in the order they were added to
      ' Children. If the old root held only Film and Tags, for example, Frame, Rate, Background,
      ' Assets and Layers follow after them.
      Root.Add(Children)
    End If
    Return Root
  End Function

  ''' <summary>The tracks element with its Track children renamed Layer, or
  ''' nothing when there is none.</summary>
  Private Shared Function Renamed(Was As XElement) As XElement
    If Was Is Nothing Then Return Nothing
    ' The attributes are copied into the new Layers element, and the old Tracks element is never
    ' changed.
    Dim Result As New XElement("Layers", From Said As XAttribute In Was.Attributes Select New XAttribute(Said))
    For Each Node As XNode In Was.Nodes
      Dim One As XElement = TryCast(Node, XElement)
      If One Is Nothing Then
        If TypeOf Node Is XComment Then Result.Add(New XComment(CType(Node, XComment)))
        Continue For
      End If
      If One.Name.LocalName = "Track" Then
        ' Adding attributes and nodes that already belong to an element makes copies of them, so
        ' the old Track keeps its children while the new Layer gets copies.
        Result.Add(New XElement("Layer", One.Attributes, One.Nodes))
      Else
        Result.Add(New XElement(One))
      End If
    Next
    Return Result
  End Function

  ''' <summary>A container element with the newly made children put where the
  ''' old children of that kind stood, the old element's other children and
  ''' comments kept, and any further made children added after the last one
  ''' placed.</summary>
  Private Shared Function Filled(Was As XElement,
                                 Name As String, Child As String,
                                 Made As List(Of XElement)) As XElement
    ' The result always takes Name, whatever the old element was called. LayerElement relies on
    ' this, so a kept Track is written as a Layer.
    Dim Result As New XElement(Name)
    Dim Placed As Integer = 0
    Dim Last As XElement = Nothing
    If Was IsNot Nothing Then
      Result.Add(Was.Attributes.Select(Function(Said) New XAttribute(Said)))
      For Each Node As XNode In Was.Nodes
        Dim One As XElement = TryCast(Node, XElement)
        If One IsNot Nothing AndAlso One.Name.LocalName = Child Then
          ' Old children of the kind are replaced by position, not by Id, and old ones beyond
          ' Made.Count are dropped. For example, old [a, comment, b, c] with made [x, y] gives [x,
          ' comment, y].
          If Placed < Made.Count Then
            Last = Made(Placed)
            Result.Add(Last)
            Placed += 1
          End If
        ElseIf One IsNot Nothing Then
          Result.Add(New XElement(One))
        ElseIf TypeOf Node Is XComment Then
          Result.Add(New XComment(CType(Node, XComment)))
        End If
      Next
    End If
    ' Made children that are left over go right after the last one placed, not at the end. Old [a,
    ' Note] with made [x, y] gives [x, y, Note]. With no old child of the kind, they are appended
    ' in order.
    For Added As Integer = Placed To Made.Count - 1
      If Last Is Nothing Then
        Result.Add(Made(Added))
      Else
        Last.AddAfterSelf(Made(Added))
      End If
      Last = Made(Added)
    Next
    Return Result
  End Function

  Private Shared Function TagsElement(Project As VideoProject, Was As XElement) As XElement
    Dim Result As New XElement("Tags")
    ' Tag attributes are rebuilt from the project alone, so a tag removed from the project
    ' disappears. Empty keys are skipped, a Nothing value is written as "", and with a duplicate
    ' key the later value wins.
    For Each Tag As KeyValuePair(Of String, String) In Project.Tags
      If Not String.IsNullOrEmpty(Tag.Key) Then _
        Result.SetAttributeValue(XmlConvert.EncodeLocalName(Tag.Key),
                                 If(Tag.Value, ""))
    Next
    ' The old Tags element's child elements, comments and text are carried over. Copied returns
    ' Nothing for any other node, and the Where filter leaves that Nothing out.
    If Was IsNot Nothing Then Result.Add(Was.Nodes.Select(AddressOf Copied).Where(Function(Node) Node IsNot Nothing).ToList)
    Return Result
  End Function

  Private Shared Function FrameElement(Project As VideoProject, Was As XElement) As XElement
    Dim Result As XElement = Started(Was, "Frame")
    Result.SetAttributeValue("Width", Project.Width.ToString(CultureInfo.InvariantCulture))
    Result.SetAttributeValue("Height", Project.Height.ToString(CultureInfo.InvariantCulture))
    ' An empty SetBy removes the attribute, and Parse's Words reads the missing attribute back as
    ' "".
    Result.SetAttributeValue("SetBy", If(Project.FrameSetBy = "", Nothing, Project.FrameSetBy))
    Return Result
  End Function

  Private Shared Function RateElement(Project As VideoProject, Was As XElement) As XElement
    Dim Result As XElement = Started(Was, "Rate")
    Result.SetAttributeValue("Value", Project.Rate.ToString)
    Result.SetAttributeValue("SetBy", If(Project.RateSetBy = "", Nothing, Project.RateSetBy))
    ' OtherRates is always written as the timing's own text, which TimingOf reads back
    ' case-insensitively.
    Result.SetAttributeValue("OtherRates", Project.OtherRates.ToString)
    Return Result
  End Function

  Private Shared Function BackgroundElement(Project As VideoProject, Was As XElement) As XElement
    Dim Result As XElement = Started(Was, "Background")
    Dim Tint As Color = Project.Background
    ' Each channel is written as two uppercase hex digits after '#', the form ColorOf accepts. Red
    ' 26, green 43 and blue 60 give "#1A2B3C".
    Result.SetAttributeValue("Color", "#" & Tint.R.ToString("X2") & Tint.G.ToString("X2") & Tint.B.ToString("X2"))
    Return Result
  End Function

  Private Shared Function FilmElement(Project As VideoProject, Was As XElement) As XElement
    Dim Result As XElement = Started(Was, "Film")
    Result.SetAttributeValue("Name", Project.FilmName)
    ' Build is always written, even when empty, so a stored "" is not replaced by Build.mp4 when
    ' read back.
    Result.SetAttributeValue("Build", Project.BuildName)
    Return Result
  End Function

  Private Shared Function AssetElement(Asset As VideoAsset) As XElement
    Dim Result As XElement = Started(Asset.Kept, "Asset")
    Result.SetAttributeValue("Id", Asset.Id)
    Result.SetAttributeValue("Name", Asset.Name)
    Result.SetAttributeValue("Size", Asset.Size.ToString(CultureInfo.InvariantCulture))
    ' Length goes through Seconds and may come out as a decimal, while the other times use the
    ' Instant's own text.
    Result.SetAttributeValue("Length", Seconds(Asset.Length))
    Result.SetAttributeValue("TimeBase", Asset.TimeBase.ToString)
    ' Rate, Width, Height, SampleRate and Channels are removed when zero, or when they are not
    ' positive. Parse reads each missing one back as zero, so the value survives the round trip.
    Result.SetAttributeValue("Rate", If(Asset.Rate = Instant.Zero, Nothing, Asset.Rate.ToString))
    Result.SetAttributeValue("Width", If(Asset.Width > 0, Asset.Width.ToString(CultureInfo.InvariantCulture), Nothing))
    Result.SetAttributeValue("Height", If(Asset.Height > 0, Asset.Height.ToString(CultureInfo.InvariantCulture), Nothing))
    Result.SetAttributeValue("SampleRate", If(Asset.SampleRate > 0, Asset.SampleRate.ToString(CultureInfo.InvariantCulture), Nothing))
    Result.SetAttributeValue("Channels", If(Asset.Channels > 0, Asset.Channels.ToString(CultureInfo.InvariantCulture), Nothing))
    Return Result
  End Function

  Private Shared Function LayerElement(Layer As VideoLayer) As XElement
    Dim Result As XElement = Filled(Layer.Kept, "Layer", "Moment",
                                    (From Said As VideoMoment In Layer.Moments Select MomentElement(Said)).ToList)
    Result.SetAttributeValue("Id", Layer.Id)
    Result.SetAttributeValue("Name", If(Layer.Name = "", Nothing, Layer.Name))
    ' Volume and Pan are left out at their defaults of 1 and 0, which are the same defaults Parse
    ' uses. The "R" format writes a Double that parses back to the same value.
    Result.SetAttributeValue("Volume", If(Layer.Volume = 1, Nothing, Layer.Volume.ToString("R", CultureInfo.InvariantCulture)))
    Result.SetAttributeValue("Pan", If(Layer.Pan = 0, Nothing, Layer.Pan.ToString("R", CultureInfo.InvariantCulture)))
    Result.SetAttributeValue("Exclude", If(Layer.Excluded, "true", Nothing))
    Result.SetAttributeValue("Include", If(Layer.Included, "true", Nothing))
    ' Plays, Muted and Solo are removed, because Parse already folded them into the Volume,
    ' Exclude and Include written above.
    Result.SetAttributeValue("Plays", Nothing)
    Result.SetAttributeValue("Muted", Nothing)
    Result.SetAttributeValue("Solo", Nothing)
    Return Result
  End Function

  Private Shared Function SoundElement(Project As VideoProject, Was As XElement) As XElement
    Dim Result As XElement = Started(Was, "Sound")
    Result.SetAttributeValue("Rate", Project.SoundRate.ToString(CultureInfo.InvariantCulture))
    Result.SetAttributeValue("Channels", Project.SoundChannels.ToString(CultureInfo.InvariantCulture))
    Return Result
  End Function

  Private Shared Function MomentElement(Moment As VideoMoment) As XElement
    Dim Result As XElement = Started(Moment.Kept, "Moment")
    Result.SetAttributeValue("Id", Moment.Id)
    Result.SetAttributeValue("Asset", Moment.Asset)
    Result.SetAttributeValue("In", Moment.In.ToString)
    Result.SetAttributeValue("Out", Moment.Out.ToString)
    Result.SetAttributeValue("Start", Moment.Start.ToString)
    ' Picture and Sound are always written as "true" or "false", which are the only two texts
    ' Truth tells apart.
    Result.SetAttributeValue("Picture", If(Moment.Picture, "true", "false"))
    Result.SetAttributeValue("Sound", If(Moment.Sound, "true", "false"))
    Result.SetAttributeValue("Timing", Moment.Timing.ToString)
    ' Any old Volume element is removed and rebuilt from the moment's curve. A flat curve writes
    ' none, and that reads back as VolumeCurve.Flat.
    Result.Elements("Volume").Remove()
    If Not Moment.Volume.IsFlat Then
      Dim Curve As New XElement("Volume")
      For Each Point As VolumeCurve.GainPoint In Moment.Volume.Points
        Curve.Add(New XElement("Point",
                               New XAttribute("At", Point.At.ToString),
                               New XAttribute("Gain", Point.Gain.ToString("R", CultureInfo.InvariantCulture))))
      Next
      Result.AddFirst(Curve)
    End If
    ' An existing Steps element in the kept copy is left as it is. An empty Steps element is added
    ' only when none is there.
    If Result.Element("Steps") Is Nothing Then Result.Add(New XElement("Steps"))
    Return Result
  End Function

  Private Shared Function Started(Was As XElement, Name As String) As XElement
    ' A deep copy is made, so setting attributes on the result never changes the XML held by the
    ' project. Writing the same project twice starts from the same kept tree.
    If Was IsNot Nothing Then Return New XElement(Was)
    Return New XElement(Name)
  End Function

  Private Shared Function Copied(Node As XNode) As XNode
    Dim AsElement As XElement = TryCast(Node, XElement)
    If AsElement IsNot Nothing Then Return New XElement(AsElement)
    Dim AsComment As XComment = TryCast(Node, XComment)
    If AsComment IsNot Nothing Then Return New XComment(AsComment)
    Dim AsText As XText = TryCast(Node, XText)
    ' XCData derives from XText, so a CDATA node is caught by this test and copied as plain text.
    If AsText IsNot Nothing Then Return New XText(AsText)
    Return Nothing
  End Function

  ''' <summary>A time written as decimal seconds when its denominator allows
  ''' an exact decimal of at most nine places, otherwise as the time's own text.</summary>
  Private Shared Function Seconds(Value As Instant) As String
    Dim Denominator As Long = Value.Denominator
    Dim Twos As Integer = 0
    Dim Fives As Integer = 0
    ' A denominator of the form 2^a times 5^b divides 10^max(a, b), so the time has an exact
    ' decimal with max(a, b) places. A 1/3 leaves 3 behind, and 1/1024 needs 10 places, and both
    ' of these fall back to ToString.
    While Denominator Mod 2 = 0
      Denominator = Denominator \ 2
      Twos += 1
    End While
    While Denominator Mod 5 = 0
      Denominator = Denominator \ 5
      Fives += 1
    End While
    Dim Decimals As Integer = Math.Max(Twos, Fives)
    If Denominator <> 1 OrElse Decimals > 9 Then Return Value.ToString
    ' BigInteger keeps the numerator times up to 10^9 from overflowing a Long. For 3/8 there are
    ' three decimals, so this gives 3 × 1000 / 8 = 375 exactly.
    Dim Scaled As BigInteger = BigInteger.Abs(New BigInteger(Value.Numerator)) * BigInteger.Pow(10, Decimals) / Value.Denominator
    ' Padding to Decimals + 1 digits keeps a leading zero. "375" becomes "0375", which splits into
    ' "0.375", while 7/1 has no decimals and gives "7".
    Dim Worded As String = Scaled.ToString(CultureInfo.InvariantCulture).PadLeft(Decimals + 1, "0"c)
    Dim Whole As String = If(Decimals = 0, Worded,
                             Worded.Substring(0, Worded.Length - Decimals) & "." & Worded.Substring(Worded.Length - Decimals))
    ' The sign is added back here because Scaled used the absolute numerator, so -3/8 gives
    ' "-0.375".
    Return If(Value.Numerator < 0, "-", "") & Whole
  End Function

  ''' <summary>
  ''' Why is "" after a clean read. Project is Nothing when reading failed, and it is set along with
  ''' IsReadOnly when the format is newer than Known.
  ''' </summary>
  Public NotInheritable Class Reading
    Public Property Project As VideoProject
    Public Property Why As String = ""
    Public Property IsReadOnly As Boolean
  End Class

End Class
