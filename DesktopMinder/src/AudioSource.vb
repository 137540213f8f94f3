''' <summary>
'''   One source of sound, as a project keeps it: its id and name, its length in
'''   frames, its rate and its channels.
''' </summary>
Public NotInheritable Class AudioSource

  ''' <summary>The one-off name the clips use to point at this sound.</summary>
  Public ReadOnly Property Id As String
  ''' <summary>The name shown for the sound.</summary>
  Public ReadOnly Property Name As String
  ''' <summary>How long the sound is, in frames.</summary>
  Public ReadOnly Property Frames As Long
  ''' <summary>The sound's frames per second.</summary>
  Public ReadOnly Property Rate As Integer
  ''' <summary>How many channels the sound has: one or two.</summary>
  Public ReadOnly Property Channels As Integer

  Public Sub New(NewId As String, NewName As String, NewFrames As Long, NewRate As Integer, NewChannels As Integer)
    _Id = NewId
    _Name = NewName
    ' A negative length becomes 0.
    _Frames = Math.Max(0, NewFrames)
    ' A rate of 0 or less becomes 1.
    _Rate = Math.Max(1, NewRate)
    ' Any count above 2 becomes 2, and 0 or less becomes 1. For example, 6 becomes 2.
    _Channels = If(NewChannels <= 1, 1, 2)
  End Sub

  Public Function WithName(NewName As String) As AudioSource
    ' The copy goes through the constructor, so the same limits hold.
    Return New AudioSource(Id, NewName, Frames, Rate, Channels)
  End Function

  Public Function WithFrames(NewFrames As Long) As AudioSource
    Return New AudioSource(Id, Name, NewFrames, Rate, Channels)
  End Function

End Class
