''' <summary>
''' Where the Tagger's readings come from and go.  Two things in the
''' programme can be tagged — recordings on disc, and the film playing on
''' the VLC screen — and everything the Tagger does to either of them
''' (read, write, steer the typing of a field, reset) goes through a
''' TagSource.  One surface therefore serves all, and no field of it names
''' what it is tagging.
'''
''' A source is asked six things, and the carrier adds two more which are
''' honest to answer "not here": a cover picture, and a folder.
''' </summary>
Public MustInherit Class TagSource

    ''' <summary>The keys it covers: file paths for recordings, the one
    ''' opening for a film.  A key is whatever addresses this piece in the
    ''' source's own world.</summary>
    Public MustOverride ReadOnly Property Keys As IReadOnlyList(Of String)

    ''' <summary>One line naming what it is tagging, for the box's title
    ''' bar — a filename, or "N recordings".</summary>
    Public MustOverride ReadOnly Property Caption As String

    ''' <summary>Everything read across the keys, merged into the boxes.</summary>
    Public MustOverride Function Merged() As List(Of TagFields.Field)

    ''' <summary>The fields as carried right now for one key.</summary>
    Public MustOverride Function Read(Key As String) As Dictionary(Of String, String)

    ''' <summary>Write the fields for one key.  A false is a silent failure;
    ''' a source that can tell why keeps it in LastFailure.</summary>
    Public MustOverride Function Write(Key As String, Fields As IEnumerable(Of KeyValuePair(Of String, String))) As Boolean

    ''' <summary>Why the last Write failed, when the source can say.</summary>
    Public Overridable ReadOnly Property LastFailure As Exception
        Get
            ' Nothing here means no reason is known, not that no Write failed. A source that never
            ' overrides this gives no reason for any false.
            Return Nothing
        End Get
    End Property

    ''' <summary>Can this key carry a cover picture.  The carrier carries
    ''' only sound files today.</summary>
    Public Overridable ReadOnly Property HasCover As Boolean
        Get
            ' True by default, so a source that cannot carry a picture has to override this to
            ' False, as the script source does.
            Return True
        End Get
    End Property

    ''' <summary>The picture behind a key.</summary>
    Public Overridable Function CoverOf(Key As String) As TagFields.Cover
        ' Nothing is the answer for "no picture", and callers must allow for it on any key.
        Return Nothing
    End Function

    ''' <summary>Lay a picture behind one key.  False is a silent failure.</summary>
    Public Overridable Function SetCover(Key As String, Data As Byte(), Mime As String) As Boolean
        ' The base lays nothing down and answers false, so a source that keeps HasCover True must
        ' override this to store anything.
        Return False
    End Function

    ''' <summary>Take a picture away from one key.  False is a silent failure.</summary>
    Public Overridable Function RemoveCover(Key As String) As Boolean
        ' Likewise nothing is taken away here, and the answer is always false.
        Return False
    End Function

    ''' <summary>Whether the "Guess tags from names" reset is meaningful —
    ''' only a file knows its name is its title.</summary>
    Public Overridable ReadOnly Property GuessesFromNames As Boolean
        Get
            ' Off by default; the file source is the one that turns it on.
            Return False
        End Get
    End Property

    ''' <summary>The folder a key lives in, for fetching a cover away from a
    ''' piece set down in a folder of the carrier; "" when asking is moot.</summary>
    Public Overridable Function FolderOf(Key As String) As String
        ' "" is the "moot" answer. The file source also falls back to it when a path cannot be
        ' parsed.
        Return ""
    End Function

    ''' <summary>The word a field is shown under — "SERIES" for a film's
    ''' ALBUM, say; the name itself when no reason is thought up here.</summary>
    Public Overridable Function Label(Name As String) As String
        ' With no override every field shows under its own name.
        Return Name
    End Function
End Class
