' Works out the window caption colors from the current user's Windows registry settings: the
' accent color, whether the accent is shown on title bars, and whether apps use the light theme.
' Back reads the registry once and caches the active and inactive colors in shared fields.
' Preferred clears that cache and raises Changed whenever Windows reports a user preference
' change, so the next read picks up the new settings. The tab colors are the caption colors paled
' toward white, and the text colors are black or white depending on the brightness of the color
' behind them.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports Microsoft.Win32

Public NotInheritable Class CaptionColors
    Private Const DwmKey As String = "HKEY_CURRENT_USER\Software\Microsoft\Windows\DWM"
    Private Const ThemeKey As String = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Themes\Personalize"
    Public Shared Event Changed()
    Private Shared Known As Boolean = False
    Private Shared Chosen_ As Color = SystemColors.ActiveCaption
    Private Shared InactiveChosen_ As Color = SystemColors.InactiveCaption
    Private Shared Hooked As Boolean = False
    Public Const TabStrength As Double = 0.5
    Private Sub New()
    End Sub
    ''' <summary>
    ''' The stored value keeps red in the low byte, then green, then blue, and alpha is forced to
    ''' opaque; for example &amp;H00332211 gives R=&amp;H11, G=&amp;H22, B=&amp;H33.
    ''' </summary>
    Public Shared Function FromAccent(Stored As UInt32) As Color
        Return Color.FromArgb(255, CInt(Stored And &HFFUI), CInt(Stored >> 8 And &HFFUI), CInt(Stored >> 16 And &HFFUI))
    End Function
    Public Shared Function Chosen(Accent As UInt32?, OnTitleBars As Boolean, LightTheme As Boolean) As Color
        ' When there is no accent value, or the accent is not shown on title bars, the result is
        ' white for the light theme and 32,32,32 for the dark theme.
        Return If(OnTitleBars AndAlso Accent IsNot Nothing, FromAccent(Accent.Value), If(LightTheme, Color.White, Color.FromArgb(32, 32, 32)))
    End Function
    Public Shared Function TextOn(Behind As Color) As Color
        ' Uses weighted luminance; for example pure red gives 0.299*255 = 76.2, which is under
        ' 128, so the text is white.
        Return If(0.299 * Behind.R + 0.587 * Behind.G + 0.114 * Behind.B < 128, Color.White, Color.Black)
    End Function
    Public Shared Function Back() As Color
        If Known Then Return Chosen_
        Hook()
        Try
            Dim Accent = Dword(DwmKey, "AccentColor")
            ' A missing ColorPrevalence counts as off, and a missing AppsUseLightTheme counts as
            ' light.
            Dim OnBars = Dword(DwmKey, "ColorPrevalence").GetValueOrDefault(0) <> 0
            Dim LightTheme = Dword(ThemeKey, "AppsUseLightTheme").GetValueOrDefault(1) <> 0
            Chosen_ = Chosen(Accent, OnBars, LightTheme)
            InactiveChosen_ = Chosen(Dword(DwmKey, "AccentColorInactive"), OnBars, LightTheme)
        Catch ex As Exception
            Chosen_ = SystemColors.ActiveCaption
            InactiveChosen_ = SystemColors.InactiveCaption
        End Try
        ' This is set even after a failure, so the registry is not read again until Preferred
        ' resets it.
        Known = True
        Return Chosen_
    End Function
    Public Shared Function InactiveBack() As Color
        ' Called only to fill the inactive cache if it is empty; its return value is ignored.
        Back()
        Return InactiveChosen_
    End Function
    Public Shared Function InactiveTab() As Color
        Return Paled(InactiveBack, TabStrength)
    End Function
    Public Shared Function Text() As Color
        Return TextOn(Back)
    End Function
    Public Shared Function Tab() As Color
        Return Paled(Back, TabStrength)
    End Function
    Public Shared Function TabText() As Color
        Return TextOn(Tab)
    End Function
    Public Shared Function Paled(Original As Color, Strength As Double) As Color
        ' Strength is clamped to the range 0 to 1, where 1 keeps the color and 0 gives white; for
        ' example R=0 at 0.5 gives 127.5, which rounds to 128.
        Dim Paler As Double = Math.Max(0.0, Math.Min(1.0, Strength))
        Return Color.FromArgb(255,
            CInt(Math.Round(255 - (255 - Original.R) * Paler)),
            CInt(Math.Round(255 - (255 - Original.G) * Paler)),
            CInt(Math.Round(255 - (255 - Original.B) * Paler)))
    End Function
    Private Shared Function Dword(Key As String, Name As String) As UInt32?
        Dim Value = Registry.GetValue(Key, Name, Nothing)
        ' A DWORD comes back as a signed Integer, so its bits are reinterpreted to keep values
        ' with the high bit set instead of overflowing; any other type, or a missing value, gives
        ' Nothing.
        If TypeOf Value Is Integer Then Return BitConverter.ToUInt32(BitConverter.GetBytes(CInt(Value)), 0)
        Return Nothing
    End Function
    Private Shared Sub Hook()
        If Hooked Then Exit Sub
        ' The flag is set before subscribing, so a subscription that fails is never retried.
        Hooked = True
        Try
            AddHandler SystemEvents.UserPreferenceChanged, AddressOf Preferred
        Catch ex As Exception
        End Try
    End Sub
    Private Shared Sub Preferred(sender As Object, e As UserPreferenceChangedEventArgs)
        ' Any preference category invalidates the cache and raises Changed.
        Known = False
        RaiseEvent Changed()
    End Sub
End Class
