Imports System.Runtime.InteropServices
Imports NAudio.Midi

''' <summary>
''' The notes and controls the synthesizer plays, through whichever engine started, and its
''' stopping.
''' </summary>
Partial Public NotInheritable Class MidiSynth

    ''' <summary>
    ''' Starts a note
    ''' </summary>
    ''' <param name="Channel">Channel from 1 through 16</param>
    ''' <param name="Pitch">Zero through 127</param>
    ''' <param name="Velocity">Zero through 127</param>
    Public Sub NoteOn(Channel As Integer, Pitch As Integer, Velocity As Integer)
        If Channel < 1 OrElse Channel > 16 OrElse Disposed Then Return
        Pitch = Math.Max(0, Math.Min(127, Pitch))
        Velocity = Math.Max(0, Math.Min(127, Velocity))
        Try
            Select Case Engine_
                Case Engines.FluidSynth
                    ' FluidSynth channels count from zero, so channel 1 is 0.
                    If Synth <> IntPtr.Zero Then Fluid.NoteOn(Synth, Channel - 1, Pitch, Velocity)
                Case Engines.Windows
                    If Port IsNot Nothing Then Port.Send(MidiMessage.StartNote(Pitch, Velocity, Channel).RawData)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lets a note go
    ''' </summary>
    ''' <param name="Channel">Channel from 1 through 16</param>
    ''' <param name="Pitch">Zero through 127</param>
    Public Sub NoteOff(Channel As Integer, Pitch As Integer)
        If Channel < 1 OrElse Channel > 16 OrElse Disposed Then Return
        Pitch = Math.Max(0, Math.Min(127, Pitch))
        Try
            Select Case Engine_
                Case Engines.FluidSynth
                    If Synth <> IntPtr.Zero Then Fluid.NoteOff(Synth, Channel - 1, Pitch)
                Case Engines.Windows
                    If Port IsNot Nothing Then Port.Send(MidiMessage.StopNote(Pitch, 0, Channel).RawData)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets a controller of a channel, such as 7 the volume or 64 the sustain pedal
    ''' </summary>
    ''' <param name="Channel">Channel from 1 through 16</param>
    ''' <param name="Controller">Zero through 127</param>
    ''' <param name="Value">Zero through 127</param>
    Public Sub ControlChange(Channel As Integer, Controller As Integer, Value As Integer)
        If Channel < 1 OrElse Channel > 16 OrElse Disposed Then Return
        Controller = Math.Max(0, Math.Min(127, Controller))
        Value = Math.Max(0, Math.Min(127, Value))
        Try
            Select Case Engine_
                Case Engines.FluidSynth
                    If Synth <> IntPtr.Zero Then Fluid.Cc(Synth, Channel - 1, Controller, Value)
                Case Engines.Windows
                    If Port IsNot Nothing Then Port.Send(MidiMessage.ChangeControl(Controller, Value, Channel).RawData)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lets every note go on every channel, the auditioned one too
    ''' </summary>
    Public Sub AllNotesOff()
        If Disposed Then Return
        SyncLock Gate
            Sounding_ = (0, -1)
        End SyncLock
        For Channel = 1 To 16
            Try
                Select Case Engine_
                    Case Engines.FluidSynth
                        If Synth <> IntPtr.Zero Then Fluid.AllNotesOff(Synth, Channel - 1)
                    Case Engines.Windows
                        ' Controller 123 is All Notes Off.
                        If Port IsNot Nothing Then Port.Send(MidiMessage.ChangeControl(123, 0, Channel).RawData)
                End Select
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Closes the sound device and deletes FluidSynth's synthesizer and settings, if made
    ''' </summary>
    Private Sub StopFluid()
        ' The device is stopped before the gate is taken, because its thread takes the gate to
        ' render.
        Try
            If Output IsNot Nothing Then Output.Stop() : Output.Dispose()
        Catch ex As Exception
        End Try
        Output = Nothing
        SyncLock Gate
            Try
                If Synth <> IntPtr.Zero Then Fluid.DeleteSynth(Synth)
                If Settings <> IntPtr.Zero Then Fluid.DeleteSettings(Settings)
            Catch ex As Exception
            End Try
            Synth = IntPtr.Zero
            Settings = IntPtr.Zero
            FontIds.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The library loading of newer .NET, done the .NET Framework way with the Windows loader
    ''' </summary>
    Private NotInheritable Class NativeLibrary
        <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function LoadLibrary(FileName As String) As IntPtr
        End Function

        <DllImport("kernel32.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
        Private Shared Function GetProcAddress(Handle As IntPtr, Name As String) As IntPtr
        End Function

        Public Shared Function Load(LibraryFile As String) As IntPtr
            Dim Handle = LoadLibrary(LibraryFile)
            If Handle = IntPtr.Zero Then Throw New DllNotFoundException(LibraryFile & " could not be loaded.")
            Return Handle
        End Function

        Public Shared Function GetExport(Handle As IntPtr, Name As String) As IntPtr
            Dim Found = GetProcAddress(Handle, Name)
            If Found = IntPtr.Zero Then Throw New EntryPointNotFoundException(Name & " is not exported.")
            Return Found
        End Function
    End Class

End Class
