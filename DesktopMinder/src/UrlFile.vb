Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

''' <summary>
''' A shortcut file is an ini with one section and a few named values. The Windows
''' profile functions read and write it directly.
''' <para>
''' Every value is written to the ANSI <c>InternetShortcut</c> section. When the
''' ANSI code page cannot carry a value unchanged, it is also written UTF-7 encoded
''' to the <c>InternetShortcut.W</c> twin. When the value can be carried, any twin
''' left over from an earlier write is removed. The reader prefers the twin and
''' falls back to the ANSI section.
''' </para>
''' </summary>
Public NotInheritable Class UrlFile

    Public Const Section As String = "InternetShortcut"

    Private Const Wide As String = "InternetShortcut.W"
    Private Const SharingViolation As Integer = 32
    Private Const LockViolation As Integer = 33   ' ERROR_LOCK_VIOLATION
    Private Const AnsiPage As UInteger = 0
    Private Const NoBestFit As UInteger = &H400

    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", CharSet:=CharSet.Unicode)>
    Private Shared Function GetPrivateProfileString(
        ByVal SectionName As String, ByVal Key As String, ByVal Fallback As String,
        ByVal Said As StringBuilder, ByVal Size As Integer,
        ByVal FileName As String) As Integer
    End Function

    Private Declare Unicode Function WriteProfile Lib "kernel32.dll" Alias "WritePrivateProfileStringW" (
        ByVal SectionName As String, ByVal Key As String, ByVal Value As String,
        ByVal FileName As String) As Boolean

    <DllImport("kernel32.dll", EntryPoint:="WideCharToMultiByte")>
    Private Shared Function WideCharToMultiByte(
        ByVal CodePage As UInteger, ByVal Flags As UInteger,
        <MarshalAs(UnmanagedType.LPWStr)> ByVal Text As String, ByVal TextLength As Integer,
        ByVal Bytes As IntPtr, ByVal BytesLength As Integer,
        ByVal DefaultChar As IntPtr, ByRef UsedDefault As Integer) As Integer
    End Function

    Private Sub New()
    End Sub

    ' The profile writer gives up at once when another process holds the file.
    ' A sharing or lock violation is usually brief, so try again a moment later.
    Private Shared Function WritePrivateProfileString(ByVal SectionName As String, ByVal Key As String,
                                               ByVal Value As String, ByVal FileName As String) As Boolean
        ' At most 20 tries 25 ms apart, so a held file is waited on for about half a second before
        ' giving up.
        For Attempt As Integer = 1 To 20
            ' Where kernel32's profile functions are not there, FenreVel's IniFile writes the file.
            Dim Wrote As Boolean? = FenreVel.Tried(Function() CType(WriteProfile(SectionName, Key, Value, FileName), Boolean?), Nothing)
            If Not Wrote.HasValue Then Return WrittenAsIni(SectionName, Key, Value, FileName)
            If Wrote.Value Then Return True
            ' This only works because a VB Declare sets SetLastError; moving WriteProfile to
            ' DllImport without it would end the retries at once.
            Dim Refusal = Marshal.GetLastWin32Error()
            If Refusal <> SharingViolation AndAlso Refusal <> LockViolation Then Return False
            Thread.Sleep(25)
        Next
        Return False
    End Function

    ' The profile writer's work done through FenreVel's IniFile: no key takes the section away,
    ' no value the key.
    Private Shared Function WrittenAsIni(ByVal SectionName As String, ByVal Key As String,
                                         ByVal Value As String, ByVal FileName As String) As Boolean
        Dim Ini As New FenreVel.IniFile(FileName)
        If Ini.ReadFailed Then Return False
        If Key Is Nothing Then
            Ini.RemoveSection(SectionName)
        ElseIf Value Is Nothing Then
            Ini.Remove(SectionName, Key)
        Else
            Ini(SectionName, Key) = Value
        End If
        Return Ini.Save(False)
    End Function

    ' The wide twin, mapped back. Its text is in UTF-7, with a plus sign starting
    ' an escape run; .NET ships both directions.
    Public Shared Function Value(ByVal FullPath As String, ByVal Key As String) As String

        Dim Carried As String = Raw(FullPath, Wide, Key)
        If Carried <> "" Then
            Dim Back As String = FromUtf7(Carried)
            ' A twin that decodes to nothing falls through to the ANSI value instead of hiding it.
            If Back <> "" Then Return Back
        End If

        Return Raw(FullPath, Section, Key)
    End Function

    ' One value of one section; empty when the file or the value is missing.
    Private Shared Function Raw(ByVal FullPath As String, ByVal SectionName As String, ByVal Key As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) OrElse Not IO.File.Exists(FullPath) Then Return ""
            Dim Said As New StringBuilder(4096)
            If FenreVel.Tried(Function() GetPrivateProfileString(SectionName, Key, "", Said, Said.Capacity, FullPath), -1) < 0 Then Return New FenreVel.IniFile(FullPath).Value(SectionName, Key).Trim
            ' Values longer than the 4096-character buffer come back cut short, and outer spaces
            ' are dropped.
            Return Said.ToString.Trim
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' Nothing deletes the value from both sections.
    Public Shared Function SetValue(ByVal FullPath As String, ByVal Key As String, ByVal Value As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return False

            If Value Is Nothing Then
                If Not WritePrivateProfileString(Section, Key, Nothing, FullPath) Then Return False
                ' The twin is only deleted when one is present, so a missing twin is never a
                ' failure.
                Return Raw(FullPath, Wide, Key) = "" OrElse WritePrivateProfileString(Wide, Key, Nothing, FullPath)
            End If

            ' The ANSI section is always written, even when lossy, because the reader falls back
            ' to it.
            If Not WritePrivateProfileString(Section, Key, Value, FullPath) Then Return False
            If Carried(Value) Then
                ' The ANSI value carries it; a stale twin would be read first, so it goes.
                Return Raw(FullPath, Wide, Key) = "" OrElse WritePrivateProfileString(Wide, Key, Nothing, FullPath)
            End If
            Return WritePrivateProfileString(Wide, Key, ToUtf7(Value), FullPath)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' The IconFile and IconIndex pair. The file part has its quotes stripped and
    ' its environment variables expanded; if expanding fails, it comes back as written.
    Public Shared Function IconOf(ByVal FullPath As String, ByRef Index As Integer) As String
        Index = 0
        Dim Spec As String = Value(FullPath, "IconFile")
        If Spec = "" Then Return ""
        ' An unreadable IconIndex leaves Index at 0.
        Integer.TryParse(Value(FullPath, "IconIndex"), Index)
        Try
            Return Environment.ExpandEnvironmentVariables(Spec.Trim().Trim(""""c)).Trim()
        Catch ex As Exception
            Return Spec
        End Try
    End Function

    Private Shared Function Carried(ByVal Text As String) As Boolean
        Try
            If String.IsNullOrEmpty(Text) Then Return True

            Dim Refused As Integer = 0
            ' With no output buffer this only measures; Refused turns nonzero when a character
            ' would need the default character. NoBestFit makes look-alike substitutions count as
            ' refused too, so those values also get a twin.
            WideCharToMultiByte(AnsiPage, NoBestFit, Text, Text.Length, IntPtr.Zero, 0, IntPtr.Zero, Refused)
            Return Refused = 0
        Catch ex As Exception
            ' A failed check counts as not carried, so the twin is written.
            Return False
        End Try
    End Function

    Private Shared Function ToUtf7(ByVal Text As String) As String
        ' UTF-7 output is pure ASCII, so the ASCII round trip loses nothing; Ω becomes a run
        ' starting "+A6k".
        Return System.Text.Encoding.ASCII.GetString(New System.Text.UTF7Encoding().GetBytes(Text))
    End Function

    Private Shared Function FromUtf7(ByVal Text As String) As String
        Try
            Return New System.Text.UTF7Encoding().GetString(System.Text.Encoding.ASCII.GetBytes(Text))
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
