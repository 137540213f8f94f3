Imports TagLib

Namespace SuperAudio
    ''' <summary>This class tells us what we need about audio files.</summary>
    Public Class Audio
        ''' <summary>An audio file to read.</summary>
        Private MyFile As IO.FileInfo

        ''' <summary>The bit rate from the files properties.</summary>
        Private _BitRate As Integer
        ''' <summary>The audio sample rate in hertz, the pitch resolution of the file.</summary>
        Private _Frequency As Integer
        ''' <summary>The number of audio channels, one for mono, two for stereo.</summary>
        Private _Channels As Short
        ''' <summary>The number of bits each sample is stored expanded in, the resolution ceiling.</summary>
        Private _Bits As Integer
        ''' <summary>True if the file is lossless compressed, not plainly made.</summary>
        Private _Lossless As Boolean

        ''' <summary>Start looking into a named audio file.</summary>
        ''' <param name="aFilename">audio filename to find and read.</param>
        Public Sub New(aFilename As String)
            ' A null or empty name throws from the FileInfo constructor before any reading starts.
            Me.New(New IO.FileInfo(aFilename))
        End Sub

        ''' <summary>Start looking into a File Info containing and audio file.</summary>
        ''' <param name="aFile">audio file to find and read.</param>
        Public Sub New(aFile As IO.FileInfo)
            MyFile = aFile
            ' A missing file leaves every reading at zero or False, so IsReadable is False.
            If MyFile.Exists Then
                Try
                    Using TagFile As File = TagLib.File.Create(aFile.FullName)
                        With TagFile.Properties
                            ' The bit rate is set first and decides IsReadable for the whole
                            ' object.
                            _BitRate = aFile.BitrateOf(TagFile.Properties)
                            _Frequency = .AudioSampleRate
                            _Channels = CShort(.AudioChannels)
                            _Bits = .BitsPerSample
                            _Lossless = aFile.LosslessKind(TagFile.Properties)
                        End With
                    End Using
                Catch ex As Exception
                    ' Only the bit rate is reset on failure. Readings set before the throw keep
                    ' their values, but IsReadable reports False because it rests on the bit rate
                    ' alone.
                    _BitRate = 0
                End Try
            End If
        End Sub

        ''' <summary>Test to make sure we actually know something about this file.</summary>
        ''' <returns>True if we know something about this file.</returns>
        Public ReadOnly Property IsReadable As Boolean
            Get
                ' A file that opened but reported no bit rate counts as unreadable, even with a
                ' sample rate or channel count known.
                Return _BitRate > 0
            End Get
        End Property

        ''' <summary>Test to make sure we actually have this file.</summary>
        ''' <returns>True if we have this file.</returns>
        Public ReadOnly Property Exists As Boolean
            Get
                ' FileInfo caches its existence after the first look, so this shows the state when
                ' first checked unless the FileInfo is refreshed.
                Return MyFile.Exists
            End Get
        End Property

        ''' <summary>This files bit rate.</summary>
        ''' <returns>This files bit rate or 0.</returns>
        Public ReadOnly Property BitRate As Integer
            Get
                Return _BitRate
            End Get
        End Property

        ''' <summary>The audio sample rate in hertz, the pitch resolution of the file, or 0.</summary>
        ''' <returns>This files sample frequency or 0.</returns>
        Public ReadOnly Property Frequency As Integer
            Get
                Return _Frequency
            End Get
        End Property

        ''' <summary>The number of audio channels, one for mono, two for stereo, or 0.</summary>
        ''' <returns>The number of audio channels or 0.</returns>
        Public ReadOnly Property Channels As Short
            Get
                Return _Channels
            End Get
        End Property

        ''' <summary>The number of bits each sample is stored expanded in, or 0.</summary>
        ''' <returns>This files bits per sample or 0.</returns>
        Public ReadOnly Property BitsPerSample As Integer
            Get
                Return _Bits
            End Get
        End Property

        ''' <summary>True if the file is lossless compressed, not plainly made.</summary>
        ''' <returns>True if the file is internally compressed without loss.</returns>
        Public ReadOnly Property IsLossless As Boolean
            Get
                Return _Lossless
            End Get
        End Property

        ''' <summary>This files quality from its bit rate, codec, and bit depth.</summary>
        ''' <returns>This files quality, or unreadable.</returns>
        Public ReadOnly Property Quality As AudioQuality
            Get
                Return _BitRate.QualityOf(_Lossless, _Frequency, _Bits)
            End Get
        End Property

    End Class
End Namespace
