Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' Opens a device by its path (kernel32.dll).
''' </summary>
Friend NotInheritable Class FileIO

#Region "Constants"
    ''' <summary>
    ''' Bit flags combined with Or for dwShareMode, so other handles can keep reading and writing
    ''' the device while this one is open.
    ''' </summary>
    Friend Enum FileShare
        FILE_SHARE_READ = 1
        FILE_SHARE_WRITE = 2
    End Enum

    Friend Enum CreationDisposition
        OPEN_EXISTING = 3
    End Enum

    Friend Enum GenericRights
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
    End Enum

    ''' <summary>
    ''' Int32 copies of the enum values, so they can be passed straight to CreateFile's Int32
    ''' parameters.
    ''' </summary>
    Friend Const FILE_SHARE_READ As Int32 = FileShare.FILE_SHARE_READ
    Friend Const FILE_SHARE_WRITE As Int32 = FileShare.FILE_SHARE_WRITE
    Friend Const OPEN_EXISTING As Int32 = CreationDisposition.OPEN_EXISTING
#End Region

    ''' <summary>
    ''' The device handle closes when the SafeFileHandle is disposed; on failure IsInvalid is True
    ''' and Marshal.GetLastWin32Error gives the cause.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> Friend Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As SafeFileHandle

    End Function

End Class
