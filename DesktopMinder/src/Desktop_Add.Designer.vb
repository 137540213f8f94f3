Partial Class Desktop_Add
    Inherits DesktopMinder.Desktop_Base

    Private PageTitle As New Label()
    Private Label2 As New Label()
    Private WithEvents cmb_DesktopTitle As New ComboBox()
    Private WithEvents cmd_DeleteDesktop As New Button()
    Private Label3 As New Label()
    Private txt_Description As New TextBox()
    Private Label3a As New Label()
    Private WithEvents txt_DesktopFolderPath As New TextBox()
    Private WithEvents BrowseDesktopFolderPath As New Button()
    Private Label4 As New Label()
    Private WithEvents Picker As New DesktopMinder.BackgroundGroup()
    Private WithEvents cmd_AddDesktop As New Button()
End Class
