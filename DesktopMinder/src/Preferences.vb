' Keeps the program's user preferences in one INI file at FilePath and exposes each setting as a
' shared property or function, grouped by section. Every setting getter reads through Book, which
' returns a cached IniFile snapshot and rebuilds it only when the file's path, last write time or
' length differs; a getter falls back to a fixed default whenever reading throws. Most setters
' first compare with the current value, then edit a separate fresh copy from Writable. As a rule
' they remove the key when the new value equals the default and write it otherwise, then create
' the folder and save. A successful save changes the file's stamp, so the next Book call picks up
' the new contents, and most setters also raise Changed after that save.
Imports System.IO
Imports FenreVel

''' <summary>
''' A holder of shared members only: the private constructor below prevents instances, so all state
''' lives in the shared fields.
''' </summary>
Public NotInheritable Class Preferences
    Private Sub New()
    End Sub

    ''' <summary>Path to local settings files.</summary>
    Public Shared Property FilePath As String = Path.Combine(IconLibrary.Norbenia, FileName)

    ''' <summary>Name of local settings files.</summary>
    Public Const FileName As String = "Desktop Minder.dmini"

    ''' <summary>Raised when anything changes</summary>
    Public Shared Event Changed()


    ''' <summary>Folders Section</summary>
#Region "Folder Section"
    ''' <summary>
    ''' Section names are the INI headers, and keys inside them come from NameOf. Renaming a
    ''' property therefore changes the key it reads and writes, and leaves any value already stored
    ''' under the old name unread.
    ''' </summary>
    Private Const FoldersSection As String = "Folders"


    ''' <summary>
    ''' Defaults to True, so the key exists in the file only while extensions are hidden; a missing
    ''' key and a read error both count as shown.
    ''' </summary>
    Public Shared Property ShowExtensions As Boolean
        Get
            Try
                Return Book.BoolValue(FoldersSection, NameOf(ShowExtensions), True)
            Catch ex As Exception
                Return True
            End Try
        End Get
        Set(Value As Boolean)
            ' Compares against the stored value first, so an unchanged assignment costs no file
            ' write and raises no Changed.
            If Value = ShowExtensions Then Return
            Try
                ' Edits go to a fresh copy from Writable, never to the shared snapshot Book
                ' returns, so readers never see half-applied changes.
                Dim PreferencesFile As FenreVel.IniFile = Writable()
                If PreferencesFile Is Nothing Then Return

                ' True is the default, so it is stored by deleting the key; only False is written,
                ' as its ToString text.
                If Value Then
                    PreferencesFile.Remove(FoldersSection, NameOf(ShowExtensions))
                Else
                    PreferencesFile.Value(FoldersSection, NameOf(ShowExtensions)) = Value.ToString
                End If

                ' Creates the settings folder if it is absent so the save can succeed on the first
                ' write; an existing folder is left as it is.
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))

                ' Changed is raised only when Save reports success; any exception in this block is
                ' swallowed, so a failed write leaves the old value in effect.
                If PreferencesFile.Save(True) Then RaiseEvent Changed()

            Catch ex As Exception

            End Try
        End Set
    End Property


    ''' <summary>How duplicate items are numbered.</summary>
    Public Shared Property NumberingStyle As String
        Get
            Try
                ' When FromLabel returns Nothing for the stored text, the If below substitutes
                ' SequenceStyle.Usual, so the getter always yields a label.
                Dim parsed As SequenceStyle = SequenceStyle.FromLabel(Book.ValueOr(FoldersSection, NameOf(NumberingStyle), ""))
                Return If(parsed, SequenceStyle.Usual).Label
            Catch ex As Exception
                Return SequenceStyle.Usual.Label
            End Try
        End Get

        Set(value As String)
            ' Labels that FromLabel does not recognise are ignored outright, and the comparison
            ' uses the parsed label, so an assignment that maps to the current style writes
            ' nothing.
            Dim parsed As SequenceStyle = SequenceStyle.FromLabel(value)
            If parsed Is Nothing Then Return
            If parsed.Label = NumberingStyle Then Return

            Try
                Dim PreferencesFile As IniFile = Writable()
                If PreferencesFile Is Nothing Then Return

                ' The Is test matches only when FromLabel hands back the same instance as
                ' SequenceStyle.Usual; that default is kept off the file by removal, and any other
                ' result is written as its label.
                If parsed Is SequenceStyle.Usual Then
                    PreferencesFile.Remove(FoldersSection, NameOf(NumberingStyle))
                Else
                    PreferencesFile.Value(FoldersSection, NameOf(NumberingStyle)) = parsed.Label
                End If

                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))

                If PreferencesFile.Save(True) Then RaiseEvent Changed()
            Catch ex As Exception

            End Try
        End Set
    End Property
