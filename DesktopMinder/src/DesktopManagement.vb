Imports System.Runtime.InteropServices

Namespace DesktopManagement

    ''' <summary>
    ''' The shell's virtual desktop manager (Windows 10 and later), made through CoCreateInstance
    ''' with Desktop_Base.CLSID_VirtualDesktopManager. Each call returns an HRESULT, 0 for S_OK.
    ''' The methods stand in the order of the interface's table and must stay so.
    ''' </summary>
    <ComImport, Guid("A5CD92FF-29BE-454C-8D04-D82879FB3F1B"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IVirtualDesktopManager
        <PreserveSig> Function IsWindowOnCurrentVirtualDesktop(TopLevelWindow As IntPtr, <Out> ByRef OnCurrentDesktop As Integer) As Integer
        <PreserveSig> Function GetWindowDesktopId(TopLevelWindow As IntPtr, <Out> ByRef DesktopId As Guid) As Integer
        <PreserveSig> Function MoveWindowToDesktop(TopLevelWindow As IntPtr, ByRef DesktopId As Guid) As Integer
    End Interface

End Namespace
