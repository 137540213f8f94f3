' Base for documents that play a file in a MediaScreen rather than edit it, so they are never
' dirty, saving does nothing and Play is the only mode. PresentFile hooks the screen's Sounding
' event, and when playback starts OnSounding pauses the jukebox and passes this document and
' Silenced to Sound. Dispose tells Sound this document is gone and stops the screen.
Imports FenreVel

Public MustInherit Class Document_Media
    Inherits Document_Base

    ''' <summary>
    ''' Nothing until BuiltDisplay runs; until then PresentFile returns False.
    ''' </summary>
    Protected Screen_ As MediaScreen

    Public Overrides ReadOnly Property HoldsFile() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function BuiltDisplay() As Control
        Screen_ = New MediaScreen
        Screen_.AutoPlay = False
        Screen_.NoCover = Artwork.ForMusic()
        Return Screen_
    End Function

    'two sounds at one time between here and the music bay leaves two
    'tracks at war, so what sounds here silences the bay, and quietens
    Private Sub OnSounding()
        Try
            ' Skipped when no jukebox exists; a failure to pause is ignored so playback here goes
            ' on.
            Jukebox.Existing?.Pause()
        Catch
        End Try
        Sound.Began(Me, AddressOf Silenced)
    End Sub

    Private Sub Silenced()
        Try
            Screen_?.Quiet()
        Catch
        End Try
    End Sub

    Public Overrides Sub Quieten()
        Try
            Screen_?.Quiet()
        Catch
        End Try
    End Sub

    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        If NewItem Is Nothing Then Return Task.FromResult(False)
        Return PresentFile(NewItem.FullName)
    End Function

    Protected Function PresentFile(FullPath As String) As Task(Of Boolean)
        If Screen_ Is Nothing Then Return Task.FromResult(False)

        ' Removing before adding keeps exactly one handler, however many files are presented.
        RemoveHandler Screen_.Sounding, AddressOf OnSounding
        AddHandler Screen_.Sounding, AddressOf OnSounding
        Return Task.FromResult(Screen_.Present(FullPath))
    End Function

    Public Overrides ReadOnly Property SupportedModes() As DocumentMode()
        Get
            Return {DocumentMode.Play}
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultMode() As DocumentMode
        Get
            Return DocumentMode.Play
        End Get
    End Property

    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Nothing is ever written, so saving always succeeds.
    ''' </summary>
    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Unregisters from Sound and stops playback before the base disposes.
            Sound.Gone(Me)
            Screen_?.Quiet()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