#End Region


    ''' <summary>Mail Section</summary>
#Region "Mail Section"
    Private Const MailSection As String = "Mail"

    ''' <summary>Make outgoing messages formatted in a web page format.</summary>
    Public Shared Property ComposeFormatted As Boolean
        Get
            Try
                ' Defaults to False, so the key is present only while formatted messages are
                ' turned on.
                Return Book.BoolValue(MailSection, NameOf(ComposeFormatted), False)
            Catch ex As Exception
                Return False
            End Try
        End Get

        Set(value As Boolean)
            If ComposeFormatted = value Then Return

            Try
                Dim PreferencesFile As IniFile = Writable()
                If PreferencesFile Is Nothing Then Return

                ' True is the non-default value and is written; False removes the key.
                If value Then
                    PreferencesFile.Value(MailSection, NameOf(ComposeFormatted)) = value.ToString
                Else
                    PreferencesFile.Remove(MailSection, NameOf(ComposeFormatted))
                End If

                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                PreferencesFile.Save(True)
            Catch ex As Exception

            End Try
        End Set
    End Property

#End Region


    ''' <summary>Pictures Section</summary>
#Region "Pictures Section"
    Private Const PicturesSection As String = "Pictures"


    ''' <summary>Action chosen for an updatable file format.</summary>
    Public Shared Property ConvertAsked As String
        Get
            Try
                ' An empty string is returned both when the key is absent and when reading throws,
                ' and the setter treats empty as the cleared state.
                Return Book.ValueOr(PicturesSection, NameOf(ConvertAsked), "")
            Catch ex As Exception
                Return ""
            End Try
        End Get

        Set(value As String)
            ' Nothing is folded into "" so that both clear the stored choice; other text is stored
            ' exactly as given, with no trimming, unlike HelperPath.
            value = If(value, "")
            If value = ConvertAsked Then Return
            Try
                Dim PreferencesFile As IniFile = Writable()
                If PreferencesFile Is Nothing Then Return
                If value = "" Then
                    PreferencesFile.Remove(PicturesSection, NameOf(ConvertAsked))
                Else
                    PreferencesFile.Value(PicturesSection, NameOf(ConvertAsked)) = value
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                If PreferencesFile.Save(True) Then RaiseEvent Changed()
            Catch ex As Exception
            End Try
        End Set
    End Property


    ''' <summary>Behavior chosen for cropping pictures.</summary>
    Public Shared Property CropAsked As String
        Get
            Try
                ' Follows the same scheme as ConvertAsked: empty means unset and is stored by
                ' removing the key.
                Return Book.ValueOr(PicturesSection, NameOf(CropAsked), "")
            Catch ex As Exception
                Return ""
            End Try
        End Get

        Set(value As String)
            value = If(value, "")
            If value = CropAsked Then Return
            Try
                Dim PreferencesFile As IniFile = Writable()
                If PreferencesFile Is Nothing Then Return
                If value = "" Then
                    PreferencesFile.Remove(PicturesSection, NameOf(CropAsked))
                Else
                    PreferencesFile.Value(PicturesSection, NameOf(CropAsked)) = value
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                If PreferencesFile.Save(True) Then RaiseEvent Changed()
            Catch ex As Exception
            End Try
        End Set
    End Property
#End Region


    ''' <summary>Audio Section</summary>
