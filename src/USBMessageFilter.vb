Option Explicit On

Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' A hidden form that exists only for its window handle. It receives WM_DEVICECHANGE and forwards
''' arrivals and removals as UsbHid events.
''' </summary>
Public Class USBMessageFilter

    ' Define the structures and constants used in the WM_DEVICECHANGE message.
    Public Const WM_DEVICECHANGE As Int32 = &H219
    ''' <summary>
    ''' These are the wParam codes of WM_DEVICECHANGE that are acted on. All other codes are passed
    ''' to the base handler only.
    ''' </summary>
    Public Const DBT_DEVICEARRIVAL As Int32 = &H8000
    Public Const DBT_DEVICEREMOVECOMPLETE As Int32 = &H8004
    ''' <summary>
    ''' Flags value 0 tells RegisterDeviceNotification that the first argument is a window handle.
    ''' </summary>
    Public Const DEVICE_NOTIFY_WINDOW_HANDLE As Int32 = 0
    Public Const DEVICE_NOTIFY_SERVICE_HANDLE As Int32 = 1

    ''' <summary>
    ''' Device type 5 asks for notifications about a device interface class.
    ''' </summary>
    Public Const DBT_DEVTYP_DEVICEINTERFACE As Int32 = 5


    '   Declarations required for Windows requests to be serviced by this Filter

    ' Handle returned by RegisterDeviceNotification.
    Private Notification_Handle As IntPtr
    Public Shared GUID_DEVINTERFACE_USB_DEVICE As Guid ' GUID

    ' Message structure header
    <StructLayout(LayoutKind.Sequential)> _
    Public Class DEV_BROADCAST_HDR
        Public dbcc_size As Int32
        Public dbcc_devicetype As Int32
        Public dbcc_reserved As Int32
    End Class


    ' Returned as the LPARAM of a call to WndProc for a WM_DEVICECHANGE message.
    ' dbcc_name declared as a Char array so that it can be read as a string.
    ' Note that the LPARAM is a pointer to a Structure, not the Structure itself.
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Class DEV_BROADCAST_DEVICEINTERFACE1
        Public dbcc_size As Int32
        Public dbcc_devicetype As Int32
        Public dbcc_reserved As Int32

        ''' <summary>
        ''' 16 bytes is the size of a GUID.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, ArraySubType:=UnmanagedType.U1)> _
        Public dbcc_classguid As Byte()

        ''' <summary>
        ''' The name is fixed at 128 Unicode chars, so longer paths are cut when marshalled.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)> _
        Public dbcc_name As Char()
    End Class

    ''' <summary>
    ''' Used only as the registration filter. Three Int32 fields (12 bytes), a 16-byte Guid and a
    ''' 2-byte name make 30 bytes, which Marshal.SizeOf pads to 32.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size As Int32
        Public dbcc_devicetype As Int32
        Public dbcc_reserved As Int32  ' reserved/do not use'
        Public dbcc_classguid As Guid
        Public dbcc_name As Int16  '	A null-terminated string that specifies the name of a 
        ' device. To find a device name that may be passed to the CreateFile function call, 
        ' use the SetupDiGetDeviceInterfaceDetail function.'
    End Class

#Region "DLL imports declarations needed by this Filterclass"


    Public Declare Function RegisterDeviceNotification Lib "user32.DLL" (ByVal hRecipient As System.IntPtr, _
        ByVal NotificationFilter As System.IntPtr, _
        ByVal Flags As Int32) As System.IntPtr

    <DllImport("user32.dll", EntryPoint:="UnregisterDeviceNotification")> _
    Public Shared Function UnregisterDeviceNotification(ByVal Handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.DLL", EntryPoint:="GetLastError")> _
    Public Shared Function GetLastError() As Int32
    End Function

#End Region


    ''' <summary>
    ''' Registration in the constructor forces handle creation, so the constructing thread owns
    ''' notifications.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Register for device arrival and removal notifications.
        Register()

    End Sub

    Public Delegate Sub DisposeDelegate(ByVal disposing As Boolean)

    Private Sub Register()
        Dim MyDevBroadcastDeviceInterfaceBuffer As IntPtr
        Dim NotificationFilterSize As Int32

        ' ***
        ' API function: RegisterDeviceNotification
        '
        ' Purpose: Request Windows to send a message when a device is attached or removed.
        '
        ' Accepts: a handle to the window that will receive the device events
        ' and a pointer to a DEV_BROADCAST_DEVICEINTERFACE to specify the types of 
        ' devices to send notifications for.
        '
        ' Returns: a handle to the device notification.
        ' ***

        ' DEV_BROADCAST_DEVICEINTERFACE must be used for the RegisterDeviceNotification call.

        ' Fill in Message structure fields

        Dim devBroadcastInterface As New DEV_BROADCAST_DEVICEINTERFACE
        ' Windows checks dbcc_size against the structure it expects, so it must be the marshalled
        ' size.
        NotificationFilterSize = Marshal.SizeOf(devBroadcastInterface)
        devBroadcastInterface.dbcc_size = NotificationFilterSize
        devBroadcastInterface.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE    '5
        devBroadcastInterface.dbcc_reserved = 0
        ' Registration uses whatever GUID this shared field holds when the filter is constructed.
        devBroadcastInterface.dbcc_classguid = GUID_DEVINTERFACE_USB_DEVICE

        ' Allocate memory for the buffer that stores the DEV_BROADCAST_DEVICEINTERFACE information
        MyDevBroadcastDeviceInterfaceBuffer = Marshal.AllocHGlobal(NotificationFilterSize)

        ' Copy the DEV_BROADCAST_DEVICEINTERFACE information to the buffer.
        Marshal.StructureToPtr(devBroadcastInterface, MyDevBroadcastDeviceInterfaceBuffer, True)

        Notification_Handle = RegisterDeviceNotification(Me.Handle, MyDevBroadcastDeviceInterfaceBuffer, DEVICE_NOTIFY_WINDOW_HANDLE)

        ' Marshal data from the unmanaged block DevBroadcastDeviceInterfaceBuffer to 
        ' the managed object
        Marshal.PtrToStructure(MyDevBroadcastDeviceInterfaceBuffer, devBroadcastInterface)
        Marshal.FreeHGlobal(MyDevBroadcastDeviceInterfaceBuffer)

        ' A zero handle means registration failed. Only a Warning results, and no attach or remove
        ' events will follow.
        If Notification_Handle = IntPtr.Zero Then
            UsbHid.OnWarning("error registering for USB attach/detach events")
        End If

    End Sub

    Private Sub Unregister()
        USBMessageFilter.UnregisterDeviceNotification(Notification_Handle)
    End Sub

    ' Override WndProc to receive system messages through WM_DEVICECHANGE messages.
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Exceptions from event handlers become Warnings, so the base handler below still runs.
        Try
        If (m.Msg = WM_DEVICECHANGE) Then
            If m.WParam.ToInt32 = DBT_DEVICEARRIVAL Then
                '   a device or piece of media has been inserted and is now available.
                UsbHid.OnWarning("a PC device has been attached")
                UsbHid.OnDeviceAttached(m)

            ElseIf (m.WParam.ToInt32 = DBT_DEVICEREMOVECOMPLETE) Then
                ' Mark the device as detached, 
                ' to force closure of the device handles so the USB can be successfully disconnected
                Dim MyDevicePathName As String = DeviceManagement.DevicePathname(m)
                ' Instances are flagged case-insensitively before DeviceDetached is raised, so
                ' handlers already see the flag set.
                For Each item As UsbHid In UsbHid.Usb_Hids
                    If (Not item.MyDevicePathName Is Nothing) AndAlso _
                    (item.MyDevicePathName.ToUpper = MyDevicePathName.ToUpper) Then
                        item.MyDeviceHasBeenDetached = True
                    End If
                Next
                UsbHid.OnWarning("a PC device has been removed")
                UsbHid.OnDeviceDetached(m)
            End If
        End If
        Catch ex As Exception
            UsbHid.OnWarning("WndProc: " & ex.Message)
        End Try


        ' Every message, handled or not, must reach the base form procedure.
        MyBase.WndProc(m)
    End Sub


End Class
