Imports System.IO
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

    ''' <summary>SHA256.HashData(Bytes).</summary>
    Public Function Sha256Data(Bytes As Byte()) As Byte()
        Using Hasher As SHA256 = SHA256.Create()
            Return Hasher.ComputeHash(Bytes)
        End Using
    End Function

End Module
