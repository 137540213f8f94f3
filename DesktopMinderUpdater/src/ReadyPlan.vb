Option Explicit On
Option Strict On

Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' What is found to be new and to be put in place, and what is to be taken
''' away, laid out: the exact version, its time and that of its making, each
''' file that is new together with the time and hash it has in the list, and
''' the names of the Updater's own components.
'''
''' Once the list is read, this is the record of what shall next be put in
''' place, so that what is put in place is what was fetched, even if the list
''' has changed since.
''' </summary>
Public NotInheritable Class ReadyPlan

    ''' <summary>
    ''' These options are used both to write the plan and to read it back.
    ''' </summary>
    Private Shared ReadOnly Options_ As New JsonSerializerOptions() With {.WriteIndented = True}

    Public Property Version As String = ""
    Public Property Built As DateTime
    Public Property Made As DateTime
    Public Property Files As New List(Of PlannedFile)
    ' Files that are to be taken away.
    Public Property Remove As New List(Of String)
    Public Property UpdaterNames As New List(Of String)

    ''' <summary>How much is brought down, so as to responsibly ask for how much
    ''' more room on the disk.</summary>
    Public Property DownloadedBytes As Long


    Public Function ToJson() As String
        Return JsonSerializer.Serialize(Me, Options_)
    End Function

    ''' <summary>The plan read back, or Nothing if it cannot be read.</summary>
    Public Shared Function FromJson(Text As String) As ReadyPlan
        ' Any failure to read, including a plan that is JSON null, gives Nothing, and /apply
        ' treats that as nothing waiting.
        Try : Return JsonSerializer.Deserialize(Of ReadyPlan)(Text, Options_) : Catch : Return Nothing : End Try
    End Function

    ''' <summary>Whether any file to be put in place belongs to one of the
    ''' Updater's own components; if so, the Updater goes before all else.</summary>
    Public Function ChangesUpdater() As Boolean
        ' Component names are matched exactly, letter case included.
        Return Files.Any(Function(F) UpdaterNames.Contains(F.Component))
    End Function

End Class

''' <summary>What of a piece is to be set down, and of what sort it is.</summary>
Public NotInheritable Class PlannedFile

    Public Property Path As String = ""
    Public Property Size As Long
    Public Property Sha256 As String = ""

    ''' <summary>The time written down for the file in the list.</summary>
    Public Property Written As DateTime
    Public Property Component As String = ""

End Class

''' <summary>What is remembered of the copy in place between runs.</summary>
Public NotInheritable Class InstallState

    ''' <summary>The times of the list and of the build last put in place, so
    ''' that the same list can be seen to have been put in place already.</summary>
    Public Property LastMade As DateTime
    Public Property LastBuilt As DateTime

    ''' <summary>The version put in place when made, for show to the user.</summary>
    Public Property Version As String = ""

    Public Property Applied As New List(Of String)
    ''' <summary>
    ''' When created here, the keys ignore letter case.
    ''' </summary>
    Public Property Hashes As New Dictionary(Of String, SeenHash)(StringComparer.OrdinalIgnoreCase)

End Class
