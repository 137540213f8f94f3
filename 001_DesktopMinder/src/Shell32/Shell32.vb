Imports DesktopMinder
Imports System.Reflection
Imports System.Runtime.InteropServices
#If NET481 Then
Imports Shell32
#Else
Namespace Global.Shell32

    ''' <summary>
    ''' These interfaces are declared here only when not building for NET481; that build imports the
    ''' Shell32 library instead.
    ''' </summary>
    <ComImport>
    <Guid("744129E0-CBE5-11CE-8350-444553540000")>
    Public interface FolderItems
        Inherits IEnumerable

        ''' <summary>
        ''' Dispatch id -4 is the standard COM enumerator id; the custom marshaler turns its
        ''' enumerator into an IEnumerator so For Each works.
        ''' </summary>
        <DispId(-4)>
        Shadows Function GetEnumerator() As <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> IEnumerator

    End Interface

    <ComImport>
    <Guid("FAC32C80-CBE4-11CE-8350-444553540000")>
    <DefaultMember("Name")>
    Public interface FolderItem

        ''' <summary>
        ''' Dispatch id 0 is the default member, which matches DefaultMember("Name").
        ''' </summary>
        <DispId(0)>
        Property Name As <MarshalAs(UnmanagedType.BStr)> String

        <DispId(1610743812)>
        ReadOnly Property Path As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(1610743817)>
        ReadOnly Property IsFileSystem As Boolean

        ''' <summary>
        ''' The name of the application used to open the file (for example, Text Document is used for a text file). If no application is associated with the file type, Type returns to Folder or File Folder; and if the folder item is not a file system folder, Type returns to System Folder.
        ''' </summary>
        <DispId(1610743822)>
        ReadOnly Property Type As <MarshalAs(UnmanagedType.BStr)> String

    End Interface

End Namespace
#End If
