Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The passwords the library signs in with, each kept under the name of what it is for (its
''' purpose), in a file of its own in the local application data, shut with the Windows user's key
''' (DataProtectionScope.CurrentUser), so another user of the machine cannot open it.
''' </summary>
Public NotInheritable Class Credentials
    Private Sub New()
    End Sub

    ''' <summary>The folder the password files are kept in.</summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder", "Credentials")

    ''' <summary>The file a purpose's password is kept in; the purpose is spelled so any machine can hold the name.</summary>
    Private Shared Function FileOf(Purpose As String) As String
        Dim Named As New StringBuilder()
        For Each C As Char In If(Purpose, "")
            Named.Append(If(Char.IsLetterOrDigit(C) OrElse C = "_"c OrElse C = "-"c, C, "_"c))
        Next
        Return Path.Combine(Folder, Named.ToString() & ".key")
    End Function

    ''' <summary>Keeps the password for a purpose, in place of any kept before; False when it could not be kept.</summary>
    Public Shared Function Keep(Purpose As String, Password As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Purpose) Then Return False
            Directory.CreateDirectory(Folder)
            File.WriteAllBytes(FileOf(Purpose), ProtectedData.Protect(Encoding.UTF8.GetBytes(If(Password, "")), Encoding.UTF8.GetBytes(Purpose), DataProtectionScope.CurrentUser))
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The password kept for a purpose; "" when none is kept or it cannot be opened.</summary>
    Public Shared Function Recall(Purpose As String) As String
        Try
            If String.IsNullOrWhiteSpace(Purpose) OrElse Not File.Exists(FileOf(Purpose)) Then Return ""
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(File.ReadAllBytes(FileOf(Purpose)), Encoding.UTF8.GetBytes(Purpose), DataProtectionScope.CurrentUser))
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Whether a password is kept for a purpose.</summary>
    Public Shared Function Holds(Purpose As String) As Boolean
        Return Recall(Purpose) <> ""
    End Function

    ''' <summary>Forgets the password of a purpose; True when none is kept afterwards.</summary>
    Public Shared Function Forget(Purpose As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Purpose) Then Return False
            If File.Exists(FileOf(Purpose)) Then File.Delete(FileOf(Purpose))
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function
End Class
