' Declares four scheme slots and six scheme kinds, including Custom.
Option Strict On

Public Enum SchemeSlot
    Primary
    Secondary
    Tertiary
    Complement
End Enum

Public Enum SchemeKind
    Monochromatic
    Adjacent
    Complementary
    Triadic
    Tetradic
    Custom
End Enum
