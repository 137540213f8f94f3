Imports System.IO
Imports System.Threading
Imports Microsoft.Web.WebView2.Core

''' <summary>
'''   Browser extensions the app can bring along into the profile of its
'''   own WebView in Microsoft Edge WebView2.  A WebView2 profile is
'''   separate from the profile of every other browser on the computer,
'''   so an extension held for the app must be loaded into the browser
'''   the app embeds.</summary>
Public NotInheritable Class WebExtensions

  ' The setting that says the app should keep the ad blocker.
  Private Const KeyWanted As String = "BlockAds"

  ' The identity the browser gives this extension, the same in Microsoft
  ' Edge and in Google Chrome because the identity is fixed by the key
  ' published in its manifest.
  Private Const AdBlockId As String = "ndcileolkflehcjpmjnfbnaibdcgglog"

  ' The browser profile the app embeds, kept so that Start_ and Stop_
  ' can reach it.
  Private Shared Live As CoreWebView2Profile

  ' Where the helper extensions have to be set, under the OneDrive root.
  Private Shared ReadOnly HelperPlace As String = Path.Combine(
      "Music", "Sample Artist", "DistroKid Helper")
  Private Shared ReadOnly LyricHelperPlace As String = Path.Combine(
      "Music", "Sample Artist", "DistroLyric Helper")

  ' AdBlock lives in the app's own folder and is wanted only when the
  ' user has asked for it.
  Public Shared ReadOnly AdBlock As New Extension(
      "AdBlock", "BlockAdsId", AdBlockId, False, Function() Folder,
      Function() Wanted)

  ' The helper extensions, loaded straight from their permanent copy
  ' under OneDrive; wanted only when that copy exists.
  Public Shared ReadOnly DistroKidHelper As New Extension(
      "DistroKid Helper", "DistroKidHelperId", "", True,
      Function() WebExtensions.HelperFolder(),
      Function() WebExtensions.HelperFolder() <> "")

  Public Shared ReadOnly DistroLyricHelper As New Extension(
      "DistroLyric Helper", "DistroLyricHelperId", "", True,
      Function() WebExtensions.LyricHelperFolder(),
      Function() WebExtensions.LyricHelperFolder() <> "")

  ' Everything the app can bring along.
  Public Shared ReadOnly All() As Extension =
      {WebExtensions.AdBlock, WebExtensions.DistroKidHelper,
       WebExtensions.DistroLyricHelper}

  ''' <summary>
  ''' Nothing creates an instance; every member is shared.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Whether the user wants AdBlock in the app's browser.</summary>
  Public Shared Property Wanted() As Boolean
    Get
      Try
        Using R = New FenreVel.SystemRegistry("", Nothing)
          Return R.BoolValue(KeyWanted, False)
        End Using
      Catch ex As Exception
        ' Any failure to read the registry means AdBlock is not wanted.
        Return False
      End Try
    End Get
    Set(value As Boolean)
      Try
        Using R = New FenreVel.SystemRegistry("", Nothing)
          R.SetValue(KeyWanted, value)
        End Using
      Catch ex As Exception
      End Try
    End Set
  End Property

  ''' <summary>Where the app's copy of AdBlock is.</summary>
  Public Shared ReadOnly Property Folder() As String
    Get
      Return IO.Path.Combine(Environment.GetFolderPath(
          Environment.SpecialFolder.LocalApplicationData),
          "Norbenia", "Desktop Minder", "Extensions", "AdBlock")
    End Get
  End Property

  ''' <summary>Whether there is already a copy to load.</summary>
  Public Shared ReadOnly Property Held() As Boolean
    Get
      Try
        Return IO.File.Exists(IO.Path.Combine(Folder, "manifest.json"))
      Catch ex As Exception
        ' A path that cannot be checked counts as no copy.
        Return False
      End Try
    End Get
  End Property

  ''' <summary>The permanent copy of the DistroKid helper extension,
  ''' or empty if there is none.</summary>
  Public Shared Function HelperFolder() As String
    ' The first OneDrive root that holds a manifest wins. The empty result is what the wanted
    ' check tests for.
    For Each Root In Reference.OneDriveRoots()
      Dim Folder = IO.Path.Combine(Root, HelperPlace)
      If IO.File.Exists(IO.Path.Combine(Folder, "manifest.json")) Then
        Return Folder
      End If
    Next
    Return ""
  End Function

  ''' <summary>The permanent copy of the DistroLyric helper extension,
  ''' or empty if there is none.</summary>
  Public Shared Function LyricHelperFolder() As String
    For Each Root In Reference.OneDriveRoots()
      Dim Folder = IO.Path.Combine(Root, LyricHelperPlace)
      If IO.File.Exists(IO.Path.Combine(Folder, "manifest.json")) Then
        Return Folder
      End If
    Next
    Return ""
  End Function

  ''' <summary>The newest copy of AdBlock in any Microsoft Edge profile
  ''' on this computer.  A browser may keep more than one version of an
  ''' extension, so the copy written latest is the one taken.  Empty if
  ''' there is none.</summary>
  Public Shared Function InEdge() As String
    Try
      Dim EdgeData = Path.Combine(Environment.GetFolderPath(
          Environment.SpecialFolder.LocalApplicationData),
          "Microsoft", "Edge", "User Data")
      If Not Directory.Exists(EdgeData) Then Return ""
      Dim Best = ""
      ' Any real write time is later than this, so the first valid version always replaces it.
      Dim BestWhen = DateTime.MinValue
      For Each Profile In Directory.GetDirectories(EdgeData)
        Dim Versions = Path.Combine(
            Profile, "Extensions", AdBlockId)
        If Not Directory.Exists(Versions) Then Continue For
        For Each Version In Directory.GetDirectories(Versions)
          If Not File.Exists(Path.Combine(Version, "manifest.json")) _
              Then Continue For
          ' The write time of the version folder decides which copy is taken. With equal times,
          ' the first one found is kept.
          Dim [When] = Directory.GetLastWriteTimeUtc(Version)
          If [When] > BestWhen Then
            BestWhen = [When]
            Best = Version
          End If
        Next
      Next
      Return Best
    Catch ex As Exception
      Return ""
    End Try
  End Function

  Private Shared Sub CopyTree(From_ As String, Into As String)
    Directory.CreateDirectory(Into)
    For Each F In Directory.GetFiles(From_)
      ' Existing files are overwritten, and files only at the target are left as they are.
      File.Copy(F, Path.Combine(Into, Path.GetFileName(F)), True)
    Next
    For Each D In Directory.GetDirectories(From_)
      CopyTree(D, Path.Combine(Into, Path.GetFileName(D)))
    Next
  End Sub

  ''' <summary>Puts the app back to never having heard of AdBlock: the
  ''' setting is cleared, the id forgotten and the copy deleted.</summary>
  Public Shared Sub Forget()
    Wanted = False
    AdBlock.Remember("")
    Try
      If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>Removes AdBlock from the profile of the browser
  ''' passed.</summary>
  Public Shared Function Remove(Profile As CoreWebView2Profile) As Task
    Return AdBlock.Remove(Profile)
  End Function

  ''' <summary>The id AdBlock was last installed under.</summary>
  Public Shared ReadOnly Property Installed() As String
    Get
      Return AdBlock.Installed
    End Get
  End Property

  ''' <summary>
  ''' One browser extension the app can bring along.</summary>
  Public NotInheritable Class Extension

    Public ReadOnly Property Name() As String

    Private ReadOnly KeyInstalled As String
    Private ReadOnly KnownId As String

    ' True when the extension is loaded straight from its home folder;
    ' it is then also found by its name in the profile, and loaded
    ' again whenever that folder changes.
    Private ReadOnly InPlace As Boolean
    ' Where the copy is, and whether the extension should be in the
    ' profile of the browser at all.
    Private ReadOnly Home As Func(Of String)
    Private ReadOnly IsWanted As Func(Of Boolean)

    ''' <summary>
    ''' This is the Stamp of the folder at the last successful install. It is cleared whenever the
    ''' extension is taken out.
    ''' </summary>
    Private Stamped As String = ""
    ' Only one install or removal at a time.
    Private ReadOnly Turn As New SemaphoreSlim(1, 1)

    Friend Sub New(Name As String, KeyInstalled As String, KnownId As String, InPlace As Boolean, Home As Func(Of String), IsWanted As Func(Of Boolean))
      _Name = Name
      Me.KeyInstalled = KeyInstalled
      Me.KnownId = KnownId
      Me.InPlace = InPlace
      Me.Home = Home
      Me.IsWanted = IsWanted
    End Sub

    ''' <summary>The id the extension was last installed under.</summary>
    Public ReadOnly Property Installed() As String
      Get
        Return Remembered()
      End Get
    End Property

    ''' <summary>Whether an extension seen in the browser's profile is
    ''' this one: by the id it was installed under, or, for one loaded
    ''' in place, by its name.</summary>
    Private Function Matches(One As CoreWebView2BrowserExtension, Was As String) As Boolean
      ' An empty remembered id never matches. Ids are compared without regard to case.
      If Was <> "" AndAlso String.Equals(One.Id, Was, StringComparison.OrdinalIgnoreCase) Then Return True
      ' Names must match exactly, and only extensions loaded in place are found this way.
      Return Me.InPlace AndAlso String.Equals(One.Name, Name, StringComparison.Ordinal)
    End Function

    ''' <summary>A mark for a copy as it is on disk: the number of files
    ''' there are, the space they take, and the last of the times they
    ''' have been written to.</summary>
    Private Shared Function Stamp(Folder As String) As String
      Try
        Dim Count = 0
        Dim Bytes As Long = 0
        Dim Last As Long = 0
        For Each Path In IO.Directory.EnumerateFiles(Folder, "*", IO.SearchOption.AllDirectories)
          Dim I = New IO.FileInfo(Path)
          Count += 1
          Bytes += I.Length
          Last = Math.Max(Last, I.LastWriteTimeUtc.Ticks)
        Next
        ' For three files of 100, 200 and 900 bytes, the result is "3 1200 " followed by the
        ' latest write time in ticks. An empty folder gives "0 0 0".
        Return Count & " " & Bytes & " " & Last
      Catch ex As Exception
        ' A folder that cannot be read gives empty. That equals Stamped before any install, so
        ' such a folder counts as unchanged then.
        Return ""
      End Try
    End Function

    ''' <summary>A line into the log the background processes keep.</summary>
    Private Sub Logged(Line As String)
      Try
        ' The log folder is made first because appending does not create folders. Failures are
        ' swallowed so logging never stops an install.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FenreVel.Busy.Log))
        IO.File.AppendAllText(FenreVel.Busy.Log,
                              DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " &
                              Name & " " & Line & Environment.NewLine)
      Catch ex As Exception
      End Try
    End Sub

    ''' <summary>The extension's id, as the app most recently saw it
    ''' being installed.</summary>
    Private Function Remembered() As String
      Try
        Using R = New FenreVel.SystemRegistry
          Return If(R.Value(KeyInstalled), "")
        End Using
      Catch ex As Exception
        Return ""
      End Try
    End Function

    Friend Sub Remember(Id As String)
      Try
        Using R = New FenreVel.SystemRegistry
          ' A null or empty id deletes the value instead of storing an empty one.
          If String.IsNullOrEmpty(Id) Then
            R.DeleteValue(KeyInstalled)
          Else
            R.SetValue(KeyInstalled, Id)
          End If
        End Using
      Catch ex As Exception
        ' no harm is really done by keeping the id
        Logged("keeping its id: " & ex.Message)
      End Try
    End Sub

    ''' <summary>
    ''' Loads the extension into the browser profile given, either out
    ''' of its home folder or out of the folder given by From_.
    ''' Returns "" if it worked out, the reason if it did not.</summary>
    Public Async Function Install(Profile As CoreWebView2Profile, Optional From_ As String = "") As Task(Of String)
      ' With no profile there is nothing to do, and that counts as success.
      If Profile Is Nothing Then Return ""
      ' only one install or removal at a time
      Await Turn.WaitAsync()
      Try
        If Not IsWanted() Then
          ' the need for it has ended; it is taken out again
          If Me.InPlace AndAlso Remembered() <> "" Then Await TakeOut(Profile)
          Return ""
        End If
        If From_ = "" Then From_ = Home()
        If Not IO.File.Exists(IO.Path.Combine(From_, "manifest.json")) Then _
            Return "There is no copy of " & Name & " to load."
        ' find the copy already in the profile, by its id or by its name
        Dim InProfile = Await Profile.GetBrowserExtensionsAsync()
        Dim Old As CoreWebView2BrowserExtension = Nothing
        Dim WasId As String = Remembered()
        If InProfile IsNot Nothing Then
          For Each Seen In InProfile
            If Matches(Seen, WasId) Then
              Old = Seen
              Exit For
            End If
          Next
        End If
        ' Only an extension loaded in place is stamped. For the others, the stamp stays empty.
        Dim NowStamp As String = If(InPlace, Stamp(From_), "")
        If Old IsNot Nothing Then
          Dim OldId = If(Old.Id, "")
          If InPlace AndAlso OldId = "" Then Logged("found in the profile with no id")
          ' keep track of the id, whatever else
          If InPlace AndAlso OldId <> "" AndAlso Not String.Equals(OldId, WasId, StringComparison.OrdinalIgnoreCase) Then Remember(OldId)
          ' if the copy on disk has not changed since it went in, done
          If Not InPlace OrElse NowStamp = Stamped Then Return ""
          ' otherwise it goes in again with the changes of the home folder
          Await Old.RemoveAsync()
        End If
        Dim E = Await Profile.AddBrowserExtensionAsync(From_)
        If E Is Nothing Then Return "The browser did not take the extension."
        ' An empty id leaves the id remembered before in place.
        If Not String.IsNullOrEmpty(E.Id) Then Remember(E.Id)
        Stamped = NowStamp
        If InPlace Then Logged("went in from " & From_ & " as " & E.Id & ", kept as " & Remembered())
        Return ""
      Catch ex As Exception
        Logged("adding: " & ex.Message)
        Return "The browser would not load the extension: " & ex.Message
      Finally
        ' Finally also runs on the early Returns above, so a failed or skipped install never
        ' holds up the next one.
        Turn.Release()
      End Try
    End Function

    Public Async Function Remove(Profile As CoreWebView2Profile) As Task
      If Profile Is Nothing Then Return
      Await Turn.WaitAsync()
      Try
        Await TakeOut(Profile)
      Finally
        Turn.Release()
      End Try
    End Function

    ''' <summary>Finds the extension in the profile and removes it,
    ''' whether by the id it was installed under, its name, or the id
    ''' it is known to have.</summary>
    Private Async Function TakeOut(Profile As CoreWebView2Profile) As Task
      Try
        Dim WasId As String = Remembered()
        ' forgotten first, whatever the removal does
        Remember("")
        Stamped = ""
        Dim InProfile = Await Profile.GetBrowserExtensionsAsync()
        If InProfile Is Nothing Then Return
        For Each Seen In InProfile
          ' KnownId also catches AdBlock when no id was remembered. The helpers have an empty
          ' KnownId, so they are found only by id or name.
          If Matches(Seen, WasId) OrElse
              (KnownId <> "" AndAlso String.Equals(Seen.Id, KnownId, StringComparison.OrdinalIgnoreCase)) Then _
              Await Seen.RemoveAsync()
        Next
      Catch ex As Exception
        Logged("removing: " & ex.Message)
      End Try
    End Function
  End Class

  ''' <summary>Copies AdBlock out of Microsoft Edge into the app's own
  ''' folder.  Returns "" if it worked, otherwise the reason.</summary>
  ''' <remarks>Copying can take a while on a real profile, so it runs
  ''' on the thread pool.</remarks>
  Public Shared Async Function Adopt() As Task(Of String)
    Dim Edge = InEdge()
    If Edge = "" Then Return "AdBlock was not found in Microsoft Edge on this computer."
    Try
      ' An exception thrown inside the thread-pool work surfaces at this Await and is caught
      ' below.
      Await Task.Run(Sub()
                       ' The old copy is deleted first, so files of an earlier version cannot
                       ' stay mixed in with the new one.
                       If Directory.Exists(Folder) Then _
                           Directory.Delete(Folder, True)
                       CopyTree(Edge, Folder)
                     End Sub)
    Catch ex As Exception
      Return "The copy did not finish: " & ex.Message
    End Try
    ' InEdge only returns folders with a manifest, but the copy may still end up without one.
    If Not Held Then Return "The copy finished, but there is no manifest in it."
    Return ""
  End Function

  Public Shared Async Function Start_() As Task(Of String)
    If Not Held Then Return "There is no copy of AdBlock to load."
    Wanted = True
    ' The setter swallows registry errors, so the value is read back. A failed write shows up as
    ' False.
    If Not Wanted Then Return "The setting could not be kept."
    If Live IsNot Nothing Then
      Dim Msg = Await Install(Live)
      If Msg <> "" Then Return Msg
    End If
    Return ""
  End Function

  Public Shared Async Function Stop_() As Task
    Wanted = False
    If Live IsNot Nothing Then Await Remove(Live)
    ' Forget runs after Remove, because Remove looks the extension up by the id Forget clears.
    ' Forget also covers the case where there is no Live profile.
    Forget()
  End Function

  ''' <summary>
  ''' Brings AdBlock into the browser the app's own WebView is
  ''' running in.  Returns "" if it worked out, the reason if it did
  ''' not.</summary>
  Public Shared Async Function Install(Profile As CoreWebView2Profile, Optional From_ As String = "") As Task(Of String)
    If Profile Is Nothing Then Return ""
    ' The profile is kept so that Start_ and Stop_ can act on it later. A null profile leaves
    ' the kept one unchanged.
    Live = Profile
    Return Await AdBlock.Install(Profile, From_)
  End Function

  ''' <summary>
  ''' Brings every extension the app can bring along into the browser
  ''' profile given.</summary>
  Public Shared Async Function InstallAll(Profile As CoreWebView2Profile) As Task
    If Profile Is Nothing Then Return
    Live = Profile
    ' The extensions go in one at a time, in the order of All. The reasons they return are not
    ' kept.
    For Each E In WebExtensions.All
      Await E.Install(Profile)
    Next
  End Function

End Class
