' Finds the main window of a running process named by Theirs, makes a WinForms dialog owned by it,
' and centres the dialog over that window. Minder supplies the handle, and Under checks it before
' setting ownership and calling Middle. Failures give IntPtr.Zero or False instead of throwing.
Imports System.Runtime.InteropServices

Public NotInheritable Class Attached

  Private Const Theirs As String = "Desktop Minder"

  ''' <summary>
  ''' Used as SetWindowLongPtr's index, this sets a top-level window's owner.
  ''' </summary>
  Private Const GWLP_HWNDPARENT As Integer = -8

  <DllImport("user32.dll", EntryPoint:="SetWindowLongPtrW", SetLastError:=True)>
  Private Shared Function SetWindowLongPtr(Window As IntPtr, Index As Integer, Value As IntPtr) As IntPtr
  End Function
  <DllImport("user32.dll", EntryPoint:="GetWindowRect", SetLastError:=True)>
  Private Shared Function GetWindowRect(Window As IntPtr, ByRef Into As RECT) As Boolean
  End Function
  <DllImport("user32.dll", EntryPoint:="IsWindow")>
  Private Shared Function IsWindow(Window As IntPtr) As Boolean
  End Function
  Private Structure RECT
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
  End Structure

  Private Sub New()
  End Sub


  ''' <summary>
  ''' Desktop Minder's main window, for a dialog to stand over; IntPtr.Zero when Desktop Minder is
  ''' not running or shows no window.
  ''' </summary>
  Public Shared Function Minder() As IntPtr
    Try
      ' The first matching process with a non-zero main window wins; an exception while listing
      ' falls through to IntPtr.Zero.
      For Each Running As Process In Process.GetProcessesByName(Theirs)
        If Running.MainWindowHandle <> IntPtr.Zero Then Return Running.MainWindowHandle
      Next
    Catch NotListed As Exception
    End Try
    Return IntPtr.Zero
  End Function

  Public Shared Function Under(Box As Form,
                               Owner As IntPtr) As Boolean
    If Box Is Nothing OrElse Owner = IntPtr.Zero Then Return False
    Try
      If Not IsWindow(Owner) Then Return False
      ' Reading Box.Handle would create the handle, so a form whose handle does not yet exist is
      ' refused.
      If Not Box.IsHandleCreated Then Return False
      SetWindowLongPtr(Box.Handle, GWLP_HWNDPARENT, Owner)
      Middle(Box, Owner)
      Return True
    Catch AccessDenied As Exception
      Return False
    End Try
  End Function

  Private Shared Sub Middle(Box As Form,
                            Owner As IntPtr)
    Dim Outline As RECT
    Try
      If Not GetWindowRect(Owner, Outline) Then Return
      ' With integer division, owner Left 100 and Right 900 with a Box width of 300 give 100 +
      ' (800 - 300) \ 2 = 350.
      Dim CenterX As Integer =
          Outline.Left + (Outline.Right - Outline.Left - Box.Width) \ 2
      Dim CenterY As Integer =
          Outline.Top + (Outline.Bottom - Outline.Top - Box.Height) \ 2
      Dim Screen As Rectangle = System.Windows.Forms.Screen.FromHandle(Owner).WorkingArea
      ' This keeps the box inside the owner's screen working area, so with a Right of 1000, X is
      ' at most 700.
      CenterX = Math.Max(Screen.Left, Math.Min(CenterX, Screen.Right - Box.Width))
      CenterY = Math.Max(Screen.Top, Math.Min(CenterY, Screen.Bottom - Box.Height))
      ' Manual makes the form keep the Location that follows.
      Box.StartPosition = FormStartPosition.Manual
      Box.Location = New Point(CenterX, CenterY)
    Catch Unplaced As Exception
    End Try
  End Sub

End Class
