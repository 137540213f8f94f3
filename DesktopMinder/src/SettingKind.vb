''' <summary>
''' What kind of thing a <see cref="Setting"/> is. A length is a number measured in the app's
''' units, told apart by Setting.IsLength, so Length names the same kind as Number.
''' </summary>
Public Enum SettingKind
    Number
    Color
    Flag
    Length = Number
End Enum
