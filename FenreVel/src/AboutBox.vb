''' <summary>Structured About dialog. Usage:
''' <code>
''' Using About As New FenreVel.AboutBox
'''    About.AppName    = "Sample App"
'''    About.AppVersion = LibVersion.GetLibraryVersion()
'''    About.Copyright  = "by Example Author"
'''    About.PoweredBy  = "Powered by Norbenia core engine"
'''    ' About.LogoPath  = My.Application.Info.DirectoryPath &amp; "\logo.png"
'''    About.ShowDialog(Me)
''' End Using
''' </code></summary>
''' <remarks><para>The ‘AppVersion’ property may be given a version in the form YYYY.MM.DD.
''' If it equals the build date and the build was made today, the build time is appended.</para>
''' <para>Otherwise the build date and time are shown on a line of their own.</para></remarks>
Public Class AboutBox
    Inherits Form
#Region "Private variables"
    Private _AppName As String = ""
    Private _Version As String = ""
    Private _Copyright As String = ""
    Private _PoweredBy As String = ""
    Private _LogoPath As String = ""
    Private _BackgroundColor As Color = Color.White
    Private ReadOnly Tips As New System.Windows.Forms.ToolTip
#End Region

    '''<summary>Gets the file path that relates to the current app.</summary>
    ''' <remarks>Several methods are tried in turn; the first one that names an existing file wins.</remarks>
    Public Shared Function RunningFrom() As String
        ' These are tried in this order. GetEntryAssembly may return Nothing, so "?." turns that
        ' case into a skipped blank.
        Dim Guessing As Func(Of String)() = _
            {Function() System.Windows.Forms.Application.ExecutablePath, _
             Function() System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName, _
             Function() Reflection.Assembly.GetEntryAssembly()?.Location}
        For Each Method As Func(Of String) In Guessing
            Try
                Dim App As String = Method()
                If String.IsNullOrWhiteSpace(App) Then Continue For
                If IO.File.Exists(App) Then Return App
            Catch ex As Exception
            End Try
        Next
        ' An empty string means no method found the file, and callers test for "".
        Return ""
    End Function

    '''<summary>Returns the last write time of the current process’s executable file.</summary>
    Public Shared Function Built() As DateTime
        Try
            Dim App As String = RunningFrom()
            If App = "" Then Return Nothing
            ' This is local time, which matches the comparison with DateTime.Today in Stamped.
            Return IO.File.GetLastWriteTime(App)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    '''<summary>Returns a string that represents the specified date in long date format.</summary>
    ''' <param name="When">Some date and time.</param>
    ''' <remarks>The day name is removed from the current culture’s long date pattern.
    ''' If nothing usable is left, the standard “D” format is used.</remarks>
    Public Shared Function Dated(ByVal [When] As Date) As String
        Try
            Dim Prototype As String = _
                System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern
            ' "dddd" must be removed before "ddd", or a stray "d" would be left behind and read as
            ' the day number.
            For Each Level In {"dddd", "ddd"}
                Prototype = Prototype.Replace(Level, "")
            Next
            ' This clears the separators left by the day name, so "dddd, MMMM d, yyyy" becomes
            ' "MMMM d, yyyy".
            Prototype = Prototype.Trim.Trim(","c, " "c).Trim
            Do While Prototype.Contains("  ")
                Prototype = Prototype.Replace("  ", " ")
            Loop
            Prototype = Prototype.Replace(" ,", ",")
            ' An empty custom format would fall back to the general format, which is why "D" is
            ' used here.
            If Prototype = "" Then Return [When].ToString("D")
            Return [When].ToString(Prototype)
        Catch ex As Exception
            Return [When].ToString("D")
        End Try
    End Function
    Public Shared Function VersionText(ByVal VersionNumber As String) As String
        Dim Version As String = If(VersionNumber = "", "", "Version " & VersionNumber)
        Dim [Date] As DateTime = Built()
        ' Built signals an unknown build time by returning Nothing, which is DateTime's default
        ' value, so this test catches every failure case.
        If [Date] = Nothing Then
            Return If(Version = "", "Version unknown", Version)
        Else
            Dim Built As String = "built " & Dated([Date]) & " (" & [Date].ToString("t") & ")"
            ' A version written as yyyy.MM.dd that matches the build date gets no separate "built"
            ' line. The build time is appended only for a build made today, so on any other day
            ' just "Version …" is shown.
            If Version <> "" AndAlso VersionNumber = [Date].ToString("yyyy.MM.dd") Then Return Stamped(Version, [Date])
            If Version = "" Then Return Built
            Return Version & vbNewLine & Built
        End If
    End Function
    Public Shared Function LibraryText() As String
        Dim Version As String = LibVersion.GetLibraryVersion()
        Dim [Date] As DateTime = LibVersion.LibraryBuilt()
        Dim Said As String = "FenreVel " & Version
        ' The build time is added only when the library version equals its build date as
        ' yyyy.MM.dd.
        If [Date] = Nothing OrElse Version <> [Date].ToString("yyyy.MM.dd") Then Return Said
        Return Stamped(Said, [Date])
    End Function
    Private Shared Function Stamped(ByVal Said As String, ByVal [When] As DateTime) As String
        ' The text is returned unchanged unless the build date is today.
        If [When].Date <> DateTime.Today Then Return Said
        Return Said & " built " & [When].ToString("t")
    End Function

    Private Sub AboutBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Properties are read only here, so they must be set before ShowDialog. Later changes are
        ' not shown.
        Me.BackColor = _BackgroundColor
        Me.Text = "About " & _AppName
        lbl_AppName.Text = _AppName
        lbl_Version.Text = VersionText(_Version)
        Try
            Dim App As String = RunningFrom()
            ' The tooltip reveals the full executable path.
            If App <> "" Then Tips.SetToolTip(lbl_Version, App)
        Catch ex As Exception
        End Try
        lbl_Copyright.Text = _Copyright
        lbl_PoweredBy.Text = _PoweredBy
        lbl_PoweredBy.Visible = _PoweredBy.Length > 0
        Try
            ' A missing or unreadable logo leaves the picture blank rather than failing the
            ' dialog.
            If _LogoPath.Length > 0 AndAlso System.IO.File.Exists(_LogoPath) Then
                pic_Logo.Image = System.Drawing.Image.FromFile(_LogoPath)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Hidden keeps the designer from writing these values into InitializeComponent.
    ''' </summary>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property AppName() As String
        Get
            Return _AppName
        End Get
        Set(ByVal value As String)
            _AppName = value
        End Set
    End Property
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property AppVersion() As String
        Get
            Return _Version
        End Get
        Set(ByVal value As String)
            _Version = value
        End Set
    End Property
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Copyright() As String
        Get
            Return _Copyright
        End Get
        Set(ByVal value As String)
            _Copyright = value
        End Set
    End Property
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property PoweredBy() As String
        Get
            Return _PoweredBy
        End Get
        Set(ByVal value As String)
            _PoweredBy = value
        End Set
    End Property
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property LogoPath() As String
        Get
            Return _LogoPath
        End Get
        Set(ByVal value As String)
            _LogoPath = value
        End Set
    End Property
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property BackgroundColor() As Color
        Get
            Return _BackgroundColor
        End Get
        Set(ByVal value As Color)
            _BackgroundColor = value
        End Set
    End Property
End Class
