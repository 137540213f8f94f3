''' <summary>
''' Records the sound of one single program, and of the programs it starts, through the
''' Windows process loopback, instead of everything the machine plays.
''' </summary>
Friend NotInheritable Partial Class ProcessLoopbackCapture
  Implements NAudio.Wave.IWaveIn

  ''' <summary>The virtual device that gives the loopback of one process.</summary>
  Private Const VirtualDevice As String = "VAD\Process_Loopback"

  ''' <summary>Which loopback is wanted: the program and the children it starts.</summary>
  Private Const ProcessLoopbackType As Integer = 1
  Private Const IncludeTree As Integer = 0

  ''' <summary>What kind of parameter this is: a block of bytes.</summary>
  Private Const VariantBlob As Short = 65

  <System.Runtime.InteropServices.ComImport>
  <System.Runtime.InteropServices.Guid("72A22D78-CDE4-431D-B8CC-843A71199B6D")>
  <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
  Friend Interface IActivateAudioInterfaceAsyncOperation
    Sub GetActivateResult(<System.Runtime.InteropServices.Out> ByRef Result As Integer,
        <System.Runtime.InteropServices.Out>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)> ByRef Activated As Object)
  End Interface

  <System.Runtime.InteropServices.ComImport>
  <System.Runtime.InteropServices.Guid("41D949AB-9862-444A-80F6-C261334DA5EB")>
  <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
  Friend Interface IActivateAudioInterfaceCompletionHandler
    Sub ActivateCompleted(
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Operation As IActivateAudioInterfaceAsyncOperation)
  End Interface

  ''' <summary>
  ''' Catches the answer of the activation and signals that it has come.
  ''' </summary>
  <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
  Friend NotInheritable Class Answer
    Implements IActivateAudioInterfaceCompletionHandler, IAgileObject

    Friend ReadOnly Done As System.Threading.ManualResetEventSlim

    Public Sub New()
      Done = New System.Threading.ManualResetEventSlim(False)
    End Sub

    Public Sub ActivateCompleted(Operation As IActivateAudioInterfaceAsyncOperation) Implements IActivateAudioInterfaceCompletionHandler.ActivateCompleted
      Done.Set()
    End Sub
  End Class

  ''' <summary>Ask for that program's sound. The answer comes later, through the
  ''' completion handler.</summary>
  <System.Runtime.InteropServices.DllImport("Mmdevapi.dll", ExactSpelling:=True, PreserveSig:=False)>
  Private Shared Sub ActivateAudioInterfaceAsync(
      <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> DeviceInterfacePath As String,
      ByRef Riid As System.Guid,
      ActivationParameters As System.IntPtr,
      <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Completion As IActivateAudioInterfaceCompletionHandler,
      <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> ByRef Operation As IActivateAudioInterfaceAsyncOperation)
  End Sub

  ''' <summary>The program's own sound.</summary>
  Private Client As NAudio.CoreAudioApi.AudioClient = Nothing
  Private Reader As NAudio.CoreAudioApi.AudioCaptureClient = Nothing
  Private Format As NAudio.Wave.WaveFormat = Nothing

  ''' <summary>The alarm: it goes when the program's sound arrives.</summary>
  Private ReadOnly Wake As System.Threading.AutoResetEvent = New System.Threading.AutoResetEvent(False)
  Private Thread_ As System.Threading.Thread = Nothing
  Private Halting As Boolean = False
  Private Disposed As Boolean = False

  ''' <summary>Three numbers that only grow: how many pieces of sound came, and of
  ''' those how many were silent and how many broken.</summary>
  Private PacketCount As Long = 0
  Private SilentCount As Long = 0
  Private BrokenCount As Long = 0

  Public ReadOnly Property Packets As Long
    Get
      Return System.Threading.Volatile.Read(PacketCount)
    End Get
  End Property

  Public ReadOnly Property SilentPackets As Long
    Get
      Return System.Threading.Volatile.Read(SilentCount)
    End Get
  End Property

  Public ReadOnly Property BrokenPackets As Long
    Get
      Return System.Threading.Volatile.Read(BrokenCount)
    End Get
  End Property

  ''' <summary>A piece of the program's sound has arrived.</summary>
  Public Event DataAvailable As System.EventHandler(Of NAudio.Wave.WaveInEventArgs) Implements NAudio.Wave.IWaveIn.DataAvailable

  Public Event RecordingStopped As System.EventHandler(Of NAudio.Wave.StoppedEventArgs) Implements NAudio.Wave.IWaveIn.RecordingStopped

  ''' <summary>The shape of the sound is agreed only when asking, so it cannot be
  ''' chosen beforehand.</summary>
  Public Property WaveFormat As NAudio.Wave.WaveFormat Implements NAudio.Wave.IWaveIn.WaveFormat
    Get
      Return Format
    End Get
    Set(value As NAudio.Wave.WaveFormat)
    End Set
  End Property

  ''' <param name="ProcessId">The program's process ID.</param>
  Public Sub New(ProcessId As Integer)
    If Not ProgramSound.Supported Then
      Throw New System.InvalidOperationException("This version of Windows cannot record one program's sound by itself.")
    End If

    Dim Woe As System.Exception = Nothing

    ' The asking, the waiting and the setting up all happen on a thread of its own in
    ' the multithreaded apartment.
    Dim Starter As New System.Threading.Thread(
      Sub()
        Try
          Prepare(ProcessId)
        Catch Trouble As System.Exception
          Woe = Trouble
        End Try
      End Sub)
    Starter.SetApartmentState(System.Threading.ApartmentState.MTA)
    Starter.IsBackground = True
    Starter.Start()

    ' Wait for the answer, but never without end.
    If Not Starter.Join(10000) Then Throw New System.InvalidOperationException("Windows did not answer when asked for that program's sound.")

    ' A failed start must never go on to start anything.
    If Woe IsNot Nothing Then
      Release()
      If TypeOf Woe Is System.InvalidOperationException Then Throw Woe
      Throw New System.InvalidOperationException("Windows would not give that program's sound: " & Woe.Message, Woe)
    End If
  End Sub

  ''' <summary>Ask for the program's sound and be ready to capture it.</summary>
  Private Sub Prepare(ProcessId As Integer)
    Dim Parameters As System.IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(12)
    Dim PropVariant As System.IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(24)

    Try
      ' The parameters: which loop and which program.
      System.Runtime.InteropServices.Marshal.WriteInt32(Parameters, 0, ProcessLoopbackType)
      System.Runtime.InteropServices.Marshal.WriteInt32(Parameters, 4, ProcessId)
      System.Runtime.InteropServices.Marshal.WriteInt32(Parameters, 8, IncludeTree)

      ' The single wrapper: the type, the blob length, the blob.
      For i As Integer = 0 To 23 Step 8
        System.Runtime.InteropServices.Marshal.WriteInt64(PropVariant, i, 0L)
      Next
      System.Runtime.InteropServices.Marshal.WriteInt16(PropVariant, 0, VariantBlob)
      System.Runtime.InteropServices.Marshal.WriteInt32(PropVariant, 8, 12)
      System.Runtime.InteropServices.Marshal.WriteIntPtr(PropVariant, 8 + System.IntPtr.Size, Parameters)

      Dim Sink As New Answer()
      Dim NoPlace As IActivateAudioInterfaceAsyncOperation = Nothing

      Dim Wanted As System.Guid = GetType(NAudio.CoreAudioApi.Interfaces.IAudioClient).GUID
      ActivateAudioInterfaceAsync(VirtualDevice, Wanted, PropVariant, Sink, NoPlace)

      If Not Sink.Done.Wait(8000) Then
        Throw New System.InvalidOperationException("Windows did not answer when asked for that program's sound.")
      End If

      Dim Code As Integer = 0
      Dim Activated As Object = Nothing
      NoPlace.GetActivateResult(Code, Activated)

      If Code < 0 OrElse Activated Is Nothing Then
        Throw New System.InvalidOperationException("Windows would not give that program's sound (error 0x" & Code.ToString("X8") & "). It may have been closed.")
      End If

      Client = New NAudio.CoreAudioApi.AudioClient(DirectCast(Activated, NAudio.CoreAudioApi.Interfaces.IAudioClient))
    Finally
      System.Runtime.InteropServices.Marshal.FreeHGlobal(PropVariant)
      System.Runtime.InteropServices.Marshal.FreeHGlobal(Parameters)
    End Try

    ' Loopback, woken by an event, converting the sound's shape where it has to.
    Dim Mode As NAudio.CoreAudioApi.AudioClientStreamFlags =
      NAudio.CoreAudioApi.AudioClientStreamFlags.Loopback Or
      NAudio.CoreAudioApi.AudioClientStreamFlags.EventCallback Or
      NAudio.CoreAudioApi.AudioClientStreamFlags.AutoConvertPcm Or
      NAudio.CoreAudioApi.AudioClientStreamFlags.SrcDefaultQuality

    ' A program's sound has no fixed shape, so one of two very common ones is agreed:
    ' 32-bit float first, 16-bit second.
    Dim Shapes As NAudio.Wave.WaveFormat() = {
      NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(48000, 2),
      New NAudio.Wave.WaveFormat(44100, 16, 2)}

    Dim Why As System.Exception = Nothing
    For Each Shape As NAudio.Wave.WaveFormat In Shapes
      Try
        Client.Initialize(NAudio.CoreAudioApi.AudioClientShareMode.Shared, Mode, 0, 0, Shape, System.Guid.Empty)
        Format = Shape
      Catch Trouble As System.Exception
        Why = Trouble
        Continue For
      End Try
      Exit For
    Next
    If Format Is Nothing Then Throw New System.InvalidOperationException("Windows would not start recording that program's sound: " & If(Why Is Nothing, "no format suited", Why.Message))

    ' The capture wakes through the alarm whenever the program has more sound.
    Client.SetEventHandle(Wake.SafeWaitHandle.DangerousGetHandle())
    Reader = Client.AudioCaptureClient
  End Sub

  Public Sub StartRecording() Implements NAudio.Wave.IWaveIn.StartRecording
    If Thread_ IsNot Nothing Then Throw New System.InvalidOperationException("Already recording.")
    Halting = False
    Thread_ = New System.Threading.Thread(AddressOf Listen)
    Thread_.IsBackground = True
    Thread_.Name = "Program sound"
    Thread_.SetApartmentState(System.Threading.ApartmentState.MTA)
    Thread_.Start()
  End Sub

  Public Sub StopRecording() Implements NAudio.Wave.IWaveIn.StopRecording
    Halting = True
    Try
      Wake.Set()
    Catch
    End Try
  End Sub

  ''' <summary>Listen to the program's sound. Runs on its own thread.</summary>
  Private Sub Listen()
    Dim Why As System.Exception = Nothing

    Try
      FenreVel.SoundPriority.ThisThread()

      Dim Piece As Integer = Format.BlockAlign
      Dim Fed(Piece * 4800 - 1) As Byte

      Client.Start()

      While Not Halting
        ' Wait for the alarm, at most 50 milliseconds, so that Halting is seen soon.
        Wake.WaitOne(50)

        Dim PacketSize As Integer = Reader.GetNextPacketSize()
        While PacketSize > 0 AndAlso Not Halting
          Dim Count As Integer = 0
          Dim errorFlags As NAudio.CoreAudioApi.AudioClientBufferFlags = 0
          Dim Where As System.IntPtr = Reader.GetBuffer(Count, errorFlags)

          Dim Size As Integer = Count * Piece
          System.Threading.Interlocked.Increment(PacketCount)
          If (errorFlags And NAudio.CoreAudioApi.AudioClientBufferFlags.DataDiscontinuity) <> 0 Then System.Threading.Interlocked.Increment(BrokenCount)
          If Size > Fed.Length Then ReDim Fed(Size - 1)

          If (errorFlags And NAudio.CoreAudioApi.AudioClientBufferFlags.Silent) <> 0 Then
            ' The program reports silence: empty the piece instead of passing on noise
            ' it left behind.
            System.Threading.Interlocked.Increment(SilentCount)
            Array.Clear(Fed, 0, Size)
          Else
            System.Runtime.InteropServices.Marshal.Copy(Where, Fed, 0, Size)
          End If
          Reader.ReleaseBuffer(Count)

          If Size > 0 Then RaiseEvent DataAvailable(Me, New NAudio.Wave.WaveInEventArgs(Fed, Size))

          PacketSize = Reader.GetNextPacketSize()
        End While
      End While

      Client.Stop()
    Catch Trouble As System.Exception
      Why = Trouble
    End Try

    Thread_ = Nothing

    Try
      RaiseEvent RecordingStopped(Me, New NAudio.Wave.StoppedEventArgs(Why))
    Catch
    End Try
  End Sub

  Private Sub Release()
    Try
      Client?.Dispose()
    Catch
    End Try
    Client = Nothing
    Reader = Nothing
  End Sub

  Public Sub Dispose() Implements System.IDisposable.Dispose
    If Disposed Then Exit Sub
    Disposed = True
    Halting = True
    Try
      Wake.Set()
      ' Read once, as the listening thread clears Thread_ when it ends.
      Dim Running As System.Threading.Thread = Thread_
      If Running IsNot Nothing AndAlso Not ReferenceEquals(Running, System.Threading.Thread.CurrentThread) Then
        Running.Join(3000)
      End If
    Catch
    End Try
    Release()
    Wake.Dispose()
  End Sub
End Class
