''' <summary>
''' What a plug-in is to the program: the one public class of its DLL that implements this is
''' made by <see cref="PlugIns"/>, started with its host, asked for its slide-outs, and stopped
''' when the program closes. Its document classes are learned from its assembly.
''' </summary>
Public Interface IPlugIn
    ''' <summary>The name the plug-in has of itself, shown in Settings.</summary>
    ReadOnly Property Name As String
    ''' <summary>Its version, such as 1.4.2.</summary>
    ReadOnly Property Version As String
    ''' <summary>Called once, before its slide-outs are asked for.</summary>
    Sub Start(Host As IPlugInHost)
    ''' <summary>Called once when the program closes, to keep what it must.</summary>
    Sub [Stop]()
    ''' <summary>The panels it offers, each made only when first opened.</summary>
    Function SlideOuts() As IEnumerable(Of SlideOutSpec)
End Interface
