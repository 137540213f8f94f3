Imports System.IO
Imports FenreVel

''' <summary>
''' The welcome page placed in a folder at first run.
''' </summary>
Public NotInheritable Class WelcomePage

  ''' <summary>
  ''' The file the welcome page is called in a folder - not a name a site's own
  ''' files are likely to take.
  ''' </summary>
  Public Const Called As String = "Welcome to Desktop Minder Page.html"

  'The edition of the welcome, remembered once it has been given.
  Private Const Version As String = "1"

  ''' <summary>
  ''' The welcome counts as given only while this value equals Version. A new edition makes it due
  ''' again.
  ''' </summary>
  Private Const Remembered As String = "WelcomeVersion"

  Private Sub New()
  End Sub

  ''' <summary>
  ''' The welcome page of the folder handed over - copied to it from beside the
  ''' application, and only when:
  ''' 
  ''' <list type="bullet">
  '''   <item><description>the folder is there,</description></item>
  ''' 
  '''   <item><description>the welcome has not been given before,</description></item>
  ''' 
  '''   <item><description>and the page is found in the folder of the application.</description></item>
  ''' </list>
  ''' A page already in the folder is handed back as it is. The empty string when
  ''' there is no page.
  ''' </summary>
  Public Shared Function Ready(HomeFolder As String) As String

    Try

      If String.IsNullOrWhiteSpace(HomeFolder) OrElse Not Directory.Exists(HomeFolder) Then Return ""

      ' Once the welcome is given, no page is handed back, even when one is still in the folder.
      If Seen() Then Return ""

      Dim TheFile As String = Path.Combine(HomeFolder, Called)

      'A page already in the folder is used as it is.
      If File.Exists(TheFile) Then Return TheFile

      Dim Beside As String = Path.Combine(Application.StartupPath, "Web", Called)
      If Not File.Exists(Beside) Then Return ""

      ' An existing file is not overwritten. A page that turns up between the check and the copy
      ' makes this throw, and the empty string is handed back.
      File.Copy(Beside, TheFile, False)

      Return TheFile

    Catch ex As Exception
      Return "" ' Not a fault of the start up.
    End Try

  End Function

  ''' <summary>
  ''' Whether the page which is handed over is a welcome page.
  ''' </summary>
  Public Shared Function IsThePage(FullPath As String) As Boolean

    If String.IsNullOrEmpty(FullPath) Then Return False

    Return String.Equals(Path.GetFileName(FullPath), Called, StringComparison.OrdinalIgnoreCase)

  End Function

  ''' <summary>
  ''' Remembers that the welcome has been given, by its edition.
  ''' </summary>
  Public Shared Sub Greeted()

    Try

      Using Registry As New SystemRegistry("", Nothing)

        Registry.Value(Remembered) = Version

      End Using

    Catch ex As Exception
      ' Not a fault of the start up.
    End Try

  End Sub

  ''' <summary>
  ''' Whether the welcome has ever been given.
  ''' </summary>
  Public Shared Function HasGreeted() As Boolean
    Return Seen()
  End Function

  Private Shared Function Seen() As Boolean
    Try

      Using Registry As New SystemRegistry("", Nothing)
        ' Any value other than this edition, missing included, counts as not seen.
        Return (Registry.Value(Remembered) = Version)
      End Using

    Catch ex As Exception
      ' A registry that cannot be read counts as seen, so no welcome page is placed.
      Return True ' Not a fault of the start up.
    End Try

  End Function

End Class
