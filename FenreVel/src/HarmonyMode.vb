' Lists seven harmony modes; None is first and is the zero default.
Option Strict On

Public Enum HarmonyMode
    None
    Complementary
    Triadic
    Tetradic
    Monochromatic
    Adjacent
    FreeStyle
End Enum
