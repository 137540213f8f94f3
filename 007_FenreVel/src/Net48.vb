Option Strict On

Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices

''' <summary>
''' The few calls of newer .NET that the code makes, done the .NET Framework 4.8 way.
''' </summary>
Public Module Net48

    ''' <summary>Milliseconds on a steady clock, for measuring spans as Environment.TickCount64
    ''' does on newer .NET.</summary>
    Public ReadOnly Property TickCount64 As Long
        Get
            Return Stopwatch.GetTimestamp() * 1000L \ Stopwatch.Frequency
        End Get
    End Property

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
    ''' File.Move(From, Onto, Overwrite) of newer .NET: with Overwrite, a file already at Onto is
    ''' replaced.
    ''' </summary>
    Public Sub FileMove(From As String, Onto As String, Overwrite As Boolean)
        If Overwrite AndAlso IO.File.Exists(Onto) Then IO.File.Delete(Onto)
        IO.File.Move(From, Onto)
    End Sub

    ''' <summary>
    ''' One argument as a command line carries it: as it is when it holds no space or quote,
    ''' else in quotes, with its quotes and the backslashes before them escaped.
    ''' </summary>
    Public Function Quoted(Argument As String) As String
        If Argument <> "" AndAlso Argument.IndexOfAny({" "c, ControlChars.Tab, """"c}) < 0 Then Return Argument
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

End Module