#Region "Audio Section"
    Private Const AudioSection As String = "Audio"


    ''' <summary>
    ''' Shared reader for the boolean audio keys; Otherwise is returned for a missing key and for
    ''' any read error.
    ''' </summary>
    Private Shared Function AudioFlag(Key As String, Otherwise As Boolean) As Boolean
        Try
            Return Book().BoolValue(AudioSection, Key, Otherwise)
        Catch ex As Exception
            Return Otherwise
        End Try
    End Function

    ''' <summary>
    ''' Otherwise must match the default the paired getter passes to AudioFlag, because a value
    ''' equal to it is stored by deleting the key. NormalizeTags, for example, passes True to both,
    ''' so setting it False writes "False" and setting it True removes the entry.
    ''' </summary>
    Private Shared Sub SetAudioFlag(Key As String, Value As Boolean, Otherwise As Boolean)
        If Value = AudioFlag(Key, Otherwise) Then Return

        Try
            Dim PreferencesFile As IniFile = Writable()
            If PreferencesFile Is Nothing Then Return

            If Value = Otherwise Then
                PreferencesFile.Remove(AudioSection, Key)
            Else
                PreferencesFile.Value(AudioSection, Key) = Value.ToString
            End If

            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))

            If PreferencesFile.Save(True) Then RaiseEvent Changed()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' True when any of the three flags named here is on; NormalizeLimit takes no part in the test.
    ''' OrElse stops at the first True, so later flags are not read.
    ''' </summary>
    Public Shared ReadOnly Property NormalizeAny As Boolean
        Get
            Return NormalizeLossless OrElse NormalizeCompressed OrElse NormalizeTags
        End Get
    End Property

    Public Shared Property NormalizeLossless As Boolean
        Get
            Return AudioFlag(NameOf(NormalizeLossless), False)
        End Get

        Set(Value As Boolean)
            SetAudioFlag(NameOf(NormalizeLossless), Value, False)
        End Set
    End Property


    ''' <summary>
    ''' Bounds and default for NormalizeLevel; both its getter and its setter clamp into the range
    ''' -26 through -10.
    ''' </summary>
    Public Const NormalizeLevelLowest As Integer = -26
    Public Const NormalizeLevelHighest As Integer = -10
    Public Const NormalizeLevelStandard As Integer = -18


    Public Shared Property NormalizeLevel As Integer
        Get
            Try
                Dim Whole As Integer
                ' Parsing uses the invariant culture and the result is clamped, so a stored "-30"
                ' reads as -26 and "-4" as -10. A missing or non-integer entry, or an exception,
                ' falls through to NormalizeLevelStandard.
                If Integer.TryParse(
                    Book.Value(AudioSection, NameOf(NormalizeLevel)),
                    Globalization.NumberStyles.Integer,
                    Globalization.CultureInfo.InvariantCulture,
                    Whole) Then Return Math.Max(NormalizeLevelLowest, Math.Min(NormalizeLevelHighest, Whole))


            Catch ex As Exception
            End Try

            Return NormalizeLevelStandard
        End Get


        Set(Value As Integer)
            ' Clamps before comparing, so setting -40 while the level is already -26 writes
            ' nothing, and a request of 0 becomes -10.
            Dim Number As Integer = Math.Max(NormalizeLevelLowest, Math.Min(NormalizeLevelHighest, Value))
            If Number = NormalizeLevel Then Return

            Try
                Dim PreferencesFile As IniFile = Writable()
                If PreferencesFile Is Nothing Then Return

                ' -18 is the default and is stored by removal, so the file only carries a level
                ' the user moved away from it.
                If Number = NormalizeLevelStandard Then
                    PreferencesFile.Remove(AudioSection, NameOf(NormalizeLevel))
                Else
                    ' Invariant-culture text keeps the number in the form the getter's invariant
                    ' parse expects, whatever the system locale.
                    PreferencesFile.Value(AudioSection, NameOf(NormalizeLevel)) = Number.ToString(Globalization.CultureInfo.InvariantCulture)
                End If

                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))

                If PreferencesFile.Save(True) Then RaiseEvent Changed()
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Shared Property NormalizeLimit As Boolean
        Get
            Return AudioFlag(NameOf(NormalizeLimit), False)
        End Get

        Set(Value As Boolean)
            SetAudioFlag(NameOf(NormalizeLimit), Value, False)
        End Set
    End Property

    Public Shared Property NormalizeCompressed As Boolean
        Get
            Return AudioFlag(NameOf(NormalizeCompressed), False)
        End Get

        Set(Value As Boolean)
            SetAudioFlag(NameOf(NormalizeCompressed), Value, False)
        End Set
    End Property

    ''' <summary>
    ''' NormalizeTags is the only audio flag that defaults to True, so its key is present only while
    ''' it is switched off.
    ''' </summary>
    Public Shared Property NormalizeTags As Boolean
        Get
            Return AudioFlag(NameOf(NormalizeTags), True)
        End Get

        Set(Value As Boolean)
            SetAudioFlag(NameOf(NormalizeTags), Value, True)
        End Set
    End Property
#End Region


    Private Const FilmsSection As String = "Films"


    ''' <summary>If films are decoded on the processor.</summary>
    Public Shared Property DecodeFilmsOnProcessor As Boolean
        Get
            Try
                Return Book.BoolValue(FilmsSection, NameOf(DecodeFilmsOnProcessor), False)
            Catch ex As Exception
                Return False
            End Try
        End Get

        Set(value As Boolean)
            If value = DecodeFilmsOnProcessor Then Return

            Try
                Dim PreferencesFile As IniFile = Writable()
                If PreferencesFile Is Nothing Then Return

                ' False is the default; only True is written.
                If value Then
                    PreferencesFile.Value(FilmsSection, NameOf(DecodeFilmsOnProcessor)) = value.ToString
                Else
                    PreferencesFile.Remove(FilmsSection, NameOf(DecodeFilmsOnProcessor))
                End If

                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))

                If PreferencesFile.Save(True) Then RaiseEvent Changed()
            Catch ex As Exception

            End Try
        End Set
    End Property


    ''' <summary>Archives Section</summary>
#Region "Archives Section"
    Private Const ArchivesSection As String = "Archives"


    ''' <summary>If updating an archive is allowed  to replace the original.</summary>
    Public Shared Property ReplaceOriginals As Boolean
        Get
            Try
                ' Defaults to True, so only an explicit False is kept in the file.
                Return Book.BoolValue(ArchivesSection, NameOf(ReplaceOriginals), True)
            Catch ex As Exception
                Return True
            End Try
        End Get

        Set(value As Boolean)
            If value = ReplaceOriginals Then Return
            Try
                Dim PreferencesFile As IniFile = Writable()
                If PreferencesFile Is Nothing Then Return
                If value Then
                    PreferencesFile.Remove(ArchivesSection, NameOf(ReplaceOriginals))
                Else
                    PreferencesFile.Value(ArchivesSection, NameOf(ReplaceOriginals)) = value.ToString
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                If PreferencesFile.Save(True) Then RaiseEvent Changed()
            Catch ex As Exception
            End Try
        End Set
    End Property
