Imports System.Runtime.InteropServices
Imports TelviZa.Core.NativeTypes

Namespace Core
  ''' <summary>
  ''' Windows API calls of OS, MainForm, ChartControl and WaitControl. OS and ChartControl make
  ''' theirs only on the .NET Framework. The members MainForm and WaitControl call under Mono too
  ''' wrap their DLL call: where the Windows DLL or entry point is missing (Mono on Linux), the call
  ''' does nothing and gives the value a failed call gives, so the caller goes on as before.
  ''' </summary>
  Friend NotInheritable Class NativeMethods

    Private Const WM_SETREDRAW As Integer = &HB
    Private Const MIIM_FTYPE As Integer = &H100
    Private Const MFT_RIGHTJUSTIFY As Integer = &H4000

    <StructLayout(LayoutKind.Sequential)>
    Private Structure MENUITEMINFO
      Public cbSize As Integer
      Public fMask As Integer
      Public fType As Integer
      Public fState As Integer
      Public wID As Integer
      Public hSubMenu As IntPtr
      Public hbmpChecked As IntPtr
      Public hbmpUnchecked As IntPtr
      Public dwItemData As IntPtr
      Public dwTypeData As IntPtr
      Public cch As Integer
      Public hbmpItem As IntPtr
    End Structure

    ''' <summary>
    ''' True for the two exceptions a P/Invoke throws when its DLL or entry point is not there.
    ''' </summary>
    Private Shared Function IsMissing(ByVal ex As Exception) As Boolean
      Return TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
    End Function

    ''' <summary>
    ''' Without user32, min and max stay as given (0 for MainForm), so the log counts as scrolled
    ''' to the bottom.
    ''' </summary>
    Friend Shared Function GetScrollRange(ByVal hWnd As IntPtr, ByVal nBar As ScrollBar, ByRef min As Integer, ByRef max As Integer) As Boolean
      Try
        Return Win32GetScrollRange(hWnd, nBar, min, max)
      Catch ex As Exception When IsMissing(ex)
        Return False
      End Try
    End Function

    Friend Shared Function GetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As ScrollBar) As Integer
      Try
        Return Win32GetScrollPos(hWnd, nBar)
      Catch ex As Exception When IsMissing(ex)
        Return 0
      End Try
    End Function

    ''' <summary>
    ''' Returns the previous state; None when the call failed or is not there.
    ''' </summary>
    Friend Shared Function SetThreadExecutionState(ByVal esFlags As Execution_State) As Execution_State
      Try
        Return Win32SetThreadExecutionState(esFlags)
      Catch ex As Exception When IsMissing(ex)
        Return Execution_State.None
      End Try
    End Function

    ''' <summary>
    ''' Moves a top-level item of the form's MainMenu to the right end of the menu bar. Hidden
    ''' items have no place in the native menu, so the position counts only visible items.
    ''' </summary>
    Friend Shared Sub RightAlignMenuItem(ByVal Form As Form, ByVal Item As MenuItem)
      Dim Position As Integer = Item.Parent.MenuItems.Cast(Of MenuItem)().TakeWhile(Function(m) m IsNot Item).Count(Function(m) m.Visible)
      Dim Info As New MENUITEMINFO With {.cbSize = Marshal.SizeOf(GetType(MENUITEMINFO)), .fMask = MIIM_FTYPE}
      Try
        If Win32GetMenuItemInfo(Item.Parent.Handle, Position, True, Info) Then
          Info.fType = Info.fType Or MFT_RIGHTJUSTIFY
          Win32SetMenuItemInfo(Item.Parent.Handle, Position, True, Info)
          Win32DrawMenuBar(Form.Handle)
        End If
      Catch ex As Exception When IsMissing(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Stops the control from redrawing until EndUpdate.
    ''' </summary>
    Friend Shared Sub BeginUpdate(ByVal Control As Control)
      Try
        Win32SendMessage(Control.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
      Catch ex As Exception When IsMissing(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Lets the control redraw again and repaints it with its children.
    ''' </summary>
    Friend Shared Sub EndUpdate(ByVal Control As Control)
      Try
        Win32SendMessage(Control.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
      Catch ex As Exception When IsMissing(ex)
      End Try
      Control.Invalidate(True)
    End Sub

#Region "DLL calls"

    <DllImport("kernel32.dll", EntryPoint:="GetVersionExW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function GetVersionEx(ByRef osVersionInfo As OSVERSIONINFOEX) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function GetProductInfo(ByVal dwOSMajorVersion As Integer, ByVal dwOSMinorVersion As Integer, ByVal dwSpMajorVersion As Integer, ByVal dwSpMinorVersion As Integer, ByRef pdwReturnedProductType As Product) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetScrollRange", SetLastError:=True)>
    Private Shared Function Win32GetScrollRange(ByVal hWnd As IntPtr, ByVal nBar As ScrollBar, ByRef lpMinPos As Integer, ByRef lpMaxPos As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetScrollPos", SetLastError:=True)>
    Private Shared Function Win32GetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As ScrollBar) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetThreadExecutionState", SetLastError:=True)>
    Private Shared Function Win32SetThreadExecutionState(ByVal esFlags As Execution_State) As Execution_State
    End Function

    <DllImport("user32.dll")>
    Friend Shared Function GetActiveWindow() As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetMenuItemInfoW", SetLastError:=True)>
    Private Shared Function Win32GetMenuItemInfo(ByVal hMenu As IntPtr, ByVal uItem As Integer, <MarshalAs(UnmanagedType.Bool)> ByVal fByPosition As Boolean, ByRef lpmii As MENUITEMINFO) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetMenuItemInfoW", SetLastError:=True)>
    Private Shared Function Win32SetMenuItemInfo(ByVal hMenu As IntPtr, ByVal uItem As Integer, <MarshalAs(UnmanagedType.Bool)> ByVal fByPosition As Boolean, ByRef lpmii As MENUITEMINFO) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="DrawMenuBar", SetLastError:=True)>
    Private Shared Function Win32DrawMenuBar(ByVal hWnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Private Shared Function Win32SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

#End Region

  End Class
End Namespace
