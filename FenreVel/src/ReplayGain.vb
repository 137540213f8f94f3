''' <summary>
''' ReplayGain — reads the loudness a track was levelled at, and turns it
''' into a linear gain for playback. The player only multiplies by it,
''' never re-quantises. Opus files may carry R128 levels instead of the
''' classic tags; they are read here as the classic figures.
''' </summary>
Public Module ReplayGain

    ''' <summary>Whose gain the player lets through — off altogether, the
    ''' Track's, the Album's, or Auto (the Track by default; the Album when
    ''' the player is playing an album track).</summary>
    Public Enum Modes
        Off
        Track
        Album
        Auto
    End Enum

    ''' <summary>The largest gain ever rendered in playback, in dB — 20 dB
    ''' is 10x.</summary>
    Private Const MostBoost As Double = 20.0

    ''' <summary>R128 gains are referenced to −23 LUFS, five dB below
    ''' ReplayGain's −18 LUFS.</summary>
    Private Const OpusOffset As Double = 5.0

    ''' <summary>The player's choice. Changed is how anyone who listens
    ''' learns that the mode has been switched.</summary>
    Public Event Changed()
    Private _Mode As Modes = Modes.Auto
    Public Property Mode As Modes
        Get
            Return _Mode
        End Get
        Set(Cued As Modes)
            ' Setting the current mode again raises no Changed.
            If Cued = _Mode Then Exit Property
            _Mode = Cued
            RaiseEvent Changed()
        End Set
    End Property

    ''' <summary>What a file was levelled at — unit figures (gain in dB,
    ''' peaks linear), NaN where the file holds no tag for them.</summary>
    Public NotInheritable Class Tags
        Public TrackGain As Double = Double.NaN
        Public TrackPeak As Double = Double.NaN
        Public AlbumGain As Double = Double.NaN
        Public AlbumPeak As Double = Double.NaN
    End Class

    ''' <summary>Read a file's ReplayGain tags. A file that cannot be read
    ''' comes back empty, and the player simply plays it un-levelled.</summary>
    Public Function Read(FullPath As String) As Tags
        Dim Heard As New Tags
        Try
            Using Decode = TagLib.File.Create(FullPath, TagLib.ReadStyle.None)
                Dim Tag = Decode.Tag
                If Tag Is Nothing Then Return Heard
                Heard.TrackGain = Tag.ReplayGainTrackGain
                Heard.TrackPeak = Tag.ReplayGainTrackPeak
                Heard.AlbumGain = Tag.ReplayGainAlbumGain
                Heard.AlbumPeak = Tag.ReplayGainAlbumPeak
                ' Opus files may store R128 levels rather than the classic tags
                If Double.IsNaN(Heard.TrackGain) Then
                    Dim Xiph = TryCast(Decode.GetTag(TagLib.TagTypes.Xiph, False), TagLib.Ogg.XiphComment)
                    If Xiph IsNot Nothing Then
                        Heard.TrackGain = R128(Xiph, "R128_TRACK_GAIN")
                        Heard.AlbumGain = R128(Xiph, "R128_ALBUM_GAIN")
                    End If
                End If
            End Using
        Catch ex As Exception

        End Try
        Return Heard
    End Function

    Private Function R128(Xiph As TagLib.Ogg.XiphComment, Field As String) As Double
        Dim [Step] As Integer
        If Not Integer.TryParse(Xiph.GetFirstField(Field),
                                Globalization.NumberStyles.Integer,
                                Globalization.CultureInfo.InvariantCulture, [Step]) _
        Then Return Double.NaN
        ' R128 steps are 1/256 dB on a −23 LUFS base, and adding 5 moves them to ReplayGain's
        ' base. For example, −1280 gives −5 + 5 = 0 dB. R128 carries no peaks, so the peaks
        ' stay NaN.
        Return [Step] / 256.0 + OpusOffset
    End Function

    ''' <summary>The linear gain to multiply a sample by, for the file —
    ''' 1 when turned off, unlevelled, or past all reading.</summary>
    Public Function Factor(FullPath As String, AsAlbum As Boolean) As Single
        If _Mode = Modes.Off Then Return 1.0F
        If String.IsNullOrEmpty(FullPath) Then Return 1.0F
        ' Track mode always uses the track gain. Album mode always asks for the album gain,
        ' and Auto asks for it only when AsAlbum is set.
        Return Factor(Read(FullPath), _Mode <> Modes.Track AndAlso (_Mode = Modes.Album OrElse AsAlbum))
    End Function

    ''' <summary>The linear gain to multiply a sample by — the Album's where
    ''' UseAlbum asks it and the tag is there, else the Track's, else the
    ''' Album's; 1 where nothing usable was heard. The boost a quiet
    ''' recording asks is capped so its loudest peak cannot push past 0 dBFS.</summary>
    Public Function Factor(Heard As Tags, UseAlbum As Boolean) As Single
        Dim Gain As Double = Double.NaN, Peak As Double = Double.NaN
        ' A missing preferred gain falls back to the other one, so asking for the album gain
        ' never leaves a track-tagged file unlevelled.
        If UseAlbum AndAlso Not Double.IsNaN(Heard.AlbumGain) Then
            Gain = Heard.AlbumGain : Peak = Heard.AlbumPeak
        ElseIf Not Double.IsNaN(Heard.TrackGain) Then
            Gain = Heard.TrackGain : Peak = Heard.TrackPeak
        ElseIf Not Double.IsNaN(Heard.AlbumGain) Then
            Gain = Heard.AlbumGain : Peak = Heard.AlbumPeak
        End If
        If Double.IsNaN(Gain) OrElse Double.IsInfinity(Gain) Then Return 1.0F
        ' 10^(dB/20) turns decibels into amplitude, with boosts capped at 20 dB. For example,
        ' +6 dB gives about 2.0, −6 dB about 0.5, and +30 dB is held to 10. Cuts are never
        ' capped.
        Dim RawFactor = Math.Pow(10.0, Math.Min(Gain, MostBoost) / MostBoost)
        ' Only boosts are limited, to 1/Peak and never below 1. For example, +6 dB with peak
        ' 0.8 gives 1.25, and a peak of 1 or more gives no boost.
        If RawFactor > 1 AndAlso Not Double.IsNaN(Peak) AndAlso Peak > 0 _
        Then RawFactor = Math.Max(1.0, Math.Min(RawFactor, 1.0 / Peak))
        Return CSng(Math.Max(0.0, RawFactor))
    End Function

End Module
