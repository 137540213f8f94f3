Imports FenreVel
''' <summary>Marks a class as one that opens a file kind or an extension; may be applied more than once.</summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=True, Inherited:=False)>
Public NotInheritable Class OpensAttribute
    Inherits Attribute
    ''' <summary>
    ''' Each instance sets only one of Kind and Extension; the other keeps this default.
    ''' </summary>
    Public ReadOnly Property Kind As FenreVel.FileKind = Nothing
    Public ReadOnly Property Extension As String = ""
    ' Granted either by file kind or by extension, one of the two.
    Public Sub New(NewKind As FenreVel.FileKind)
        Me.Kind = NewKind
    End Sub
    Public Sub New(NewExtension As String)
        ' Stored as Suffix returns it, not as passed.
        Me.Extension = Document_Type_Registry.Suffix(NewExtension)
    End Sub
End Class
