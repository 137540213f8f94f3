Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml.Linq

''' <summary>
'''   Reads and writes an audio project's instructions, kept in a file inside
'''   the project's folder and named after that folder, and knows whether an
'''   instructions file holds an audio project.
''' </summary>
Public NotInheritable Class AudioProjectFile

  Private Sub New()
  End Sub

  ''' <summary>The file holding the instructions of the project in Folder.</summary>
  Public Shared Function PathFor(Folder As String) As String
    ' Trailing separators are trimmed so that "Songs\Tune\" still gives "Tune.xml". Any dot in the
    ' folder name is taken as an extension, so "Tune.v2" gives "Tune.xml".
    Dim D As String = Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
    Return Path.Combine(D, Path.GetFileNameWithoutExtension(D) & ".xml")
  End Function

  ''' <summary>What a project's place is with it, read from the instructions there.</summary>
  Public Shared Function Read(FullPath As String) As Reading
    Dim R As New Reading
    Try
      ' When reading or parsing fails, Project stays Nothing and IsReadOnly stays False. Callers
      ' must check Project before using it.
      R.Project = Parse(File.ReadAllText(FullPath, Encoding.UTF8))
    Catch Ex As Exception
      R.Why = "The instructions could not be read: " & Ex.Message
      Return R
    End Try
    ' Format 4 is the highest this code writes. Anything above it is opened read-only, and Write
    ' refuses it too, so it is never overwritten.
    If R.Project.Format > 4 Then
      R.IsReadOnly = True
      R.Why = NewerWhy
    End If
    Return R
  End Function

  Private Const NewerWhy As String = "These instructions were written by a newer version of Desktop Minder, so they can be looked at but not changed."

  ''' <summary>The result of reading a project: the project, whether it can be changed, and anything to say about it.</summary>
  Public NotInheritable Class Reading
    Public Property Project As AudioProject
    Public Property Why As String = ""
    Public Property IsReadOnly As Boolean
  End Class

  ''' <summary>Writes the project's instructions to FullPath, or says why they could not.</summary>
  Public Shared Function Write(Project As AudioProject, FullPath As String) As String
    If Project.Format > 4 Then Return NewerWhy
    Dim Folder As String = Path.GetDirectoryName(FullPath)
    If String.IsNullOrEmpty(Folder) OrElse Not Directory.Exists(Folder) Then
      Return "The project's folder is no longer where it was."
    End If
    ' Written whole beside the instructions and then swapped into place.
    Dim Temp As String = FullPath & ".part"
    ' In Visual Basic, Nothing compares equal to "", so only a non-empty reply counts as trouble.
    Dim Trouble As String = SideFile.Written(Temp, Bytes(Project))
    If Trouble <> "" Then Return "The instructions could not be written: " & Trouble
    Return SideFile.Swapped(Temp, FullPath, "The instructions")
  End Function

  Private Shared Function Number(Value As Double) As String
    ' The "R" format round-trips, so the value reads back as the same Double.
    Return Value.ToString("R", CultureInfo.InvariantCulture)
  End Function

  Private Shared Function Whole(Value As Long) As String
    Return Value.ToString(CultureInfo.InvariantCulture)
  End Function

  ''' <summary>The project's instructions as the bytes to be saved, in UTF-8 with its mark in front.</summary>
  Public Shared Function Bytes(Project As AudioProject) As Byte()
    ' The mark is added once, by hand, from the preamble. GetBytes never writes it.
    Return New UTF8Encoding(True).GetPreamble().Concat(New UTF8Encoding(False).GetBytes(ProjectFile.Text(Project.Script))).ToArray
  End Function

  ''' <summary>The project the instructions say, a project written in the earlier layout being carried across.</summary>
  Public Shared Function Parse(Text As String) As AudioProject
    Dim Root As XElement = XDocument.Parse(Text).Root
    If Root Is Nothing Then Throw New FormatException("This is not an audio project's instructions.")
    ' A Video root with Kind "Audio", in any letter case, is the current layout and is read
    ' through ProjectFile. An Audio root is the earlier layout. Any other root is refused.
    If Root.Name.LocalName = "Video" AndAlso
       String.Equals(CStr(Root.Attribute("Kind")), "Audio", StringComparison.OrdinalIgnoreCase) Then
      Return New AudioProject(ProjectFile.Parse(Text))
    ElseIf Root.Name.LocalName <> "Audio" Then
      Throw New FormatException("This is not an audio project's instructions.")
    Else
      Return Earlier(Root)
    End If
  End Function

  ''' <summary>The project of instructions written in the earlier layout, with an Audio root holding its sources and layers.</summary>
  Private Shared Function Earlier(Root As XElement) As AudioProject
    ' These defaults apply only when the attribute is absent. A value too big for an Integer makes
    ' CInt throw, and Read catches that.
    Dim Format As Integer = CInt(Count(Root, "Format", 1))
    Dim SoundRate As Integer = CInt(Count(Root, "Rate", 48000))
    Dim Channels As Integer = CInt(Count(Root, "Channels", 2))
    Dim Sources As New List(Of AudioSource)
    Dim Places As XElement = Root.Element("Sources")
    If Places IsNot Nothing Then
      For Each S As XElement In Places.Elements("Source")
        Sources.Add(New AudioSource(CStr(S.Attribute("Id")), CStr(S.Attribute("Name")),
                                    Count(S, "Frames", 0), CInt(Count(S, "Rate", SoundRate)),
                                    CInt(Count(S, "Channels", Channels))))
      Next
    End If
    Dim Layers As New List(Of AudioLayer)
    ' Layer and Track elements are both taken, mixed together in document order.
    For Each L As XElement In Root.Elements.Where(Function(E) E.Name.LocalName = "Layer" OrElse E.Name.LocalName = "Track")
      Dim Clips As New List(Of AudioClip)
      For Each C As XElement In L.Elements("Clip")
        ' A clip with no Source attribute becomes a gap of silence.
        Clips.Add(New AudioClip(If(CStr(C.Attribute("Source")), ""), Count(C, "Start", 0), Count(C, "Length", 0),
                                Real(C, "GainFrom", 1), Real(C, "GainTo", 1)))
      Next
      ' An unnamed layer is named by its place among the layers read so far, so the third one
      ' becomes "Layer 3". Only an exact "1" counts as muted or solo; "true" does not.
      Layers.Add(New AudioLayer(If(CStr(L.Attribute("Name")), AudioLayer.DefaultName(Layers.Count)), Clips,
                                Real(L, "Volume", 1), Real(L, "Pan", 0),
                                CStr(L.Attribute("Muted")) = "1", CStr(L.Attribute("Solo")) = "1"))
    Next
    ' The file's own Format is kept so that Read's newer-version check covers this layout too.
    Return New AudioProject(SoundRate, Channels, Sources, Layers, Format)
  End Function

  ''' <summary>
  ''' A missing attribute gives Otherwise. An attribute that is present but not a whole number,
  ''' including an empty one, throws rather than falling back.
  ''' </summary>
  Private Shared Function Count(From_ As XElement, Name As String, Otherwise As Long) As Long
    Dim A As String = CStr(From_.Attribute(Name))
    If A Is Nothing Then Return Otherwise
    Dim V As Long
    If Not Long.TryParse(A, NumberStyles.Integer, CultureInfo.InvariantCulture, V) Then
      Throw New FormatException("Its " & Name & ", """ & A & """, is not a number.")
    End If
    Return V
  End Function

  Private Shared Function Real(From_ As XElement, Name As String, Otherwise As Double) As Double
    Dim A As String = CStr(From_.Attribute(Name))
    If A Is Nothing Then Return Otherwise
    Dim V As Double
    ' The Float style accepts exponents such as 1E-3 but no thousands separators.
    If Not Double.TryParse(A, NumberStyles.Float, CultureInfo.InvariantCulture, V) Then
      Throw New FormatException("Its " & Name & ", """ & A & """, is not a number.")
    End If
    Return V
  End Function

End Class
