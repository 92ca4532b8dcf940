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
      Public OSVersionInfoSize As Integer
      Public MajorVersion As Integer
      Public MinorVersion As Integer
      Public BuildNumber As Integer
      Public PlatformId As Integer
      <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
      Public CSDVersion As String
      Public ServicePackMajor As Short
      Public ServicePackMinor As Short
      Public SuiteMask As SuiteMask
      Public ProductType As ProductType
      Public Reserved As Byte
    End Structure

    Friend Enum ProductType As Byte
      Workstation = 1
      Domain_Controller = 2
      Server = 3
    End Enum

    <Flags>
    Friend Enum SuiteMask As Short
      Enterprise = &H2
      DataCenter = &H80
      Personal = &H200
      Blade = &H400
    End Enum

    ''' <summary>
    ''' The product types GetProductInfo returns. OS shows the member name with each _ as a space.
    ''' </summary>
    Friend Enum Product As Integer
      Undefined = &H0
      Ultimate = &H1
      Home_Basic = &H2
      Home_Premium = &H3
      Enterprise = &H4
      Home_Basic_N = &H5
      Business = &H6
      Standard_Server = &H7
      Datacenter_Server = &H8
      Small_Business_Server = &H9
      Enterprise_Server = &HA
      Starter = &HB
      Datacenter_Server_Core = &HC
      Standard_Server_Core = &HD
      Enterprise_Server_Core = &HE
      Enterprise_Server_IA64 = &HF
      Business_N = &H10
      Web_Server = &H11
      Cluster_Server = &H12
      Home_Server = &H13
      Storage_Express_Server = &H14
      Storage_Standard_Server = &H15
      Storage_Workgroup_Server = &H16
      Storage_Enterprise_Server = &H17
      Server_for_Small_Business = &H18
      Small_Business_Server_Premium = &H19
      Home_Premium_N = &H1A
      Enterprise_N = &H1B
      Ultimate_N = &H1C
      Web_Server_Core = &H1D
      Medium_Business_Server_Management = &H1E
      Medium_Business_Server_Security = &H1F
      Medium_Business_Server_Messaging = &H20
      Server_Foundation = &H21
      Home_Premium_Server = &H22
      Server_for_Small_Business_without_HyperV = &H23
      Standard_Server_without_HyperV = &H24
      Datacenter_Server_without_HyperV = &H25
      Enterprise_Server_without_HyperV = &H26
      Datacenter_Server_Core_without_HyperV = &H27
      Standard_Server_Core_without_HyperV = &H28
      Enterprise_Server_Core_without_HyperV = &H29
      HyperV_Server = &H2A
      Storage_Express_Server_Core = &H2B
      Storage_Standard_Server_Core = &H2C
      Storage_Workgroup_Server_Core = &H2D
      Storage_Enterprise_Server_Core = &H2E
      Starter_N = &H2F
      Professional = &H30
      Professional_N = &H31
      Small_Business_Server_2011_Essentials = &H32
      Professional_Embedded = &H3A
      Enterprise_Evaluation = &H48
      MultiPoint_Standard_Server = &H4C
      MultiPoint_Premium_Server = &H4D
      Standard_Server_Evaluation = &H4F
      Datacenter_Server_Evaluation = &H50
      Enterprise_N_Evaluation = &H54
      Home_N = &H62
      Home_China = &H63
      Home_Single_Language = &H64
      Home = &H65
      Professional_with_Media_Center = &H67
      Education = &H79
      Education_N = &H7A
      IoT_Core = &H7B
      Enterprise_S = &H7D
      Enterprise_S_N = &H7E
      Enterprise_S_Evaluation = &H81
      Enterprise_S_N_Evaluation = &H82
      Pro_for_Workstations = &HA1
      Pro_for_Workstations_N = &HA2
      Pro_Education = &HA4
      Pro_Education_N = &HA5
      Unlicensed = &HABCDABCD
    End Enum

    Friend Enum ScrollBar
      Vertikal = 1
    End Enum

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
    ''' IPersistFile, with GetClassID of IPersist first in its vtable.
    ''' </summary>
    <ComImport, Guid("0000010B-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IPersistFile
      Sub GetClassID(ByRef pClassID As Guid)
      <PreserveSig>
      Function IsDirty() As Integer
      Sub Load(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFileName As String, ByVal dwMode As Integer)
      Sub Save(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFileName As String, <MarshalAs(UnmanagedType.Bool)> ByVal fRemember As Boolean)
      Sub SaveCompleted(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFileName As String)
      Sub GetCurFile(<MarshalAs(UnmanagedType.LPWStr)> ByRef ppszFileName As String)
    End Interface

  End Class
End Namespace
