''' <summary>
''' The COM mark of an object that may be called from any thread, with no members of its own.
''' Windows calls the completion handler of an audio activation on a thread of its own, and
''' asks for this mark first.
''' </summary>
<System.Runtime.InteropServices.ComImport>
<System.Runtime.InteropServices.Guid("94EA2B94-E9CC-49E0-C0FF-EE64CA8F5B90")>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IAgileObject
End Interface
