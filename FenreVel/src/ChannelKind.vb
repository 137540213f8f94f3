' Lists the three channel kinds: picture, sound and subtitles.
Option Strict On
Public Enum ChannelKind
    Picture
    Sound
    Subtitles
End Enum
