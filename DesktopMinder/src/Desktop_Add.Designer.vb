Partial Class Desktop_Add
    Inherits DesktopMinder.Desktop_Base

    Private PageTitle As New Label()
    Private TitleLabel As New Label()
    Private WithEvents cmb_DesktopTitle As New ComboBox()
    Private WithEvents cmd_DeleteDesktop As New Button()
    Private DescriptionLabel As New Label()
    Private txt_Description As New TextBox()
    Private FolderLabel As New Label()
    Private WithEvents txt_DesktopFolderPath As New TextBox()
    Private WithEvents BrowseDesktopFolderPath As New Button()
    Private PictureLabel As New Label()
    Private WithEvents Picker As New DesktopMinder.BackgroundGroup()
    Private WithEvents cmd_AddDesktop As New Button()
End Class
