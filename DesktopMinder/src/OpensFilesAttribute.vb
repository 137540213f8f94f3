''' <summary>Marks a class as one that opens files.</summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class OpensFilesAttribute
    Inherits Attribute
End Class
