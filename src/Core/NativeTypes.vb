Imports System.Runtime.InteropServices
Imports System.Text

Namespace Core
  ''' <summary>
  ''' Structures, enumerations and COM interfaces of the Windows API that OS, MainForm and
  ''' ShortcutDialog use.
  ''' </summary>
  Friend NotInheritable Class NativeTypes

    ''' <summary>
    ''' OSVERSIONINFOEXW as GetVersionEx fills it. OSVersionInfoSize must hold the size of the
    ''' structure before the call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Friend Structure OSVERSIONINFOEX
      ''' <summary>
      ''' Marshal.SizeOf of this structure gives the value to store here. Five Integers make 20
      ''' bytes, the inline text 256, then two Shorts, the Short mask and two Bytes, for 284 bytes.
      ''' That is a multiple of 4, so no padding is added.
      ''' </summary>
      Public OSVersionInfoSize As Integer
      Public MajorVersion As Integer
      Public MinorVersion As Integer
      Public BuildNumber As Integer
      Public PlatformId As Integer
      ''' <summary>
      ''' With CharSet.Unicode, ByValTStr holds 128 UTF-16 characters inline. On return the string
      ''' ends at the first null character.
      ''' </summary>
      <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
      Public CSDVersion As String
      Public ServicePackMajor As Short
      Public ServicePackMinor As Short
      ''' <summary>
      ''' The Short and Byte types of these fields must match the native field widths, or
      ''' ProductType and Reserved are read from the wrong offsets.
      ''' </summary>
      Public SuiteMask As SuiteMask
      Public ProductType As ProductType
      Public Reserved As Byte
    End Structure

    ''' <summary>
    ''' Based on Byte so that it fills exactly the one byte of its field in OSVERSIONINFOEX.
    ''' </summary>
    Friend Enum ProductType As Byte
      Workstation = 1
      Domain_Controller = 2
      Server = 3
    End Enum

    ''' <summary>
    ''' Bits of the suite mask. One version can carry several of them, so test a single bit with And
    ''' instead of comparing the whole mask for equality.
    ''' </summary>
    <Flags>
    Friend Enum SuiteMask As Short
      Enterprise = &H2
      DataCenter = &H80
      Personal = &H200
      Blade = &H400
    End Enum

    ''' <summary>
    ''' Only the vertical bar is named. Its value 1 is passed as nBar to the scroll calls.
    ''' </summary>
    Friend Enum ScrollBar
      Vertikal = 1
    End Enum

    ''' <summary>
    ''' UInteger matches the native flags type. None (0) is also what a failed call returns as the
    ''' previous state.
    ''' </summary>
    <Flags>
    Friend Enum Execution_State As UInteger
      None = 0
      System_Required = 1
    End Enum

    ''' <summary>
    ''' IShellLinkW, all methods in the order of its vtable.
    ''' </summary>
    <ComImport, Guid("000214F9-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IShellLink
      ''' <summary>
      ''' COM calls these methods by their slot in the vtable, so the count and order of the methods
      ''' must stay as listed. Each StringBuilder passed in needs a capacity of at least cch
      ''' characters.
      ''' </summary>
      Sub GetPath(<Out, MarshalAs(UnmanagedType.LPWStr)> ByVal pszFile As StringBuilder, ByVal cch As Integer, ByVal pfd As IntPtr, ByVal fFlags As Integer)
      Sub GetIDList(ByRef ppidl As IntPtr)
      Sub SetIDList(ByVal pidl As IntPtr)
      Sub GetDescription(<Out, MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As StringBuilder, ByVal cch As Integer)
      Sub SetDescription(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As String)
      Sub GetWorkingDirectory(<Out, MarshalAs(UnmanagedType.LPWStr)> ByVal pszDir As StringBuilder, ByVal cch As Integer)
      Sub SetWorkingDirectory(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszDir As String)
      Sub GetArguments(<Out, MarshalAs(UnmanagedType.LPWStr)> ByVal pszArgs As StringBuilder, ByVal cch As Integer)
      Sub SetArguments(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszArgs As String)
      Sub GetHotkey(ByRef pwHotkey As Short)
      Sub SetHotkey(ByVal wHotkey As Short)
      Sub GetShowCmd(ByRef piShowCmd As Integer)
      Sub SetShowCmd(ByVal iShowCmd As Integer)
      Sub GetIconLocation(<Out, MarshalAs(UnmanagedType.LPWStr)> ByVal pszIconPath As StringBuilder, ByVal cch As Integer, ByRef piIcon As Integer)
      Sub SetIconLocation(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszIconPath As String, ByVal iIcon As Integer)
      Sub SetRelativePath(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszPathRel As String, ByVal dwReserved As Integer)
      Sub Resolve(ByVal hwnd As IntPtr, ByVal fFlags As Integer)
      Sub SetPath(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFile As String)
    End Interface

    ''' <summary>
    ''' IPersistFile up to Save, with GetClassID of IPersist first in its vtable.
    ''' </summary>
    <ComImport, Guid("0000010B-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IPersistFile
      Sub GetClassID(ByRef pClassID As Guid)
      ''' <summary>
      ''' IsDirty gives its answer as a success code, 0 or 1. PreserveSig hands back that raw result
      ''' instead of dropping it as a plain success.
      ''' </summary>
      <PreserveSig>
      Function IsDirty() As Integer
      Sub Load(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFileName As String, ByVal dwMode As Integer)
      ''' <summary>
      ''' fRemember is marshalled as a 4-byte BOOL.
      ''' </summary>
      Sub Save(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFileName As String, <MarshalAs(UnmanagedType.Bool)> ByVal fRemember As Boolean)
    End Interface

  End Class
End Namespace
