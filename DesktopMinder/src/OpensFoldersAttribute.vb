''' <summary>Marks a class as one that opens folders.</summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class OpensFoldersAttribute
    Inherits Attribute
End Class