#End Region

    ''' <summary>Updates Section</summary>
#Region "Updates Section"
    Private Const UpdatesSection As String = "Updates"


    ''' <summary>How pending updates are to be handled and if the app should check
    ''' for new updates when it starts.</summary>
    Public Enum UpdateWays
        ''' <summary>Download and install the update immediately and without asking permission, wthout interacting with the user.
        ''' If this update failes the user will be asked.</summary>
        Quietly

        ''' <summary>Ask for permission to download, download may be interupted/cancelled by the user, and ask for permission to install.</summary>
        Asking

        ''' <summary>Never check for updates.</summary>
        Never
    End Enum

    ''' <summary>Action chosen for the updates</summary>
    Public Shared Property UpdateMode As UpdateWays
        Get
            Try
                ' The stored text is trimmed and lowered, so "Asking", " never " and "QUIETLY" all
                ' match; the setter writes the enum's ToString, which lowers to the same words.
                Dim mode As String = Book.ValueOr(UpdatesSection, NameOf(UpdateMode), "").Trim.ToLowerInvariant
                If mode = "asking" Then Return UpdateWays.Asking
                If mode = "never" Then Return UpdateWays.Never
                If mode = "quietly" Then Return UpdateWays.Quietly

                ' When no recognised UpdateMode is stored, a true CheckAtStart key maps to Asking
                ' and anything else to Quietly; errors also give Quietly.
                If Book.BoolValue(UpdatesSection, "CheckAtStart", False) Then Return UpdateWays.Asking
                Return UpdateWays.Quietly
            Catch ex As Exception
                Return UpdateWays.Quietly
            End Try
        End Get

        Set(value As UpdateWays)
            If value = UpdateMode Then Return
            Try
                Dim PreferencesFile As IniFile = Writable()
                If PreferencesFile Is Nothing Then Return
                ' Any CheckAtStart key is dropped on every write, so from then on only the
                ' UpdateMode key decides the mode.
                PreferencesFile.Remove(UpdatesSection, "CheckAtStart")
                ' Quietly is the default, so choosing it removes the key; Asking and Never are
                ' written by name.
                If value = UpdateWays.Quietly Then
                    PreferencesFile.Remove(UpdatesSection, NameOf(UpdateMode))
                Else
                    PreferencesFile.Value(UpdatesSection, NameOf(UpdateMode)) = value.ToString
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                If PreferencesFile.Save(True) Then RaiseEvent Changed()
            Catch ex As Exception
            End Try
        End Set
    End Property


    ''' <summary>Check for updates when the app starts.</summary>
    Public Shared ReadOnly Property CheckForUpdates As Boolean
        Get
            ' Only Never turns the start-up check off; Quietly and Asking both count as checking.
            Return UpdateMode <> UpdateWays.Never
        End Get
    End Property
#End Region


    ''' <summary>Helpers Section</summary>
