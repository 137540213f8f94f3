Option Infer On
Option Strict On

Imports System.IO

''' <summary>The small set of descriptive tags a film can keep: its title, director, 
''' artist, series, episode, year and genre.</summary>
Public NotInheritable Class FilmTags

   ''' <summary>One tag: its caption on the screen, and the name of the field that the tag 
   ''' is written as. A numeric tag has limits, LEAST and MOST, such as those of the year or 
   ''' the episode.</summary>
   Public NotInheritable Class FilmTag
      Public ReadOnly Caption As String
      Public ReadOnly Field As String

      Public ReadOnly Numeric As Boolean
      Public ReadOnly Least As Double
      Public ReadOnly Most As Double

      ''' <summary>
      ''' A text tag: Numeric stays False, and Least and Most stay 0.
      ''' </summary>
      Public Sub New(NewCaption As String, NewField As String)
         Me.Caption = NewCaption
         Me.Field = NewField
      End Sub

      Public Sub New(NewCaption As String, NewField As String, NewLeast As Double, NewMost As Double)
         Me.Caption = NewCaption
         Me.Field = NewField
         Me.Numeric = True
         Me.Least = NewLeast
         Me.Most = NewMost
      End Sub

   End Class

   ''' <summary>The tags offered for any film.</summary>
   Public Shared ReadOnly Offered As FilmTag() _
      = {New FilmTag("Title", "TITLE"),
         New FilmTag("Director", "DIRECTOR"),
         New FilmTag("Artist", "ARTIST"),
         New FilmTag("Series", "ALBUM"),
         New FilmTag("Episode", "TRACK", 1, 9999),
         New FilmTag("Year", "YEAR", 1000, 9999),
         New FilmTag("Genre", "GENRE")}

   ''' <summary>The release year, beside the year. It is not part of <see cref="Offered"/>; 
   ''' it is offered to Matroska files alone.</summary>
   Public Shared ReadOnly ReleaseYear As New FilmTag("Release Year", "RELEASE_YEAR", 1000, 9999)

   ''' <summary>The tags offered for the film at FullPath: <see cref="Offered"/>, and for a 
   ''' Matroska file also the release year, placed right after the year.</summary>
   Public Shared Function OfferedFor(FullPath As String) As FilmTag()
      ' This hands back the shared array itself, so a caller that changes an element changes it
      ' for every film.
      If Not MatroskaTags.IsMatroska(FullPath) Then Return Offered

      ' Work on a copy so that Offered itself is never altered.
      Dim OfferedTags As New Generic.List(Of FilmTag)(Offered)
      Dim YearAt As Integer = OfferedTags.FindIndex(Function(T) T.Field = "YEAR")
      ' Insert after YEAR, or append when YEAR is missing. With the seven offered tags, YEAR sits
      ' at index 5, so the release year goes to index 6, before Genre, giving eight tags.
      Call OfferedTags.Insert(If(YearAt < 0, OfferedTags.Count, YearAt + 1), ReleaseYear)

      Return OfferedTags.ToArray
   End Function

   Private Sub New()
      ' shared routines only -- no instance is made
   End Sub

   ''' <summary>Why this file's tags cannot be changed, in words ready to put in a message, 
   ''' or an empty string when they can.</summary>
   Public Shared Function WhyNotEditable(FullPath As String) As String
      Try
         ' Existence is checked first because the later checks read the file or its attributes.
         If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then Return "The film is not there."
         If Document_Video.IsEmptyFilm(FullPath) Then Return "There is no film in this file yet."

         ' a film that a video project builds keeps the project's tags; they are set there
         If IsBuild(FullPath) Then Return "This is the film its video makes, and its tags are the video's: they are set there."

         ' a read-only file is reported, not overridden
         If File.GetAttributes(FullPath).HasFlag(FileAttributes.ReadOnly) Then Return ReadOnlyWords

      Catch Ex As Exception
         ' Any failure while checking blocks the edit rather than allowing it.
         Return "This film could not be looked at, so its tags cannot be changed."
      End Try

      ' An empty string means editable; Write tests for exactly that.
      Return ""
   End Function

   ''' <summary>The words shown for a read-only file.</summary>
   Public Const ReadOnlyWords As String = "This file is read-only, so its tags cannot be changed. Clear Read-only under Handling to change them."

   ''' <summary>Whether FullPath is the Build.mp4 of a folder that a video project claims.</summary>
   Public Shared Function IsBuild(FullPath As String) As Boolean
      Try
         ' The name is compared ignoring case, so "BUILD.MP4" counts too.
         If Not String.Equals(Path.GetFileName(FullPath), "Build.mp4", StringComparison.OrdinalIgnoreCase) Then Return False
         Return Document_VideoProject.ClaimsFolder(Path.GetDirectoryName(FullPath))
      Catch
         ' A failed check counts as not a build, so the other checks still run.
         Return False
      End Try
   End Function

   ''' <summary>Writes one tag to the film at FullPath. Returns an empty string when the tag 
   ''' is written; otherwise why not, in words to put in a message.</summary>
   Public Shared Function Write(FullPath As String, Tag As FilmTag, Value As String) As String
      Dim WhyNot As String = WhyNotEditable(FullPath)
      If WhyNot <> "" Then Return WhyNot

      Dim Failure As Exception = Nothing
      ' A Nothing value is written as an empty string.
      If TagFields.Write(FullPath, {New Generic.KeyValuePair(Of String, String)(Tag.Field, If(Value, ""))}, Failure) Then Return ""
      Return ReasonFor(Failure, Tag)
   End Function

   ''' <summary>Sets the tag named Caption on the video of the session to what was typed, as a
   ''' step that can be undone. Returns an empty string when it is set or already so; otherwise
   ''' why not.</summary>
   Public Shared Function Type(Session As VideoEditSession, Caption As String, Typed As String) As String
      If Session Is Nothing Then Return "The video is not open for editing."
      Dim Was As String = Session.Project.Tag(Caption)
      Dim Now_ As String = If(Typed, "").Trim
      ' The same text again makes no step.
      If String.Equals(Was, Now_, StringComparison.Ordinal) Then Return ""
      Return Session.Take(New TagStep(Caption, Was, Now_), Nothing)
   End Function

   ''' <summary>What a failure to write a tag means, in words to put in a message.</summary>
   Public Shared Function ReasonFor(Failure As Exception, Tag As FilmTag) As String
      ' No exception but still a failed write: the tag writer reported false on its own.
      If Failure Is Nothing Then Return "The film would not take the " & Tag.Caption & "."

      ' FileNotFoundException and DirectoryNotFoundException derive from IOException, so they must
      ' be tested before the IOException branch or they would get its wording.
      If TypeOf Failure Is FileNotFoundException OrElse TypeOf Failure Is DirectoryNotFoundException Then
         Return "The film is not there any more."
      ElseIf TypeOf Failure Is UnauthorizedAccessException Then
         Return "Windows will not let this film be changed. It may be read-only, or kept by another program."
      ElseIf TypeOf Failure Is IOException Then
         ' sharing or lock violation: another program has the file open
         If (Failure.HResult And 65535) = 32 OrElse (Failure.HResult And 65535) = 33 Then Return "A player has this film open -- another program, or Watch or Preview here. Close it there, then try again."
         Return "The film could not be written: " & Failure.Message
      ElseIf TypeOf Failure Is MatroskaTagException Then
         Return Failure.Message
      ElseIf TypeOf Failure Is TagLib.UnsupportedFormatException Then
         Return "This kind of film cannot keep tags."
      ElseIf TypeOf Failure Is TagLib.CorruptFileException Then
         Return "The film's tags could not be read, so nothing was changed. The file may be damaged."
      ElseIf TypeOf Failure Is FormatException Then
         Return Failure.Message
      ElseIf TypeOf Failure Is NotSupportedException Then
         Return "This kind of film has no room for a " & Tag.Caption & "."
      End If

      Return "The film would not take it: " & Failure.Message
   End Function

End Class
