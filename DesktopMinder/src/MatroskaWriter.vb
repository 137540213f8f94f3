Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Why a film's core tags could not be written. Carries a sentence that tells the
''' person what to do about it.
''' </summary>
Public NotInheritable Class MatroskaTagException
    Inherits Exception
    Public Sub New(Words As String)
        MyBase.New(Words)
    End Sub
End Class

''' <summary>
''' Writes the core tags into a .mkv film in its own Matroska tag block, the way
''' Plex, Jellyfin and Emby read them.
'''
'''  - MKVToolNix, when it is on the computer. The tags already in the film are
'''    extracted, changed and written back as the film's tag block.
'''  - Without it, TagLib# writes the tags, if it can write this film at all.
'''
''' After MKVToolNix has written, the tags are read back from the film, and its
''' length and streams are compared with what they were before, so that a write
''' that did not work out is reported.
''' </summary>
Public NotInheritable Class MatroskaWriter

    Public Const NotThereWords As String = "The film is not there."
    Public Const PartialWords As String = "This file is still being downloaded, so its tags cannot be changed yet."
    Public Const TorrentWords As String = "This film belongs to a torrent that is still downloading or sharing it. Changing its tags now would spoil the copy others are sent: pause it, or let it finish, first."
    Public Const CloudWords As String = "This film is only in OneDrive, not on this PC. Its tags can be changed once it has been downloaded."
    Public Const HeldWords As String = "Another program has this film open, so its tags were not changed. Close it there, then try again."
    Public Const DeniedWords As String = "Windows will not let this film be changed. You may not have the right to change it, or another program may be keeping it."
    Public Const UnreadableWords As String = "The film's tags could not be read, so nothing was changed. The file may be damaged."
    Private Const NoToolWords As String = "Changing the tags of an .mkv film needs MKVToolNix, which is not on this computer. Settings, Helpers will fetch it for you."

    ''' <summary>
    ''' The rule that says whether files are being downloaded or shared on a network
    ''' for a torrent to which the film belongs, kept as a member that is replaced so
    ''' that a test need say nothing about the network.
    ''' </summary>
    Public Shared TorrentBusy As Func(Of String, Boolean) = AddressOf Torrenting.IsActive

    ''' <summary>
    ''' No instances are made; everything here is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The warning from the last successful write on this thread, or nothing.
    ''' </summary>
    <ThreadStatic> Private Shared Warned As String
    Public Shared ReadOnly Property LastWarning As String
        Get
            ' Never returns Nothing, so callers can compare with a blank string.
            Return If(Warned, "")
        End Get
    End Property

    ''' <summary>
    ''' How long MKVToolNix is given to write the tags; longer on a worker thread
    ''' than on the interface's own.
    ''' </summary>
    Private Shared Function Patience() As TimeSpan
        ' Worker threads get 120 seconds and the interface's thread 30.
        Return TimeSpan.FromSeconds(If(Threading.Thread.CurrentThread.IsThreadPoolThread, 120, 30))
    End Function

    ''' <summary>
    ''' How long MKVToolNix is given to read the tags out of a film; longer on a
    ''' worker thread than on the interface's own.
    ''' </summary>
    Private Shared Function ReadPatience() As TimeSpan
        ' Reading is given twice the time of writing: 240 or 60 seconds.
        Return TimeSpan.FromSeconds(If(Threading.Thread.CurrentThread.IsThreadPoolThread, 240, 60))
    End Function

    '''<summary>
    ''' Writes the core tags into the film at the given full path. Returns True when
    ''' they were written; otherwise False, with Failure saying why in words that
    ''' were chosen for a person.
    '''</summary>
    Friend Shared Function Write(FullPath As String,
                                 Fields As List(Of KeyValuePair(Of String, String)),
                                 ByRef Failure As Exception) As Boolean
        ' Cleared first, so a refusal or failure leaves no warning from an earlier write on this
        ' thread.
        Warned = ""
        Failure = Refused(FullPath, Fields)
        If Failure IsNot Nothing Then
            Return False
        End If

        Dim Edit As String = MkvToolNix.PropEdit()
        Dim Extract As String = MkvToolNix.Extract()
        ' Both tools are needed; if either is missing, TagLib# is used instead.
        If Edit <> "" AndAlso Extract <> "" Then
            Return WriteWithTool(FullPath, Fields, Edit, Extract, Failure)
        End If
        Return WriteWithoutTool(FullPath, Fields, Failure)

    End Function

    ''' <summary>
    ''' Whatever is reason enough not to change this film, as an exception with
    ''' the words that say so, or Nothing if it may be changed.
    ''' </summary>
    Private Shared Function Refused(FullPath As String, Fields As List(Of KeyValuePair(Of String, String))) As Exception
        Try

            'Is there enough of the film to be altered? This check makes
            'sure that we don’t alter something that is incomplete or not there.
            If TorrentFolder.IsPartialName(FullPath) Then
                Return New MatroskaTagException(PartialWords)

            ElseIf Not File.Exists(FullPath) Then
                Return New MatroskaTagException(NotThereWords)

                'We shouldn’t alter this file if it is being shared in a torrent.
            ElseIf HeldByTorrent(FullPath) Then
                Return New MatroskaTagException(TorrentWords)

                'A read-only file is not altered, and its attributes are not
                'changed to make it writable.
            ElseIf File.GetAttributes(FullPath).HasFlag(FileAttributes.ReadOnly) Then
                Return New MatroskaTagException("This file is read-only, so its tags cannot be changed. Clear Read-only under Handling to change them.")
                'A film that is only in the cloud is left until it has been downloaded.
            ElseIf FrameStack.IsCloudOnly(FullPath) Then
                Return New MatroskaTagException(CloudWords)
            Else
                'A track number has to be a number, so a number is asked for rather than
                'being written into the film in a place that no player will ever read.
                For Each P As KeyValuePair(Of String, String) In Fields
                    Dim Numbered As UInteger
                    ' A blank value is not checked. UInteger rejects negatives, fractions and
                    ' anything over 4294967295.
                    If P.Value <> "" AndAlso
                        TagFields.NeedsNumber(P.Key) AndAlso
                        Not UInteger.TryParse(P.Value, Numbered) Then
                        ' A FormatException is passed on unchanged by Translated, so its words
                        ' reach the person as they are.
                        Return New FormatException(P.Value + " is not a number.")
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure of these checks, such as reading the attributes, refuses the film rather
            ' than risking it.
            Return New MatroskaTagException("This film could not be looked at, so its tags cannot be changed.")
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Whether a torrent to which this film belongs still shares or is downloading
    ''' its files. Reading is always done and is not stopped since it is not harmful
    ''' to the film. Only a changed copy of the film is copied and transmitted which
    ''' causes harm.
    ''' </summary>
    Private Shared Function HeldByTorrent(FullPath As String) As Boolean
        Try
            Dim This As String = IO.Path.GetFullPath(FullPath)
            ' TorrentBusy is asked only about folders that hold the film.
            For Each Folder As String In Torrenting.KnownFolders()
                ' The trailing backslash stops a folder from matching a longer sibling:
                ' "D:\Films\" does not match "D:\Films2\a.mkv", though "D:\Films" would.
                Dim Inside As String = IO.Path.GetFullPath(Folder).TrimEnd("\"c) + "\"
                If This.StartsWith(Inside, StringComparison.OrdinalIgnoreCase) AndAlso
                   TorrentBusy(Folder) Then Return True
            Next
        Catch ex As Exception
            'A film that cannot be looked at is not pinned by a torrent.
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Changes the tags without the tool, through TagLib#, when TagLib# can write
    ''' this film.
    ''' </summary>
    Private Shared Function WriteWithoutTool(FullPath As String,
                                             Fields As List(Of KeyValuePair(Of String, String)),
                                             ByRef Failure As Exception) As Boolean
        ' Starts True, so a film that is only busy now goes on to the write, which reports why.
        Dim Writeable As Boolean = True
        Try
            Using Working As TagLib.File = TagLib.File.Create(FullPath)
                Writeable = Working.Writeable
            End Using

        Catch r As IOException
            'A film that cannot be opened just now is left for the write itself to report.
        Catch ex As Exception
            'The film could not be looked at, so it is not risked.
            Failure = New MatroskaTagException(UnreadableWords)
            Return False
        End Try

        If Not Writeable Then
            'TagLib# cannot write this film, so MKVToolNix is needed.
            Dim Reason As String = Helpers.WhyNoMkvToolNix()
            ' A blank reason falls back to the standard words.
            Failure = New MatroskaTagException(If(Reason = "", NoToolWords, Reason))
            Return False
        End If

        Return TagFields.WriteWithTagLib(FullPath, Fields, Failure)

    End Function

    ''' <summary>
    ''' A film's length and number of streams, read before and after a write so that
    ''' a write that damaged the film is noticed.
    ''' </summary>
    Private Structure Shape
        Public Known As Boolean
        Public Length As TimeSpan
        Public Codecs As Integer
    End Structure

    Private Shared Function ShapeOf(FullPath As String) As Shape
        Dim Work As New Shape()
        Try
            Using Working As TagLib.File = TagLib.File.Create(FullPath, TagLib.ReadStyle.Average)
                ' Returning here leaves Known False, so the shape is not compared later.
                If Working.Properties Is Nothing Then Return Work
                Work.Length = Working.Properties.Duration
                ' The number of codecs stands for the number of streams.
                Work.Codecs = Working.Properties.Codecs.Count()
                Work.Known = True
            End Using
        Catch ex As Exception
            'A film that cannot be read is left with its shape unknown.
        End Try
        Return Work

    End Function

    ''' <summary>
    ''' Writes the tags with MKVToolNix: the tags already in the film are extracted,
    ''' changed and written back, and the work is checked afterwards.
    ''' </summary>
    Private Shared Function WriteWithTool(FullPath As String,
                                          Fields As List(Of KeyValuePair(Of String, String)),
                                          Edit As String,
                                          Extract As String,
                                          ByRef Failure As Exception) As Boolean
        ' The shape is read before anything is changed, so it can be compared after the write.
        Dim Before As Shape = ShapeOf(FullPath)
        Dim Titled As Boolean = Fields.Any(Function(P) P.Key = "TITLE")
        ' When TITLE is given more than once, the last value is the one written and checked;
        ' without it the title is blank and Titled is False.
        Dim Title As String = If(Titled, Fields.Last(Function(P) P.Key = "TITLE").Value, "")
        Dim TagsDone As Boolean = False
        Dim WarningWords As String = ""
        Dim Problem As Exception = Nothing
        Dim Wait As TimeSpan = Patience()
        Dim ReadWait As TimeSpan = ReadPatience()

        If Not TagFields.Attempted(FullPath,
            Sub()
                ' Both are reset inside the work, so nothing from an earlier run of it is carried
                ' into the result.
                TagsDone = False
                WarningWords = ""

                'Opening the film alone first shows whether another program has it open.
                Using New IO.FileStream(FullPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using

                Dim WorkFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), _
                                                           "Desktop Minder", "MkvTags")
                Directory.CreateDirectory(WorkFolder)
                ' Only files over a day old are swept, so the ones about to be made here are never
                ' touched.
                Sweep(WorkFolder)
                Dim Stem As String = Path.Combine(WorkFolder,
                                                  Guid.NewGuid().ToString("N"))
                Dim OldXml As String = Stem + ".old.xml"
                Dim NewXml As String = Stem + ".new.xml"

                Try
                    Dim Tags As MatroskaTags.TagsXml =
                        TagsOf(FullPath, Extract, OldXml, ReadWait)
                    Tags.Apply(Fields)
                    ' Written as UTF-8 without a byte order mark.
                    File.WriteAllText(NewXml, Tags.GlobalText(), New UTF8Encoding(False))

                    Dim Ran As MkvToolNix.Ran =
                        MkvToolNix.Run(Edit, MatroskaTags.WriteArguments(FullPath, NewXml, Title, Titled), Wait)
                    ' TagsDone is set before the result is judged, so a throw just below, or any
                    ' failure back in Write, can still say whether the film may have been partly
                    ' changed.
                    TagsDone = MatroskaTags.BeganWriting(Ran.Output)

                    Dim Words As String = ""
                    Select Case Interpret(Ran, Words)
                        Case MatroskaTags.Result.Failed
                            Throw New MatroskaTagException(Failed("MKVToolNix could not change the tags", Words, TagsDone))
                        Case MatroskaTags.Result.WroteWithWarning
                            'Written, but with a warning.
                            WarningWords = Words
                    End Select
                Finally
                    'The work files are deleted.
                    Quietly(OldXml)
                    Quietly(NewXml)
                End Try
            End Sub, Problem) Then
            Failure = Translated(Problem, TagsDone)
            Return False
        End If

        ' The warning is kept before the read-back check, so LastWarning still holds it when that
        ' check then fails.
        Warned = WarningWords

        Dim Returned As String = Verified(FullPath, Fields, Extract, Before, Titled, Title, ReadWait)
        If Returned <> "" Then
            Failure = New MatroskaTagException("The tags were written, but reading them back did not give what was written: " + Sentence(Returned) + " The film may have been changed; check its tags.")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The tags already in the film, as an xml file the tool extracts. A failed
    ''' reading throws, so the write stops instead of going on.
    ''' </summary>
    Private Shared Function TagsOf(FullPath As String, Extract As String, XmlPath As String, Wait As TimeSpan) As MatroskaTags.TagsXml
        Dim Ran As MkvToolNix.Ran = MkvToolNix.Run(Extract, MatroskaTags.ExtractArguments(FullPath, XmlPath), Wait)
        Dim Words As String = ""
        If Interpret(Ran, Words) = MatroskaTags.Result.Failed Then
            Throw New MatroskaTagException("MKVToolNix could not read the film's tags: " + Sentence(Words) + " The film was left as it was.")
        End If
        Try
            ' A film with no tag file yet is parsed from empty text rather than failing.
            Return MatroskaTags.TagsXml.Parse(If(File.Exists(XmlPath), File.ReadAllText(XmlPath, New UTF8Encoding(False)), ""))
        Catch ex As Exception When TypeOf ex Is Xml.XmlException OrElse
                                  TypeOf ex Is InvalidDataException
            Throw New MatroskaTagException(UnreadableWords)
        End Try
    End Function

    ''' <summary>
    ''' How a run of the tool should be understood, with the interface's own words
    ''' given to the failure when the tool has no words to give of it.
    ''' </summary>
    Private Shared Function Interpret(Ran As MkvToolNix.Ran, ByRef Words As String) As MatroskaTags.Result
        ' An exit code of -1 without a time-out is taken as the tool never having run, so its
        ' output, or else the interface's own words, becomes the failure.
        If Ran.ExitCode = -1 AndAlso Not Ran.TimedOut Then
            Words = If(Ran.Output, "").Trim()
            If Words = "" Then Words = "MKVToolNix could not be started."
            Return MatroskaTags.Result.Failed
        End If
        Dim Outcome As MatroskaTags.Result = MatroskaTags.Interpret(Ran.ExitCode, Ran.Output, Words)
        ' A run that timed out after it began writing keeps its outcome, but its words are
        ' replaced so the person learns it did not finish.
        If Ran.TimedOut AndAlso MatroskaTags.BeganWriting(Ran.Output) Then
            Words = "MKVToolNix did not finish in time."
        End If
        Return Outcome
    End Function

    ''' <summary>
    ''' Words are combined with what the film was left as, to tell the truth of
    ''' whether the film may have been changed.
    ''' </summary>
    Private Shared Function Failed(Lead As String, Said As String, Began As Boolean) As String
        Return Lead + ": " + Sentence(Said) + If(Began,
            " The film may have been partly changed; it should still play, but check its tags.",
            " The film was left as it was.")
    End Function

    ''' <summary>
    ''' The words as they are meant to be seen in text, with full stops on the end.
    ''' </summary>
    Private Shared Function Sentence(Text As String) As String
        Dim Clean As String = If(Text, "").Trim()
        If Clean = "" Then Return ""
        ' "Done" becomes "Done." while "Why?" is left alone.
        Return If(".!?".Contains(Clean(Clean.Length - 1)), Clean, Clean + ".")
    End Function

    ''' <summary>
    ''' Turns a raw failure into one in words that were chosen for a person, keeping
    ''' a reason that already says what to do. Anything that could not be told
    ''' clearly is said plainly instead, with how little was changed by it.
    ''' </summary>
    Private Shared Function Translated(Raw As Exception, Began As Boolean) As Exception
        ' Reasons that already tell the person what to do are passed on unchanged; Nothing stays
        ' Nothing.
        If Raw Is Nothing OrElse TypeOf Raw Is MatroskaTagException OrElse
           TypeOf Raw Is FormatException Then Return Raw
        If TypeOf Raw Is FileNotFoundException OrElse
           TypeOf Raw Is DirectoryNotFoundException Then Return New MatroskaTagException(NotThereWords)
        If TypeOf Raw Is UnauthorizedAccessException Then Return New MatroskaTagException(DeniedWords)
        If TypeOf Raw Is IOException Then
            ' The low 16 bits of the HResult hold the Windows error code, so &H80070020 gives 32,
            ' a sharing violation, and 33 is a lock violation. Both mean another program holds the
            ' film, as when the lone open in WriteWithTool is refused.
            Dim Error_ As Integer = Raw.HResult And &HFFFF
            If Error_ = 32 OrElse Error_ = 33 Then Return New MatroskaTagException(HeldWords)
        End If
        'Anything else is told with the failure's own words.
        Return New MatroskaTagException("The film's tags could not be changed: " + Sentence(Raw.Message) +
                              If(Began,
                                 " The film may have been partly changed; check its tags.",
                                 " The film was left as it was."))
    End Function

    ''' <summary>
    ''' The fields that are checked after a write, without the program's own recipe
    ''' and the statistics tags.
    ''' </summary>
    Private Shared Function Visible(Fields As List(Of KeyValuePair(Of String, String))) As List(Of KeyValuePair(Of String, String))
        ' These keys are left out of the comparison; keys are compared with case, so "bps" would
        ' still be checked.
        Return Fields.Where(Function(P) P.Key <> "DESKTOPMINDER_RECIPE" AndAlso
                                       P.Key <> "DURATION" AndAlso
                                       P.Key <> "BPS" AndAlso
                                       P.Key <> "NUMBER_OF_FRAMES" AndAlso
                                       P.Key <> "NUMBER_OF_BYTES" AndAlso
                                       P.Key <> "ALBUM ARTIST" AndAlso
                                       Not P.Key.StartsWith("_STATISTICS_", StringComparison.Ordinal)).ToList()
    End Function

    ''' <summary>
    ''' Checks the film after its tags have been written. The tags are extracted from
    ''' the film again and compared with the fields that were asked for; the film's
    ''' length and number of streams must not have changed; and, when the title was
    ''' written, the film's title must read back as written. Returns a blank string
    ''' when all is well, or the reason it is not.
    '''</summary>
    Private Shared Function Verified(FullPath As String,
                                     Fields As List(Of KeyValuePair(Of String, String)),
                                     Extract As String,
                                     Before As Shape,
                                     TitleTouched As Boolean,
                                     Title As String,
                                     Wait As TimeSpan) As String
        Dim WorkFolder As String = Path.Combine(Path.GetTempPath(),
                                                "Desktop Minder", "MkvTags")
        ' The read-back file has its own name, so it cannot clash with the work files of a write.
        Dim Scratch As String = Path.Combine(WorkFolder,
                                             Guid.NewGuid().ToString("N") + ".back.xml")
        Try
            Directory.CreateDirectory(WorkFolder)
            Dim Back As MatroskaTags.TagsXml
            Try
                Back = TagsOf(FullPath, Extract, Scratch, Wait)
            Catch ex As MatroskaTagException
                ' The full stop is trimmed so the reason does not end in ".).".
                Return "the tags could not be read again (" + Sentence(ex.Message).TrimEnd("."c) + ")."
            End Try

            Dim Returned As String = Back.Disagreement(Visible(Fields))
            If Returned <> "" Then Return Returned

            'The length and streams are checked only when they were known before the write.
            Dim After As Shape = ShapeOf(FullPath)
            If Before.Known Then
                ' A film that was readable before but is not now counts as damaged.
                If Not After.Known Then Return "the film can no longer be read."
                ' A length that differs by more than one millisecond counts as changed.
                If Math.Abs((After.Length - Before.Length).TotalMilliseconds) > 1 Then Return "the film's length is not what it was."
                If After.Codecs <> Before.Codecs Then Return "the film does not have the streams it had."
            End If

            'The title is checked only when it was written.
            If TitleTouched Then
                Try
                    Using Working As TagLib.File = TagLib.File.Create(FullPath, TagLib.ReadStyle.None)
                        Dim ReadBack As String = If(Working.Tag?.Title, "")
                        ' Characters that XML cannot carry are dropped and the ends trimmed, as
                        ' the title written through XML would read back. The comparison is exact,
                        ' with case.
                        Dim Said As String = New String(Title.Where(AddressOf XmlConvert.IsXmlChar).ToArray()).Trim()
                        If Not String.Equals(ReadBack, Said, StringComparison.Ordinal) Then
                            Return "the film's title is """ + ReadBack + """, not """ + Said + """."
                        End If
                    End Using
                Catch ex As Exception
                    'A title that cannot be read again is not held against the write.
                End Try
            End If
        Finally
            ' Deleted whether or not the check passed.
            Quietly(Scratch)
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Takes away a file whose destruction will make no difference, without any sign
    ''' of it when it cannot be done.
    ''' </summary>
    Private Shared Sub Quietly(Path_ As String)
        Try
            ' Already gone files are skipped, and a file that cannot be deleted is left as it is.
            If File.Exists(Path_) Then File.Delete(Path_)
        Catch ex As Exception
            'Left for a later sweep.
        End Try
    End Sub

    ''' <summary>
    ''' Deletes work files that are over a day old, the remains of writes that did
    ''' not finish, before a fresh one makes room.
    ''' </summary>
    Private Shared Sub Sweep(Folder As String)
        Try
            For Each Path_ As String In Directory.EnumerateFiles(Folder, "*.xml")
                ' The age is the time since the file was last written, in UTC, so a change of
                ' clocks does not shift it.
                If DateTime.UtcNow - File.GetLastWriteTimeUtc(Path_) > TimeSpan.FromDays(1) Then Quietly(Path_)
            Next
        Catch ex As Exception
            'Left for a later sweep.
        End Try
    End Sub

End Class
