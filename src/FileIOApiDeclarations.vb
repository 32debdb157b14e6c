Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' kernel32 declarations for opening the device and for report I/O. Handles are held as Int32.
''' </summary>
Public Class FileIOApiDeclarations

    ''' <summary>
    ''' InputReport.Read needs the read handle opened with this flag, while OutputReport.Write
    ''' passes no OVERLAPPED and so needs a handle opened without it.
    ''' </summary>
    Public Const FILE_FLAG_OVERLAPPED As Int32 = &H40000000
    Public Const FILE_SHARE_READ As Int32 = &H1
    Public Const FILE_SHARE_WRITE As Int32 = &H2
    ''' <summary>
    ''' As a VB Integer literal this is -2147483648, which has the same bits as the unsigned access
    ''' mask the API reads.
    ''' </summary>
    Public Const GENERIC_READ As Int32 = &H80000000
    Public Const GENERIC_WRITE As Int32 = &H40000000
    ''' <summary>
    ''' CreateFile returns this on failure, since handles are held as Int32.
    ''' </summary>
    Public Const INVALID_HANDLE_VALUE As Int32 = -1
    Public Const OPEN_EXISTING As Int32 = 3
    ''' <summary>
    ''' ReadFile returns False with this last error when an overlapped read has been queued rather
    ''' than failed, and InputReport.Read treats both outcomes as a started read.
    ''' </summary>
    Public Const ERROR_IO_PENDING As Int32 = 997
    Public Const WAIT_OBJECT_0 As Int32 = 0
    ''' <summary>
    ''' -1 has the bits 0xFFFFFFFF, so a wait with it never times out.
    ''' </summary>
    Public Const INFINITE As Int32 = -1

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SECURITY_ATTRIBUTES
        Public nLength As Int32
        Public lpSecurityDescriptor As Int32
        Public bInheritHandle As Boolean
    End Structure

    ''' <summary>
    ''' Internal holds the status of a finished request, 0 when it succeeded.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure OVERLAPPED
        ''' <summary>
        ''' Marshal.SizeOf gives 20 bytes in a 32-bit process and 32 in a 64-bit one, because three
        ''' fields are IntPtr, and InputReport.Read allocates by that size.
        ''' </summary>
        Public Internal As IntPtr
        Public InternalHigh As IntPtr
        Public Offset As Int32
        Public OffsetHigh As Int32
        ''' <summary>
        ''' InputReport.Read stores its event here, and the system sets it when the read ends.
        ''' </summary>
        Public hEvent As IntPtr
    End Structure

    <DllImport("kernel32.dll", EntryPoint:="CreateFileW", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function CreateFile(ByVal lpFileName As String, _
        ByVal dwDesiredAccess As Int32, _
        ByVal dwShareMode As Int32, _
        ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, _
        ByVal dwCreationDisposition As Int32, _
        ByVal dwFlagsAndAttributes As Int32, _
        ByVal hTemplateFile As Int32) As Int32
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Public Shared Function CloseHandle(ByVal hObject As Int32) As Boolean
    End Function

    ''' <summary>
    ''' InputReport.Read creates it auto-reset, unsignalled and unnamed, and closes it with
    ''' CloseHandle when done.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateEventW", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function CreateEvent(ByVal lpEventAttributes As IntPtr, _
        ByVal bManualReset As Boolean, _
        ByVal bInitialState As Boolean, _
        ByVal lpName As String) As Int32
    End Function

    ''' <summary>
    ''' lpBuffer is a raw pointer rather than a managed array, so the block stays in place while an
    ''' overlapped read writes into it.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)> _
    Public Shared Function ReadFile(ByVal hFile As Int32, _
        ByVal lpBuffer As IntPtr, _
        ByVal nNumberOfBytesToRead As Int32, _
        ByRef lpNumberOfBytesRead As Int32, _
        ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Public Shared Function WriteFile(ByVal hFile As Int32, _
        ByVal lpBuffer() As Byte, _
        ByVal nNumberOfBytesToWrite As Int32, _
        ByRef lpNumberOfBytesWritten As Int32, _
        ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Public Shared Function WaitForSingleObject(ByVal hHandle As Int32, ByVal dwMilliseconds As Int32) As Int32
    End Function

    ''' <summary>
    ''' Cancels the requests on the handle that the calling thread issued, and InputReport.Read
    ''' calls it on the thread that started the read.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)> _
    Public Shared Function CancelIo(ByVal hFile As Int32) As Boolean
    End Function

End Class