#Region "Helpers Section"
    Private Const HelpersSection As String = "Helpers"


    ''' <summary>Fully qualified path to a  helper.</summary>
    Public Shared Property HelperPath(Key As String) As String
        Get
            Try
                ' Helper paths are stored per machine through HereKey, so one settings file can
                ' keep a different path for each computer.
                Return Book.ValueOr(HelpersSection, HereKey(Key), "")
            Catch ex As Exception
                Return ""
            End Try
        End Get

        Set(value As String)
            ' Nothing becomes "" and surrounding spaces are trimmed before comparing, so "  "
            ' clears the entry and " tool.exe " is stored without the spaces.
            value = If(value, "").Trim
            If value = HelperPath(Key) Then Return
            Try
                Dim PreferencesFile As IniFile = Writable()
                If PreferencesFile Is Nothing Then Return
                If value = "" Then
                    PreferencesFile.Remove(HelpersSection, HereKey(Key))
                Else
                    PreferencesFile.Value(HelpersSection, HereKey(Key)) = value
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                If PreferencesFile.Save(True) Then RaiseEvent Changed()
            Catch ex As Exception
            End Try
        End Set
    End Property
#End Region


    '''<summary>PlugIns section.</summary>
#Region "PlugIn Section"
    Private Const PlugInsSection As String = "PlugIns"


    ''' <summary>If not blank, use this computer name in keys that are linked to this computer.</summary>
    Public Shared Property ComputerName As String = Environment.MachineName

    ''' <summary>An computer specific key name.</summary>
    ''' <param name="Key">The generic name of the key.</param>
    ''' <returns>The Key name adjusted for this computer.</returns>
    Private Shared Function HereKey(Key As String) As String
        ' Appends "@" and ComputerName to the key, so HelperPath("Viewer") on a machine named
        ' DESK1 reads and writes the key "Viewer@DESK1"; changing ComputerName switches which
        ' entries are seen.
        Return Key & "@" & ComputerName
    End Function


    ''' <summary>Parse the PlugIns to load from the appropriate ini setting. These are teh PlugIns that were turned on, by default or by the user.</summary>
    Private Shared Function PlugInsOn() As List(Of String)
        Try
            ' The list is a single "|"-separated value with empty pieces dropped, so "A||B|" gives
            ' A and B, and a missing key gives an empty list.
            Return Book.ValueOr(PlugInsSection, "Enabled", "").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).ToList
        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function


    ''' <summary>Parse the PlugIns to not load from the appropriate ini setting. These are teh PlugIns that were turned off, by default or by the user.</summary>
    Private Shared Function PlugInsOff() As List(Of String)
        Try
            ' Same format as PlugInsOn, read from the Disabled key.
            Return Book.ValueOr(PlugInsSection, "Disabled", "").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).ToList
        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function


    ''' <summary>
    ''' Shipped PlugIns are on unless their folder appears in Disabled, and other PlugIns are off
    ''' unless listed in Enabled; folder names match without regard to case.
    ''' </summary>
    Public Shared Function IsPlugInEnabled(Folder As String, Optional Shipped As Boolean = False) As Boolean
        Return If(Shipped,
            Not PlugInsOff().Any(Function(F As String) String.Equals(F, Folder, StringComparison.OrdinalIgnoreCase)),
            PlugInsOn().Any(Function(F As String) String.Equals(F, Folder, StringComparison.OrdinalIgnoreCase))
        )
    End Function


    ''' <summary>Update the PlugIns section as the user uses the Control Panel to enable and disable PlugIns.</summary>
    ''' <param name="Shipped">is the PlugIn's shipped by default or is it an external PlugIn.</param>
    Public Shared Sub SetPlugInEnabled(Folder As String, On_ As Boolean, Optional Shipped As Boolean = False)
        ' Blank folders and requests that already match the current state return early, so
        ' repeated calls make no further change.
        If String.IsNullOrWhiteSpace(Folder) OrElse IsPlugInEnabled(Folder, Shipped) = On_ Then Return
        Try
            ' Each kind keeps only its exceptions: shipped PlugIns record which are off, and
            ' others record which are on.
            Dim WhatKey As String = If(Shipped, "Disabled", "Enabled")
            Dim List As List(Of String) = If(Shipped, PlugInsOff, PlugInsOn)
            ' Removing first, without regard to case, leaves the folder listed at most once after
            ' the decision to add it back.
            List.RemoveAll(Function(F As String) String.Equals(F, Folder, StringComparison.OrdinalIgnoreCase))
            ' The folder is listed only when the new state differs from its kind's default.
            ' Turning a shipped PlugIn off adds it to Disabled and turning an external one on adds
            ' it to Enabled; the reverse changes just leave it removed.
            If On_ <> Shipped Then List.Add(Folder)

            Dim PreferencesFile As IniFile = Writable()
            If PreferencesFile Is Nothing Then Return
            ' An emptied list deletes the key rather than storing an empty string.
            If List.Count = 0 Then
                PreferencesFile.Remove(PlugInsSection, WhatKey)
            Else
                PreferencesFile.Value(PlugInsSection, WhatKey) = String.Join("|", List)
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
            If PreferencesFile.Save(True) Then RaiseEvent Changed()
        Catch ex As Exception

        End Try
    End Sub
