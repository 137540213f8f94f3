''' <summary>
''' A settings file (.dmini, desktop.ini) held open for a while: an IniFile read with GetValue,
''' changed with SetValue and DeleteValue, and written by Save. Made in a Using block; nothing is
''' held open between reads, so letting it go writes nothing.
''' </summary>
Public Class Settings
    Inherits IniFile
    Implements IDisposable

    Public Sub New(FullPath As String)
        MyBase.New(FullPath)
    End Sub

    Public Function GetValue(Section As String, Key As String, Otherwise As String) As String
        Return ValueOr(Section, Key, Otherwise)
    End Function

    Public Sub SetValue(Section As String, Key As String, Said As String)
        Value(Section, Key) = Said
    End Sub

    Public Sub DeleteValue(Section As String, Key As String)
        Remove(Section, Key)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
