Imports System.ComponentModel

''' <summary>
''' The Exposure tab of the picture tools: tone, contrast and light of the picture, as the rows of
''' an <see cref="Operation_Exposure" />, with the blending options under them.
''' </summary>
<DesignerCategory("Code")>
Friend NotInheritable Class ExposureSidebar : Inherits AdjustSidebar

    Public Sub New()
        MyBase.New("Exposure", Function() New Operation_Exposure)
        ' Exposure counts in stops with one decimal, so its bar moves in tenths; the others are
        ' whole numbers from -100 to 100.
        Slider("Exposure", 10, 1, "How much brighter or darker, in stops of light.")
        Slider("Contrast", 1, 0, "How far the light and dark tones are pulled apart, or drawn together.")
        Slider("Lights", 1, 0, "How bright the light tones are.")
        Slider("Shadows", 1, 0, "How bright the dark tones are.")
        Slider("White point", 1, 0, "Where white begins: a plus makes more of the picture white.")
        Slider("Black point", 1, 0, "Where black begins: a plus lifts the blacks.")
        Slider("Texture", 1, 0, "How crisp the fine detail is.")
        Slider("Clarity", 1, 0, "How strong the contrast of the middle tones is, over larger patches.")
        Slider("Dehaze", 1, 0, "How much haze is taken away, or added.")
        Finish()
    End Sub

End Class
