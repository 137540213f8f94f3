Imports System.Reflection

''' <summary>
''' What is known of a plugin, whether it loaded or not.
''' A plugin which fails to load is still here, with the reason, so that the list shows why and not silence.
''' </summary>
Public NotInheritable Class PlugInInfo
    Public Sub New(NewFolder As String)
        ' The folder is fixed at making; Name may change later.
        _Folder = NewFolder
        ' Until the plugin gives its own name, the list shows the folder, even for one that failed
        ' to load.
        Name = NewFolder
    End Sub

    ''' <summary>The folder name, where a plugin is taken out and put back.</summary>
    Public ReadOnly Property Folder As String

    ''' <summary>The name the plugin has of itself, or just the folder name.</summary>
    Public Property Name As String

    ''' <summary>The version the plugin has of itself, when it can.</summary>
    Public Property Version As String = ""

    ''' <summary>Why the plugin did not load this time, or nothing if it loaded.</summary>
    Public Property LoadError As String = ""

    ''' <summary>Whether the plugin is to start when the program starts.</summary>
    Public Property Enabled As Boolean

    ''' <summary>Whether the plugin comes with the program rather than being added by someone.</summary>
    Public Property Shipped As Boolean

    ''' <summary>Whether the plugin is a theme, which is read rather than run.</summary>
    Public Property IsTheme As Boolean

    ''' <summary>The library the plugin was taken from, or, for a theme, the document to apply.</summary>
    Public Property LibraryPath As String = ""

    ''' <summary>Whether the plugin can be brought in, by restarting.</summary>
    Public ReadOnly Property Loadable As Boolean
        Get
            ' A theme needs no instance, being read rather than run.
            Return Instance IsNot Nothing OrElse IsTheme
        End Get
    End Property

    ''' <summary>
    ''' Whether the plugin is brought in right now, and so will not start again.
    ''' A theme is running when it is on now, unlike a plugin which is read once.
    ''' </summary>
    Public ReadOnly Property Running As Boolean
        Get
            ' A theme counts as running whenever it is enabled, even though Started was never set.
            Return Started OrElse (IsTheme AndAlso Enabled)
        End Get
    End Property

    ''' <summary>The plugin when it loaded, or Nothing when it did not.</summary>
    Friend Property Instance As IPlugIn

    ''' <summary>The assembly the plugin came from, held on for when it is brought in.</summary>
    Friend Property Origin As Assembly

    ''' <summary>Whether the plugin is brought in right now.</summary>
    Friend Property Started As Boolean
End Class
