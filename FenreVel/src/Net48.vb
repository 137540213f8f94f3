Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

''' <summary>
''' The calls of a newer .NET that .NET Framework 4.8 (and Mono) lack, done the net48 way, for the
''' code of every part that was written against them.
''' </summary>
Public Module Net48

    ''' <summary>Environment.TickCount64: milliseconds on a steady clock, for measuring spans.</summary>
    Public ReadOnly Property TickCount64 As Long
        Get
            Return Stopwatch.GetTimestamp() * 1000L \ Stopwatch.Frequency
        End Get
    End Property

    ''' <summary>Encoding.Latin1: each byte one character, and back.</summary>
    Public ReadOnly Property Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

    ''' <summary>Control.DeviceDpi of .NET Framework 4.7, which Mono's Windows Forms lacks: the dots per
    ''' inch the control is drawn at.</summary>
    Public Function DeviceDpi(Of_ As Control) As Integer
        Using Drawn As Graphics = MeasuredOn(Of_)
            Return CInt(Drawn.DpiX)
        End Using
    End Function

    ''' <summary>What a control is measured on: its own window once it is made, else the screen. A
    ''' window made here for a hidden control is never shown under Mono once the control is (and
    ''' can fail with BadMatch).</summary>
    Public Function MeasuredOn(Of_ As Control) As Graphics
        Return If(Of_.IsHandleCreated, Of_.CreateGraphics(), Graphics.FromHwnd(IntPtr.Zero))
    End Function

    ''' <summary>Convert.ToHexString: the bytes as upper-case hex digits.</summary>
    Public Function ToHexString(Bytes As Byte()) As String
        Return BitConverter.ToString(Bytes).Replace("-", "")
    End Function

    ''' <summary>Path.GetRelativePath: the path of Target as seen from the folder RelativeTo; Target itself when they share no root.</summary>
    Public Function GetRelativePath(RelativeTo As String, Target As String) As String
        Dim Separators As Char() = {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}
        Dim Base As String() = Path.GetFullPath(RelativeTo).Split(Separators, StringSplitOptions.RemoveEmptyEntries)
        Dim Full As String() = Path.GetFullPath(Target).Split(Separators, StringSplitOptions.RemoveEmptyEntries)
        Dim Same As Integer = 0
        While Same < Base.Length AndAlso Same < Full.Length AndAlso String.Equals(Base(Same), Full(Same), StringComparison.OrdinalIgnoreCase)
            Same += 1
        End While
        ' Two paths on different drives share nothing a relative path could climb to.
        If Same = 0 AndAlso Path.IsPathRooted(Target) AndAlso Path.GetPathRoot(Target) <> Path.DirectorySeparatorChar.ToString() Then Return Path.GetFullPath(Target)
        Dim Steps As IEnumerable(Of String) = Enumerable.Repeat("..", Base.Length - Same).Concat(Full.Skip(Same))
        Return If(Steps.Any(), String.Join(Path.DirectorySeparatorChar.ToString(), Steps), ".")
    End Function

    ''' <summary>File.Move(Source, Target, Overwrite).</summary>
    Public Sub MoveFile(Source As String, Target As String, Overwrite As Boolean)
        If Overwrite AndAlso File.Exists(Target) Then File.Delete(Target)
        File.Move(Source, Target)
    End Sub

    ''' <summary>Path.TrimEndingDirectorySeparator: the path without its trailing separator, a root kept whole.</summary>
    Public Function TrimEndingDirectorySeparator(Folder As String) As String
        If String.IsNullOrEmpty(Folder) OrElse Folder.Length <= If(Path.GetPathRoot(Folder), "").Length Then Return Folder
        Return Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
    End Function

    ''' <summary>RandomNumberGenerator.GetBytes(Count).</summary>
    Public Function RandomBytes(Count As Integer) As Byte()
        Dim Bytes(Count - 1) As Byte
        Using Source As RandomNumberGenerator = RandomNumberGenerator.Create()
            Source.GetBytes(Bytes)
        End Using
        Return Bytes
    End Function

    ''' <summary>RandomNumberGenerator.GetInt32(Bound): a number from 0 to Bound - 1, without bias.</summary>
    Public Function RandomInt(Bound As Integer) As Integer
        Dim Ceiling As UInteger = CUInt(UInteger.MaxValue - (UInteger.MaxValue Mod CUInt(Bound)))
        Do
            Dim Drawn As UInteger = BitConverter.ToUInt32(RandomBytes(4), 0)
            If Drawn < Ceiling Then Return CInt(Drawn Mod CUInt(Bound))
        Loop
    End Function

    ''' <summary>SHA256.HashData(Bytes).</summary>
    Public Function Sha256Data(Bytes As Byte()) As Byte()
        Using Hasher As SHA256 = SHA256.Create()
            Return Hasher.ComputeHash(Bytes)
        End Using
    End Function

    ''' <summary>
    ''' ProcessStartInfo.ArgumentList of newer .NET: each argument added goes onto Arguments,
    ''' quoted as a command line is read back into its arguments.
    ''' </summary>
    <Extension>
    Public Function ArgumentList(Info As ProcessStartInfo) As Collection(Of String)
        Return New ArgumentsOf(Info)
    End Function

    Private NotInheritable Class ArgumentsOf : Inherits Collection(Of String)
        Private ReadOnly Info As ProcessStartInfo

        Public Sub New(NewInfo As ProcessStartInfo)
            Info = NewInfo
        End Sub

        Protected Overrides Sub InsertItem(Index As Integer, Item As String)
            MyBase.InsertItem(Index, Item)
            Info.Arguments = (Info.Arguments & " " & Quoted(If(Item, ""))).TrimStart()
        End Sub
    End Class

    ''' <summary>
    ''' Stopwatch.GetElapsedTime of newer .NET: the time since a Stopwatch.GetTimestamp.
    ''' </summary>
    Public Function GetElapsedTime(StartingTimestamp As Long) As TimeSpan
        Return TimeSpan.FromSeconds((Stopwatch.GetTimestamp() - StartingTimestamp) / Stopwatch.Frequency)
    End Function

    ''' <summary>
    ''' One argument as a command line carries it: in quotes, with its quotes and the
    ''' backslashes before them escaped (Mono reads an unquoted ' as quoting).
    ''' </summary>
    Public Function Quoted(Argument As String) As String
        Dim Said As New System.Text.StringBuilder("""")
        Dim Slashes As Integer = 0
        For Each C As Char In Argument
            If C = "\"c Then
                Slashes += 1
                Continue For
            End If
            ' Backslashes before a quote are doubled, and the quote itself escaped.
            Said.Append("\"c, If(C = """"c, Slashes * 2 + 1, Slashes))
            Said.Append(C)
            Slashes = 0
        Next
        ' Backslashes before the closing quote are doubled too.
        Said.Append("\"c, Slashes * 2)
        Return Said.Append(""""c).ToString()
    End Function

    ''' <summary>Compares objects by reference alone, as ReferenceEqualityComparer.Instance does.</summary>
    Public ReadOnly Property SameObjects As IEqualityComparer(Of Object) = New ByReference()

    Private NotInheritable Class ByReference
        Implements IEqualityComparer(Of Object)

        Public Shadows Function Equals(X As Object, Y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return X Is Y
        End Function

        Public Shadows Function GetHashCode(Item As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Item)
        End Function
    End Class

    ''' <summary>
    ''' The one command line that stands for separate arguments, as ProcessStartInfo.ArgumentList
    ''' gives them on newer .NET: each argument in double quotes, a quote in it escaped, and the
    ''' backslashes before a quote doubled, so Windows and Mono both read it back the same.
    ''' </summary>
    Public Function ArgumentLine(Arguments As IEnumerable(Of String)) As String
        Dim Line As New System.Text.StringBuilder
        For Each Argument As String In If(Arguments, Array.Empty(Of String)())
            If Line.Length > 0 Then Line.Append(" "c)
            Line.Append(""""c)
            Dim Slashes As Integer = 0
            For Each C As Char In If(Argument, "")
                If C = "\"c Then
                    Slashes += 1
                    Continue For
                End If
                ' Backslashes count only before a quote: there they are doubled and the quote escaped.
                If C = """"c Then Line.Append("\"c, Slashes * 2 + 1) Else Line.Append("\"c, Slashes)
                Slashes = 0
                Line.Append(C)
            Next
            ' The closing quote follows, so trailing backslashes are doubled too.
            Line.Append("\"c, Slashes * 2).Append(""""c)
        Next
        Return Line.ToString()
    End Function

    ''' <summary>
    ''' TextBox.PlaceholderText of newer .NET: the words an empty box shows, kept for the box and
    ''' given to it as its cue banner where Windows draws one.
    ''' </summary>
    Public Property PlaceholderText(Box As TextBox) As String
        Get
            Dim Said As StrongBox(Of String) = Nothing
            Return If(Placeholders.TryGetValue(Box, Said), Said.Value, "")
        End Get
        Set(Value As String)
            Dim Said As StrongBox(Of String) = Nothing
            If Not Placeholders.TryGetValue(Box, Said) Then
                Said = New StrongBox(Of String)("")
                Placeholders.Add(Box, Said)
                ' A banner is lost with the window, so a new window gets it again.
                AddHandler Box.HandleCreated, Sub() CueBanner(Box, Said.Value)
            End If
            Said.Value = If(Value, "")
            If Box.IsHandleCreated Then CueBanner(Box, Said.Value)
        End Set
    End Property

    Private ReadOnly Placeholders As New ConditionalWeakTable(Of TextBox, StrongBox(Of String))

    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Function SendMessage(Window As IntPtr, Message As Integer, WParam As IntPtr, Words As String) As IntPtr
    End Function

    Private Sub CueBanner(Box As TextBox, Words As String)
        Try
            ' EM_SETCUEBANNER, shown while the box is empty.
            SendMessage(Box.Handle, &H1501, New IntPtr(1), Words)
        Catch ex As Exception
            ' Without user32 (Mono) the words are kept but not drawn.
        End Try
    End Sub

    ''' <summary>
    ''' TextBox.PlaceholderText of newer .NET: a TextBox that shows its placeholder in grey while it
    ''' is empty.
    ''' </summary>
    Public Class PlaceholderTextBox : Inherits TextBox

        Private Placeholder As String = ""

        Public Property PlaceholderText As String
            Get
                Return Placeholder
            End Get
            Set(Value As String)
                Placeholder = If(Value, "")
                Invalidate()
            End Set
        End Property

        ''' <summary>The placeholder is drawn on WM_PAINT, over what the box drew of itself.</summary>
        Protected Overrides Sub WndProc(ByRef m As Message)
            MyBase.WndProc(m)
            If m.Msg <> &HF OrElse Text <> "" OrElse Placeholder = "" Then Return
            Using Canvas As Graphics = CreateGraphics()
                TextRenderer.DrawText(Canvas, Placeholder, Font, ClientRectangle, SystemColors.GrayText,
                                      TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            End Using
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

    End Class

End Module
