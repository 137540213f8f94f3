Imports System.IO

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

    ''' <summary>File.Move(Source, Target, Overwrite).</summary>
    Public Sub MoveFile(Source As String, Target As String, Overwrite As Boolean)
        If Overwrite AndAlso File.Exists(Target) Then File.Delete(Target)
        File.Move(Source, Target)
    End Sub

End Module
