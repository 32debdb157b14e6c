Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Lists the present interfaces of a device class, and reads the interface name out of a
''' WM_DEVICECHANGE message.
''' </summary>
Public Class DeviceManagement

    Public Const DIGCF_PRESENT As Int32 = &H2
    Public Const DIGCF_DEVICEINTERFACE As Int32 = &H10

    <StructLayout(LayoutKind.Sequential)> _
    Public Class SP_DEVICE_INTERFACE_DATA
        Public cbSize As Int32
        Public InterfaceClassGuid As System.Guid
        Public Flags As Int32
        Public Reserved As IntPtr
    End Class

#Region "DLL imports declarations needed by this class"

    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetClassDevsW", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function SetupDiGetClassDevs(ByRef ClassGuid As System.Guid, _
        ByVal Enumerator As String, _
        ByVal hwndParent As Int32, _
        ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)> _
    Public Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, _
        ByVal DeviceInfoData As IntPtr, _
        ByRef InterfaceClassGuid As System.Guid, _
        ByVal MemberIndex As Int32, _
        <[In](), Out()> ByVal DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetDeviceInterfaceDetailW", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, _
        <[In]()> ByVal DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, _
        ByVal DeviceInterfaceDetailData As IntPtr, _
        ByVal DeviceInterfaceDetailDataSize As Int32, _
        ByRef RequiredSize As Int32, _
        ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)> _
    Public Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

#End Region

    ''' <summary>
    ''' Fills devicePathName from index 0 with the interface paths of the present devices of the
    ''' class, as many as it holds. True when at least one path was found.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As System.Guid, ByRef devicePathName() As String) As Boolean
        Dim DeviceFound As Boolean = False
        Dim MemberIndex As Int32 = 0
        Dim MyDeviceInterfaceData As New SP_DEVICE_INTERFACE_DATA
        MyDeviceInterfaceData.cbSize = Marshal.SizeOf(MyDeviceInterfaceData)

        Dim DeviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, Nothing, 0, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        Do While MemberIndex <= UBound(devicePathName) AndAlso _
            SetupDiEnumDeviceInterfaces(DeviceInfoSet, IntPtr.Zero, myGuid, MemberIndex, MyDeviceInterfaceData)

            ' The first call gives the size of SP_DEVICE_INTERFACE_DETAIL_DATA, the second fills it.
            Dim BufferSize As Int32 = 0
            SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, MyDeviceInterfaceData, IntPtr.Zero, 0, BufferSize, IntPtr.Zero)
            Dim DetailDataBuffer As IntPtr = Marshal.AllocHGlobal(BufferSize)

            ' cbSize is the size of the fixed part: a DWORD and one character, padded on 64-bit.
            Marshal.WriteInt32(DetailDataBuffer, If(IntPtr.Size = 8, 8, 4 + Marshal.SystemDefaultCharSize))
            If SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, MyDeviceInterfaceData, DetailDataBuffer, BufferSize, BufferSize, IntPtr.Zero) Then
                ' The path follows cbSize.
                devicePathName(MemberIndex) = Marshal.PtrToStringUni(New IntPtr(DetailDataBuffer.ToInt64 + 4))
                DeviceFound = True
            End If
            Marshal.FreeHGlobal(DetailDataBuffer)
            MemberIndex = MemberIndex + 1
        Loop

        SetupDiDestroyDeviceInfoList(DeviceInfoSet)
        Return DeviceFound
    End Function

    ''' <summary>
    ''' The interface name that a WM_DEVICECHANGE message carries, or an empty string when its
    ''' lParam is not a device interface broadcast.
    ''' </summary>
    Public Shared Function DevicePathname(ByVal m As Message) As String
        Dim DevBroadcastHeader As New USBMessageFilter.DEV_BROADCAST_HDR
        Marshal.PtrToStructure(m.LParam, DevBroadcastHeader)

        If DevBroadcastHeader.dbcc_devicetype <> USBMessageFilter.DBT_DEVTYP_DEVICEINTERFACE Then
            Return ""
        End If

        ' The name, null-terminated UTF-16, starts where DEV_BROADCAST_DEVICEINTERFACE1 puts dbcc_name;
        ' reading it from there takes the whole name, whatever its length.
        Dim NameOffset As IntPtr = Marshal.OffsetOf(GetType(USBMessageFilter.DEV_BROADCAST_DEVICEINTERFACE1), "dbcc_name")
        Return Marshal.PtrToStringUni(New IntPtr(m.LParam.ToInt64 + NameOffset.ToInt64))
    End Function

End Class
