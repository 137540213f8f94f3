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

    ''' <summary>
    ''' The shell's automation object (Shell.Application): it opens a folder, or a special folder
    ''' by its CSIDL number, as a Folder.
    ''' </summary>
    <ComImport>
    <Guid("D8F015C0-C278-11CE-A49E-444553540000")>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface Shell

        <DispId(1610743810)>
        Function [NameSpace](<MarshalAs(UnmanagedType.Struct)> vDir As Object) As Folder

    End Interface

    ''' <summary>
    ''' A folder as the shell sees it: its items, one item by name, and the text of any column of
    ''' the Details view for an item (or the column's heading, for no item).
    ''' </summary>
    <ComImport>
    <Guid("BBCBDE60-C3FF-11CE-8350-444553540000")>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface Folder

        <DispId(1610743812)>
        Function Items() As FolderItems

        <DispId(1610743813)>
        Function ParseName(<MarshalAs(UnmanagedType.BStr)> bName As String) As FolderItem

        <DispId(1610743817)>
        Function GetDetailsOf(<MarshalAs(UnmanagedType.Struct)> vItem As Object, iColumn As Integer) As <MarshalAs(UnmanagedType.BStr)> String

    End Interface

End Namespace
#End If
