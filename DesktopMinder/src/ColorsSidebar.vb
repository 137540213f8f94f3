Imports System.ComponentModel

''' <summary>
''' The Colors tab of the picture tools: channels, hue and saturation, brightness, contrast and
''' gamma, as the rows of an <see cref="Operation_Colors" />, with the blending options under them.
''' </summary>
<DesignerCategory("Code")>
Friend NotInheritable Class ColorsSidebar : Inherits AdjustSidebar

    Public Sub New()
        MyBase.New("Colors", Function() New Operation_Colors)
        Slider("Red", 1, 0, "How much red there is, in percent of what there was.")
        Slider("Green", 1, 0, "How much green there is, in percent of what there was.")
        Slider("Blue", 1, 0, "How much blue there is, in percent of what there was.")
        Slider("Hue", 1, 0, "How far every colour is turned round the colour wheel, in degrees.")
        Slider("Saturation", 1, 0, "How strong the colours are: at -100 the picture is gray.")
        Slider("Vibrance", 1, 0, "How strong the dull colours are, leaving the strong ones be.")
        Slider("Lightness", 1, 0, "How light the colours are, in percent of what they were.")
        Slider("Polarization", 1, 0, "How far the colours are pushed apart from each other.")
        Slider("Brightness", 1, 0, "How much brighter or darker the whole picture is.")
        Slider("Contrast", 1, 0, "How far the light and dark tones are pulled apart, or drawn together.")
        Tick("Automatic contrast", "Stretch the tones so the darkest is black and the lightest white.")
        Slider("Gamma", 1, 0, "How bright the middle tones are, in percent.")
        ' The choice is kept as its index, which is the index into GammaModes.
        Choice("Gamma mode", "Gamma of", Operation_Colors.GammaModes, "Which channel the gamma works on; Normal is all of them.")
        Tick("Preserve colors", "Keep the colours as they were while the gamma changes the light.")
        Finish()
    End Sub

End Class
