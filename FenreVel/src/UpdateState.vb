Option Strict On

''' <summary>
''' Newer is 0, so an unset state reads as Newer, not Current.
''' </summary>
Public Enum UpdateState
    Newer
    Current
    NotPosted  ' AnyVersion can't find a version at all
    Unreachable  ' AnyVersion could not connect to the Internet
    Unreadable  ' AnyVersion found an unreadable version file
    Unsigned  ' The version file was not signed
End Enum
