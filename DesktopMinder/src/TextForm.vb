''' <summary>
''' The four forms a text document can have, which TextConversion converts between, in
''' the order its Convert to menu lists them.
''' </summary>
Public Enum TextForm
    ''' <summary>Plain text (.txt).</summary>
    Plain
    ''' <summary>Rich text (.rtf).</summary>
    Rich
    ''' <summary>A web page (.html).</summary>
    Page
    ''' <summary>A site page (.aspx).</summary>
    Aspx
End Enum
