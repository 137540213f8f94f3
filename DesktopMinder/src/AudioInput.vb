Imports FenreVel
Imports NAudio.CoreAudioApi

' <summary>A sound source that can be recorded: a microphone, what a speaker device plays ("what you hear"), or the sound of one
' program (WASAPI process loopback).</summary>
Public NotInheritable Class AudioInput

   ' <summary>The start of the Id of a source that is a program.</summary>
   Private Const ProgramPrefix As String = "program:"

   ' <summary>The registry value that the chosen source is kept under.</summary>
   Private Const KeyChosen As String = "AudioInput"

   ''' <summary>
   ''' The program list is shared and reused for 3 seconds. The stopwatch is also the lock that
   ''' guards the list.
   ''' </summary>
   Private ReadOnly Shared ProgramsAt As New Stopwatch()      ' Time since ProgramsKnown was found.
   Private Shared ProgramsKnown As List(Of AudioInput) = Nothing     ' The last list of the programs making sound.

   ' <summary>The identity of the source; ProgramPrefix and the program's name for a program.</summary>
   Public ReadOnly Property Id As String
   ' <summary>The name of the source shown to the user.</summary>
   Public ReadOnly Property Name As String
   ' <summary>Whether it is what a speaker device plays.</summary>
   Public ReadOnly Property IsLoopback As Boolean
   ' <summary>Whether it is the default speaker device.</summary>
   Public ReadOnly Property IsDefault As Boolean

   ' <summary>Whether the source is a program.</summary>
   Public ReadOnly Property IsProgram As Boolean
      Get
         ' A source is a program exactly when it has a program file.
         Return ProgramFile <> ""
      End Get
   End Property
   Private ReadOnly DeviceId As String       ' The Windows identity of the device.
   Private ReadOnly ProgramFile As String    ' The program's file name, empty when it is not a program.

   ' <summary>The name to use within a sentence: for a program, with its first letter made lower case.</summary>
   Public ReadOnly Property Spoken As String
      Get
         ' For example, "Only Foo's sound" becomes "only Foo's sound". Device names are left as
         ' they are.
         Return If(Not IsProgram OrElse Name = "", Name, Char.ToLowerInvariant(Name(0)) & Name.Substring(1))

      End Get
   End Property


   ''' <summary>
   ''' The constructor is private; sources are made only through ForProgram and All.
   ''' </summary>
   Private Sub New(NewId As String, NewName As String, Loopback As Boolean, Default_ As Boolean, NewDeviceId As String, Optional NewProgram As String = "")
      Id = NewId
      Name = NewName
      IsLoopback = Loopback
      IsDefault = Default_
      DeviceId = NewDeviceId
      ProgramFile = NewProgram
   End Sub


   Public Overrides Function ToString As String
      Return Name
   End Function

   ' <summary>The source that records only the sound of the program File.</summary>
   Private Shared Function ForProgram(File As String) As AudioInput
      Dim Program_ As String = ProgramSound.Named(File)
      ' A program source has no device id and is neither loopback nor default.
      Return New AudioInput(ProgramPrefix & Program_, "Only " & ProgramSound.Describe(Program_) & "'s sound", False, False, "", Program_)
   End Function

   ' <summary>The process id to record from when the source is a program, else 0.</summary>
   Friend Function ProcessId As Integer
      ' The process is looked up again on each call; this is 0 for a device.
      Return If(IsProgram, ProgramSound.TopProcess(ProgramFile), 0)
   End Function

   ' <summary>The sources for the programs making sound now; the list is found again when it is more than 3 seconds old.</summary>
   Private Shared Function MakingSound() As List(Of AudioInput)

      SyncLock ProgramsAt
         ' A stopwatch that is not running means the list was never found yet.
         If ProgramsKnown Is Nothing OrElse Not ProgramsAt.IsRunning OrElse ProgramsAt.Elapsed.TotalSeconds > 3 Then
            ProgramsKnown = ProgramSound.Making().Select(Function(File) ForProgram(File)).ToList
            ProgramsAt.Restart()
         End If
         ' A copy is returned, so a caller that changes its list does not change the cached
         ' one.
         Return New List(Of AudioInput)(ProgramsKnown)
      End SyncLock
   End Function

   ' <summary>Everything to record from: what each speaker device plays (the default first), the microphones, and, when WithPrograms,
   ' the programs making sound. Names that repeat are numbered.</summary>
   Public Shared Function All(Optional WithPrograms As Boolean = True) As List(Of AudioInput)
      Dim Result_ As New List(Of AudioInput)
      Try
         Using Enumerator_ As New MMDeviceEnumerator()
            Dim DefaultSpeakers_ As String = ""
            Try
               ' When there is no default speaker device, the id stays empty and no device is
               ' marked default.
               DefaultSpeakers_ = Enumerator_.GetDefaultAudioEndpoint(DataFlow.Render, [Role].Multimedia).ID
            Catch e As Exception
            End Try

            Dim Listen_ As New List(Of AudioInput)            ' The speaker devices, the default first.
            For Each Device_ As MMDevice In Enumerator_.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
               Dim What_ As String = Device_.FriendlyName
               Dim Default_ As Boolean = String.Equals(Device_.ID, DefaultSpeakers_, StringComparison.OrdinalIgnoreCase)
               ' The "loopback:" and "capture:" prefixes keep the two kinds apart in Id even if
               ' a device id repeated.
               Dim Input_ As New AudioInput("loopback:" & Device_.ID, "What you hear: " & What_, True, Default_, Device_.ID)
               If Default_ Then Listen_.Insert(0, Input_) Else Listen_.Add(Input_)
               Device_.Dispose()
            Next Device_
            ' Only speaker devices can be default, since microphones are always made with
            ' IsDefault False.
            Result_.AddRange(Listen_)

            ' The microphones.
            For Each Device_ As MMDevice In Enumerator_.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
               Result_.Add(New AudioInput("capture:" & Device_.ID, Device_.FriendlyName, False, False, Device_.ID))
               Device_.Dispose()
            Next Device_
         End Using
      Catch e As Exception
      End Try

      If WithPrograms Then
         ' A failure while listing devices keeps whatever was found so far, and programs are
         ' still added.
         Result_.AddRange(MakingSound())
      End If
      ' Number each name that an earlier source has too.
      Dim Count_ As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
      For Index As Integer = 0 To Result_.Count - 1
         Dim Seen_ As Integer = 0
         Count_.TryGetValue(Result_(Index).Name, Seen_)
         Count_(Result_(Index).Name) = Seen_ + 1

         If Seen_ > 0 Then Result_(Index) = New AudioInput(Result_(Index).Id, Result_(Index).Name & " (" & (Seen_ + 1) & ")",
                                                             Result_(Index).IsLoopback, Result_(Index).IsDefault, Result_(Index).DeviceId, Result_(Index).ProgramFile)
      Next Index
      Return Result_
   End Function

   ' <summary>The source with the identity Id, or Nothing when it is gone.</summary>
   Public Shared Function Find(Id As String) As AudioInput
      If String.IsNullOrEmpty(Id) Then Return Nothing
      ' This lists programs too, which may refresh the cached list.
      Return All().FirstOrDefault(Function(I) String.Equals(I.Id, Id, StringComparison.OrdinalIgnoreCase))
   End Function

   ' <summary>What to record from: the chosen program when it is running and programs can be recorded, else the preferred device.</summary>
   Public Shared Function Current() As AudioInput
      Dim Chosen_ As String = Chosen
      ' A chosen program is ignored when program sound is not supported.
      If Chosen_.StartsWith(ProgramPrefix, StringComparison.OrdinalIgnoreCase) AndAlso ProgramSound.Supported Then

         Dim Wanted_ As String = Chosen_.Substring(ProgramPrefix.Length)
         ' Only a running program is recorded.
         If ProgramSound.IsRunning(Wanted_) Then Return ForProgram(Wanted_)

      End If
      ' Programs are left out here, so a chosen program that is not running matches nothing and
      ' the default or first device is used instead.
      Return Preferred(All(False))
   End Function

   ' <summary>From Choices, the chosen source when it is there, else the default one, else the first; Nothing when there are none.</summary>
   Public Shared Function Preferred(Choices As IList(Of AudioInput)) As AudioInput
      If Choices Is Nothing OrElse Choices.Count = 0 Then Return Nothing

      Dim Id_ As String = AudioInput.Chosen
      Dim Open_ As AudioInput = Choices.FirstOrDefault(Function(I) String.Equals(I.Id, Id_, StringComparison.OrdinalIgnoreCase))
      If Open_ IsNot Nothing Then Return Open_

      Dim Default_ As AudioInput = Choices.FirstOrDefault(Function(I) I.IsDefault)
      ' The default is always a speaker device, because only those are marked default.
      Return If(Default_, Choices(0))
   End Function

   ' <summary>The Id of the source chosen to record from, empty when there is none.</summary>
   Public Shared Property Chosen As String
      Get
         Try
            Using Registry_ As New SystemRegistry("", Nothing)
               ' A missing value reads as "".
               Return If(Registry_.Value(KeyChosen), "")
            End Using
         Catch e As Exception
            Return ""
         End Try
      End Get

      Set(choice As String)
         Try
            Using Registry_ As New SystemRegistry("", Nothing)
               ' Nothing is stored as "". If the registry write fails, the choice is simply not
               ' kept.
               Registry_.Value(KeyChosen) = If(choice, "")
            End Using
         Catch e As Exception
         End Try
      End Set
   End Property

   ' <summary>Whether the source has a recording level: a microphone does, what you hear and a program do not.</summary>
   Public ReadOnly Property HasLevel As Boolean
      Get
         ' Program sources have no device id, so that check alone would also exclude them.
         Return Not IsLoopback AndAlso Not IsProgram AndAlso DeviceId <> ""
      End Get
   End Property

   ' <summary>The recording level of the device from 0 to 1, or -1 when it has none.</summary>
   Public Property RecordingLevel As Single
      Get
         If Not HasLevel Then Return -1
         Try
            Using Device_ As MMDevice = Device()
               If Device_ Is Nothing Then
                  Return -1
               Else
                  ' The scalar runs from 0 to 1.
                  Return Device_.AudioEndpointVolume.MasterVolumeLevelScalar
               End If
            End Using
         Catch e As Exception
            Return -1
         End Try
      End Get
      Set
         If Not HasLevel Then Return
         Try
            Using Device_ As MMDevice = Device()
               ' The value is clamped to 0 to 1; for example, 1.5 is set as 1.
               If Device_ IsNot Nothing Then Device_.AudioEndpointVolume.MasterVolumeLevelScalar = Math.Max(0F, Math.Min(1F, Value))
            End Using
         Catch e As Exception
         End Try
      End Set
   End Property

   ' <summary>The device of this source by its Windows id, or Nothing when it is not found.</summary>
   Friend Function Device() As MMDevice
      Try
         Using Enumerator_ As New MMDeviceEnumerator()
            ' The enumerator is disposed here. The device returned is the caller's to dispose,
            ' as RecordingLevel does with Using.
            Return Enumerator_.GetDevice(DeviceId)
         End Using
      Catch e As Exception
         ' A device that is gone or cannot be opened gives Nothing.
         Return Nothing
      End Try
   End Function

End Class
