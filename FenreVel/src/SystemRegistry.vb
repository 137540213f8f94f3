Imports Microsoft.Win32

''' <summary>
''' The program's own key in the registry, for the small things it remembers between runs:
''' Software\Norbenia\Desktop Minder under the current user, or a key beneath it. Open one for a
''' few reads and writes and dispose it. A value that is not there reads as "" (or the default
''' given), and a value set to Nothing is removed.
''' </summary>
Public NotInheritable Class SystemRegistry
    Implements IDisposable

    ''' <summary>Where every program's key lies under the hive.</summary>
    Public Shared Property Root As String = "Software\Norbenia\Desktop Minder"

    Private Key As RegistryKey

    ' Each key is opened once and kept open: under Mono, closing one handle on a key spoils every
    ' other handle on it that is still open.
    Private Shared ReadOnly Held As New Dictionary(Of String, RegistryKey)(StringComparer.OrdinalIgnoreCase)

    ''' <param name="SubKey">A key beneath the program's own, or "" for the program's own.</param>
    ''' <param name="Hive">The hive, the current user's when Nothing.</param>
    Public Sub New(Optional SubKey As String = "", Optional Hive As RegistryKey = Nothing)
        Dim Named As String = If(String.IsNullOrEmpty(SubKey), Root, Root & "\" & SubKey)
        Dim Under As RegistryKey = If(Hive, Registry.CurrentUser)
        SyncLock Held
            If Not Held.TryGetValue(Under.Name & "\" & Named, Key) Then
                Key = Under.CreateSubKey(Named)
                Held(Under.Name & "\" & Named) = Key
            End If
        End SyncLock
    End Sub

    ''' <summary>The text of a value, "" when it is not there.</summary>
    Default Public Property Value(Name As String) As String
        Get
            Dim Found As Object = Key.GetValue(Name)
            Return If(Found Is Nothing, "", Convert.ToString(Found, Globalization.CultureInfo.InvariantCulture))
        End Get
        Set(Said As String)
            If Said Is Nothing Then DeleteValue(Name) Else Key.SetValue(Name, Said)
        End Set
    End Property

    ''' <summary>A whole number kept under Name, or Fallback when there is none or it is not one.</summary>
    Public Function IntValue(Name As String, Optional Fallback As Integer = 0) As Integer
        Dim Read As Integer
        Return If(Integer.TryParse(Value(Name), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, Read), Read, Fallback)
    End Function

    ''' <summary>A yes or no kept under Name, or Fallback when there is none.</summary>
    Public Function BoolValue(Name As String, Optional Fallback As Boolean = False) As Boolean
        Dim Said As String = Value(Name)
        Dim Read As Boolean
        If Boolean.TryParse(Said, Read) Then Return Read
        Dim Number As Integer
        If Integer.TryParse(Said, Number) Then Return Number <> 0
        Return Fallback
    End Function

    ''' <summary>Keeps a value; numbers and yes or no are kept as invariant text, so the
    ''' readers above read them back the same on any machine.</summary>
    Public Sub SetValue(Name As String, Said As Object)
        If Said Is Nothing Then
            DeleteValue(Name)
        Else
            Key.SetValue(Name, Convert.ToString(Said, Globalization.CultureInfo.InvariantCulture))
        End If
    End Sub

    ''' <summary>Removes a value; one that is not there is no fault.</summary>
    Public Sub DeleteValue(Name As String)
        Key.DeleteValue(Name, False)
    End Sub

    ''' <summary>The key itself stays open for the next to use it.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Key = Nothing
    End Sub

End Class
