Imports System.IO
Imports FenreVel

''' <summary>
''' The page which tells what has changed in Desktop Minder - offered once there
''' is a new version of it.
''' </summary>
Public NotInheritable Class WhatsChanged

  ''' <summary>
  ''' The Internet address the page points to.
  ''' </summary>
  Public Const Address As String = "https://www.minder-downloads.example/Contents/Computers/03.Desktop/Download/Changes/"

  ''' <summary>
  ''' The file the page is called in a folder.
  ''' </summary>
  Public Const Called As String = "What's changed in Desktop Minder.url"

  'The version running at the last start up.
  Private Const Remembered As String = "LastRunVersion"

  ' Decided but once in a run.
  Private Shared Decided As Boolean
  Private Shared Due_ As Boolean

  Private Sub New()
  End Sub

  ''' <summary>
  ''' Whether the page ought to be offered - whether this version differs from the
  ''' one last run. Decided but once in a run.
  ''' </summary>
  Public Shared Function IsDue() As Boolean

    ' Worked out once, so every later call in the run gets the same answer, failures included.
    If Decided Then Return Due_

    ' Set before trying, so a failure is not tried again in the same run.
    Decided = True

    Try
      Due_ = Judge(Frame.BuildVersion, WelcomePage.HasGreeted, Last(), AddressOf Keep)
    Catch ex As Exception
      Due_ = False
    End Try

    Return Due_

  End Function

  ''' <summary>
  ''' The page is due when the version now running differs from the one run
  ''' before, or, with no version remembered, when the welcome has been given. The
  ''' version now running is kept.
  ''' </summary>
  Public Shared Function Judge(Now_ As String, Greeted As Boolean, Before As String, Keep As Action(Of String)) As Boolean

    ' An empty version is not kept, and the page is not due.
    If String.IsNullOrWhiteSpace(Now_) Then Return False

    ' Kept before comparing, so the next start sees this version and the page falls due once for
    ' each change.
    Keep(Now_)

    ' With no version remembered, the page is due only when the welcome was given before. A first
    ' run is not offered it.
    If Before = "" Then Return Greeted

    Return Not String.Equals(Before, Now_, StringComparison.OrdinalIgnoreCase)

  End Function

  ''' <summary>
  ''' Places the page into the folder handed over - an Internet shortcut - naming
  ''' the file it wrote.
  ''' </summary>
  Public Shared Function Page(HomeFolder As String) As String

    Try

      If String.IsNullOrWhiteSpace(HomeFolder) OrElse Not Directory.Exists(HomeFolder) Then Return ""

      Dim PagePath As String = Path.Combine(HomeFolder, Called)

      ' Any shortcut already there is overwritten with the same text.
      File.WriteAllText(PagePath, "[InternetShortcut]" & vbCrLf & "URL=" & Address & vbCrLf)

      Return PagePath

    Catch ex As Exception
      Return "" ' Not a fault of the start up.
    End Try

  End Function

  Private Shared Function Last() As String
    Try
      Using Registry As New SystemRegistry("", Nothing)
        Return Registry.Value(Remembered)
      End Using
    Catch ex As Exception
      ' A registry that cannot be read counts as no version remembered.
      Return ""
    End Try
  End Function

  Private Shared Sub Keep(Version As String)
    Try
      Using Registry As New SystemRegistry("", Nothing)
        Registry.Value(Remembered) = Version
      End Using
    Catch ex As Exception
      ' Not a fault of the start up.
    End Try
  End Sub

End Class
