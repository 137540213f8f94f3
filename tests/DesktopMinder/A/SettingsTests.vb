Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' The Settings page: its sections and what they keep, the window's colours,
''' starting with Windows as its shell, and F1's help page. Each test runs in a home of its own.
''' </summary>
Public Class SettingsTests

    ''' <summary>
    ''' Opens Settings on the only desktop (Single throws if there are more), waits for it, and
    ''' opens every section so that controls inside them can be found by their text.
    ''' </summary>
    Private Shared Function Opened(Place As Minder) As Document_Settings
        Dim Home As Desktop_General = Place.Desktops().Single()
        Assert.True(Minder.Done(Home.OpenPreferences()))
        Dim Sheet As Document_Settings = Assert.IsType(Of Document_Settings)(Home.ActiveView.CurrentDocument)
        Sheet.OpenAllSections()
        Return Sheet
    End Function

    <Fact>
    Public Sub EverySectionShowsAndWhatIsChangedIsKeptAndPainted()
        Using Place As New Minder()
            ' A colour chosen for the strips paints the window's side strip.
            Place.Window()
            ' The test takes the first name in DesktopColors' list as the strips' colour.
            Dim Strips As String = DesktopColors.Names(0)
            ' The colour before the change, kept to check that Default brings it back.
            Dim Was As Integer = Frame.Strip.StripColor.ToArgb()
            Assert.True(DesktopColors.Change(Strips, Color.Teal))
            ' The new colour reaches the strip only after messages are pumped.
            Assert.True(Minder.Pumped(Function() Frame.Strip.StripColor.ToArgb() = Color.Teal.ToArgb()))
            Dim Sheet As Document_Settings = Opened(Place)
            Dim Page As Control = Place.Desktops().Single().ActiveView
            ' Exactly fourteen sections, and not one has an empty body.
            Assert.Equal(14, Sheet.SectionKeys().Count)
            Assert.All(Sheet.SectionKeys(), Sub(Key) Assert.NotEmpty(Sheet.SectionOf(Key).Body.Controls))
            Minder.Found(Of CheckBox)(Page, "Show extensions").Checked = False
            ' Unticking is written to the preferences file at once, without a save step.
            Assert.Contains("ShowExtensions=False", File.ReadAllText(Preferences.FilePath))
            ' The Colors section shows the colour chosen, and its Default gives Windows' back.
            Assert.Equal(Color.Teal.ToArgb(), Sheet.SectionOf("Colors").Body.Controls.OfType(Of Button)().First().BackColor.ToArgb())
            Minder.Found(Of Button)(Sheet.SectionOf("Colors").Body, "Default").PerformClick()
            Assert.True(Minder.Pumped(Function() Frame.Strip.StripColor.ToArgb() = Was))
            Assert.False(DesktopColors.IsChanged(Strips))
        End Using
    End Sub

    <Fact>
    Public Sub TheShellTickStartsWithWindowsAsTheShellAndUntickingLetsGo()
        Using Place As New Minder()
            ' The settings open in this same view, so it is searched for their check boxes by
            ' text.
            Dim Page As Control = Place.Desktops().Single().ActiveView
            Opened(Place)
            Dim Starts As CheckBox = Minder.Found(Of CheckBox)(Page, "Start with Windows")
            Try
                Minder.Found(Of CheckBox)(Page, "Make Desktop Minder the Windows shell").Checked = True
                Assert.True(WindowsStartup.IsInStartup())
                Assert.True(ShellDetection.IsRegisteredShell())
                Assert.True(Starts.Checked)
            Finally
                Starts.Checked = False
            End Try
            Assert.False(WindowsStartup.IsInStartup())
            Assert.False(ShellDetection.IsRegisteredShell())
        End Using
    End Sub

    <Fact>
    Public Sub F1AsksForTheHelpPageOfWhatHasTheFocus()
        Dim Was As String = Environment.GetEnvironmentVariable("DM_HELPBASE")
        ' The help base is pointed at a local address and put back in Finally, even when the test
        ' fails.
        Environment.SetEnvironmentVariable("DM_HELPBASE", "http://127.0.0.1:9/help/")
        Try
            Using Place As New Minder()
                Dim Sheet As Document_Settings = Opened(Place)
                Minder.Found(Of Button)(Sheet.SectionOf("Search").Body, "New...").Focus()
                Assert.True(Place.Window().Pressed(Keys.F1))
                ' The address is the base, then the page's name, then the focused control's
                ' section after #.
                Assert.Equal("http://127.0.0.1:9/help/Settings#Search", Document_Help.Wanted)
            End Using
        Finally
            Environment.SetEnvironmentVariable("DM_HELPBASE", Was)
        End Try
    End Sub

    ''' <summary>
    ''' Judge says the notes are due when its flag is set or the version run before differs. An
    ''' empty or equal earlier version with the flag unset is not due.
    ''' </summary>
    <Fact>
    Public Sub WhatHasChangedIsDueOnlyWhenTheVersionDiffersFromTheOneRunBefore()
        Dim Kept As New List(Of String)
        Assert.False(WhatsChanged.Judge("2026.12.15", False, "", AddressOf Kept.Add))
        Assert.True(WhatsChanged.Judge("2026.12.15", True, "", AddressOf Kept.Add))
        Assert.True(WhatsChanged.Judge("2026.12.15", False, "2026.11.01", AddressOf Kept.Add))
        Assert.False(WhatsChanged.Judge("2026.12.15", False, "2026.12.15", AddressOf Kept.Add))
        ' Kept ends with four entries across the four calls.
        Assert.Equal(4, Kept.Count)
    End Sub

End Class