#End Region


    ''' <summary>Settings Sheet section</summary>
#Region "Settings Sheet Section"
    Private Const SettingsSheetSection As String = "SettingsSheet"


    ''' <summary>
    ''' Reads an open flag for Key in the SettingsSheet section; a blank key skips the file and
    ''' returns Otherwise.
    ''' </summary>
    Public Shared Function SettingsSectionOpen(Key As String, Otherwise As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(Key) Then Return Otherwise
        Try
            Return Book.BoolValue(SettingsSheetSection, Key, Otherwise)
        Catch ex As Exception
            Return Otherwise
        End Try
    End Function


    Public Shared Sub SetSettingsSectionOpen(Key As String, Open As Boolean, Otherwise As Boolean)
        If String.IsNullOrWhiteSpace(Key) Then Return
        If Open = SettingsSectionOpen(Key, Otherwise) Then Return

        Try
            Dim PreferencesFile As IniFile = Writable()
            If PreferencesFile Is Nothing Then Return
            ' Otherwise plays the same role as in SetAudioFlag: a value equal to it is stored by
            ' deleting the key, so callers must pass the same Otherwise they read with.
            If Open = Otherwise Then
                PreferencesFile.Remove(SettingsSheetSection, Key)
            Else
                PreferencesFile.Value(SettingsSheetSection, Key) = Open.ToString
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
            PreferencesFile.Save(True)
        Catch ex As Exception

        End Try
    End Sub
#End Region


    ''' <summary>Theme/Colors Sections</summary>
#Region "Theme Sections"
    Private Const ThemeSection As String = "Theme"


    Private Const ColorsSection As String = "Colors"


    ''' <summary>The active theme (case sensitive; empty for default).</summary>
    Public Shared Property ThemeName As String
        Get
            Try
                ' An empty result means the default theme; the stored name is returned exactly,
                ' because theme names are case sensitive.
                Return Book.ValueOr(ThemeSection, NameOf(ThemeName), "")
            Catch ex As Exception
                Return ""
            End Try
        End Get

        Set(value As String)
            Try
                Dim PreferencesFile As IniFile = Writable()
                If PreferencesFile Is Nothing Then Return
                ' Nothing or "" removes the key, which the getter then reports as "".
                If String.IsNullOrEmpty(value) Then
                    PreferencesFile.Remove(ThemeSection, NameOf(ThemeName))
                Else
                    PreferencesFile.Value(ThemeSection, NameOf(ThemeName)) = value
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                PreferencesFile.Save(True)
            Catch ex As Exception
            End Try
        End Set
    End Property


    ''' <summary>A color assignment from the [Colors] section.</summary>
    ''' <param name="Name">The color name (e.g. "Desktop", "Highlight").</param>
    ''' <returns>The raw value (application-defined format), or "" when not set.</returns>
    Public Shared Function ColorValue(Name As String) As String
        Try
            ' Name is used directly as the key; an absent key or a read error yields "".
            Return Book.ValueOr(ColorsSection, Name, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>Set or clear a color assignment in the [Colors] section.</summary>
    ''' <param name="Name">The color name.</param>
    ''' <param name="Value">The raw value; blank to clear the assignment.</param>
    Public Shared Function SetColorValue(Name As String, Value As String) As Boolean
        Try
            Dim PreferencesFile As IniFile = Writable()
            If PreferencesFile Is Nothing Then Return False
            ' Returns the Save outcome, or False when no writable copy is obtained or anything
            ' throws, so callers can tell whether the change was saved.
            If String.IsNullOrEmpty(Value) Then
                PreferencesFile.Remove(ColorsSection, Name)
            Else
                PreferencesFile.Value(ColorsSection, Name) = Value
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
            Return PreferencesFile.Save(True)
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region


    ''' <summary> A copy of the shared file no one else can change.</summary>
    ''' <returns>A copy of the preferences file.</returns>
    ''' <remarks>The held copy is reused while the file is unchanged, so reads of this 
    ''' shared file do not re-hit the disk; it is rebuilt whenever the in-use file
    ''' path, its last write time, or its length alters. The lock is held just long
    ''' enough to read or rebuild the snapshot, so Changed subscribers may re-enter
    ''' the getters without deadlocking.</remarks>
    Private Shared ReadOnly BookGate As New Object
    ''' <summary>
    ''' BookHeld together with BookPath, BookStamp and BookLength forms the cache Book compares
    ''' against; Nothing, "", MinValue and -1 mean nothing is cached yet, and Book reads and writes
    ''' them only under BookGate.
    ''' </summary>
    Private Shared BookHeld As IniFile = Nothing
    Private Shared BookPath As String = ""
    Private Shared BookStamp As DateTime = DateTime.MinValue
    Private Shared BookLength As Long = -1

    Private Shared Function Book() As FenreVel.IniFile
        Dim path As String = FilePath
        Dim stamp As DateTime = DateTime.MinValue
        Dim length As Long = -1
        ' Stamp and length are read outside the lock. A missing file leaves them at MinValue and
        ' -1, so creating the file later still produces a difference and forces a rebuild.
        Try
            Dim PreferencesFile As New System.IO.FileInfo(path)
            If PreferencesFile.Exists Then
                stamp = PreferencesFile.LastWriteTimeUtc
                length = PreferencesFile.Length
            End If
        Catch ex As Exception
            ' If the file cannot even be inspected, a fresh uncached IniFile is returned so the
            ' caller still has an object to read with defaults.
            Return New IniFile(path)
        End Try

        SyncLock BookGate
            ' The path comparison ignores case, so changing FilePath only in letter case keeps the
            ' cache; any other difference in path, time or size rebuilds it.
            If BookHeld Is Nothing OrElse Not String.Equals(BookPath, path, StringComparison.OrdinalIgnoreCase) OrElse BookStamp <> stamp OrElse BookLength <> length Then
                Dim PreferencesFile As New IniFile(path)
                ' A snapshot whose read failed is handed back but not cached, so the next call
                ' tries the file again instead of serving the failure.
                If PreferencesFile.ReadFailed Then Return PreferencesFile
                BookHeld = PreferencesFile
                BookPath = path
                BookStamp = stamp
                BookLength = length
            End If
            ' Callers receive the shared instance and only read from it, since every write in this
            ' class goes through Writable instead.
            Return BookHeld

        End SyncLock
    End Function


    ''' <summary>
    ''' Returns FilePath only if the file is on disk, and "" otherwise; a check that throws also
    ''' gives "".
    ''' </summary>
    Public Shared Function Existing() As String
        Try
            Return If(File.Exists(FilePath), FilePath, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Each call builds a new IniFile for FilePath, separate from the one Book caches, so a
    ''' setter's edits stay on its own copy until Save changes the file and Book rebuilds.
    ''' </summary>
    Private Shared Function Writable() As FenreVel.IniFile
        Return New FenreVel.IniFile(FilePath)
    End Function

End Class
