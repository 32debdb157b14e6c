Option Explicit On
Imports Microsoft.Win32.SafeHandles
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
''' <summary>
''' Every instance adds itself to the shared Usb_Hids list in its constructor. The device removal
''' handler scans that list and marks instances whose path matches as detached.
''' </summary>
Public Class UsbHid : Implements IDisposable

#Region "Class and Event Declarations"


    ''' <summary>
    ''' The events are Shared, so a handler hears every instance. They are raised synchronously on
    ''' the calling thread, which is the filter window's thread for attach and remove.
    ''' </summary>
    Public Shared Event Warning As WarningEventHandler

    Public Shared Event DeviceAttached As DeviceAttachedEventHandler

    Public Shared Event DeviceDetached As DeviceDetachedEventHandler
#End Region
#Region "Notifications Events, Delegates"
    ''' <summary>
    ''' Pathname is read from the device change message when the args are built.
    ''' </summary>
    Public MustInherit Class DeviceChangeEventArgs

        ''' <summary>
        ''' The comparison ignores case by upper-casing both sides. A Nothing argument throws.
        ''' </summary>
        Public Function Pathname_Matches(ByVal other_pathname As String) As Boolean
            Return Pathname.ToUpper = other_pathname.ToUpper
        End Function

        Public Sub New(ByVal m As System.Windows.Forms.Message)
            Pathname = DeviceManagement.DevicePathname(m)
        End Sub


        Public Pathname As String

    End Class
    Public Class DeviceAttachedEventArgs
        Inherits DeviceChangeEventArgs

        Sub New(ByVal m As System.Windows.Forms.Message)
            MyBase.New(m)
        End Sub

    End Class
    Public Class DeviceDetachedEventArgs
        Inherits DeviceChangeEventArgs

        Sub New(ByVal m As System.Windows.Forms.Message)
            MyBase.New(m)
        End Sub
    End Class
    Public Delegate Sub DeviceAttachedEventHandler(ByVal e As DeviceAttachedEventArgs)
    Public Delegate Sub DeviceDetachedEventHandler(ByVal e As DeviceDetachedEventArgs)
    Public Class WarningEventArgs
        Public Message As String
    End Class
    Public Delegate Sub WarningEventHandler(ByVal e As WarningEventArgs)
#End Region

#Region " Declarations "

    'Preamble Delegate used to wrap calls to the Filter class
    Private Delegate Sub ReadInputReportDelegate(ByVal readHandle As Int32, _
        ByVal hidHandle As Int32, _
        ByVal writeHandle As Int32, _
        ByRef myDeviceDetected As Boolean, _
        ByRef readBuffer() As Byte, _
        ByRef success As Boolean)

    ''' <summary>
    ''' Creating this hidden form registers its window for device notifications. Events arrive only
    ''' if the thread that creates it pumps messages.
    ''' </summary>
    Private Shared USB_Message_Filter As New USBMessageFilter

    '***********************************************************************************************************
    '   USB and HID related definitions
    Private DeviceNotificationHandle As IntPtr

    'GUID of the HID device interface class.
    Public Shared hidGuid As Guid
    Private HIDHandle As Int32
    Private HIDUsage As String
    ' Looks for device
    Private MyDeviceDetected As Boolean
    Public MyDevicePathName As String
    Private MyHID As Hid

    Private ReadHandle As Int32
    Private WriteHandle As Int32

    Private ExclusiveAccess As Boolean
    ' Calling dispose does not raise this setting
    Public MyDeviceHasBeenDetached As Boolean


    '***********************************************************************************************************
#End Region

    Private MyDebugging As Debugging

#Region " Methods "

    ''' <summary>
    ''' The new instance joins Usb_Hids before any handle is opened.
    ''' </summary>
    Public Sub New()
        MyHID = New Hid
        MyDeviceHasBeenDetached = False
        MyDebugging = New Debugging
        Usb_Hids.Add(Me)
    End Sub
    ''' <summary>
    ''' Returns the matching HIDs with read and write handles open. An empty path collects every
    ''' matching device, and a non-empty path stops after the first device added. On an exception it
    ''' raises Warning and returns an empty list.
    ''' </summary>
    Public Shared Function FindHids(ByVal search_for_device_pathname As String) As ArrayList
        ' An upper bound of 127 gives 128 slots, and the loop below visits all of them.
        Dim hid_paths(127) As String
        Try
            Dim HidList As New ArrayList
            Dim MyHidGuid As System.Guid = System.Guid.Empty

            Dim MySecurityAttributes As New FileIOApiDeclarations.SECURITY_ATTRIBUTES

            MySecurityAttributes.lpSecurityDescriptor = Nothing
            MySecurityAttributes.bInheritHandle = True
            '   Allow the child process to inherit the object's handle.
            MySecurityAttributes.nLength = Len(MySecurityAttributes)
            '   Set the security attribute structure's length.

            Dim MyProductID As Int16 = &H5F00    ' Our product id

            ' Both ids fit in Int16's positive range (&H5F00 = 24320 is below 32767), so the
            ' comparison with the attribute fields has no sign issue.
            Dim MyVendorID As Int16 = &H451 ' Our vendor id
            '      Devices we are not interested in will certainly have other IDs
            '
            ' ***
            ' API Function: HidD_GetHidGuid  (the HID GUID will be used to match discovered devices)
            '
            ' Purpose: retrieves the interface class GUID for the HID class.
            '
            ' Accepts: 'hidGuid' - a System.Guid object to hold the GUID.
            '
            ' Returns: the GUID in hidGuid.
            ' ***
            HidApiDeclarations.HidD_GetHidGuid(MyHidGuid)
            ' Kept in the shared hidGuid field for use beyond this search.
            hidGuid = MyHidGuid

            ' Fill an array with the device path names of all attached HIDs.

            If (MyDeviceManagement.FindDeviceFromGuid(MyHidGuid, hid_paths)) Then
                Dim i As Integer = 0
                Do
                    Dim MyUsbHid As New UsbHid
                    Dim MyNewUsbHid As UsbHid = MyUsbHid
                    ' Zero access opens a query-only handle, which lets HidD_GetAttributes run
                    ' even on devices that refuse read or write access.
                    MyUsbHid.HIDHandle = FileIOApiDeclarations.CreateFile(hid_paths(i), 0, FileIOApiDeclarations.FILE_SHARE_READ Or FileIOApiDeclarations.FILE_SHARE_WRITE, _
                                                        MySecurityAttributes, _
                                                        FileIOApiDeclarations.OPEN_EXISTING, _
                                                        0, _
                                                        0)

                    If Not (MyUsbHid.HIDHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) Then
                        'Set the Size property of Attributes to the number of bytes in the structure.
                        MyUsbHid.MyHID.DeviceAttributes.Size = Marshal.SizeOf(MyUsbHid.MyHID.DeviceAttributes)

                        ' ***
                        ' API function: HidD_GetAttributes

                        ' Purpose: retrieves a HIDD_ATTRIBUTES structure containing the Vendor ID, 
                        ' Product ID, and Product Version Number for a device.

                        ' Accepts: a handle to the device and a pointer to the HIDD_ATTRIBUTES structure.

                        ' Returns: True on success, False on failure.
                        ' ***

                        Dim MySuccessGet As Boolean = HidApiDeclarations.HidD_GetAttributes(MyUsbHid.HIDHandle, MyUsbHid.MyHID.DeviceAttributes)

                        If MySuccessGet Then
                            If ((MyUsbHid.MyHID.DeviceAttributes.VendorID = MyVendorID) And _
                                (MyUsbHid.MyHID.DeviceAttributes.ProductID = MyProductID)) Then
                                '   Both the Vendor ID and Product ID match.
                                MyUsbHid.MyDeviceDetected = True
                                ' This path match is case-sensitive, unlike Pathname_Matches.
                                MyUsbHid.MyDevicePathName = hid_paths(i)
                                ' Drop the device if another pathname is searched for.
                                If (Not (search_for_device_pathname = "") And Not (MyUsbHid.MyDevicePathName = search_for_device_pathname)) Then
                                    ' Only the query handle is open yet. Dispose closes it and marks it
                                    ' closed, so the finalizer can't close it again.
                                    MyUsbHid.Dispose()
                                    MyUsbHid = Nothing
                                End If
                            Else
                                ' Close this handle that was acquired to query this device
                                MyUsbHid.MyDeviceDetected = False
                                '
                                MyUsbHid.Dispose()
                                MyUsbHid = Nothing
                            End If
                        Else
                            'There was a problem in retrieving the information.
                            MyUsbHid.MyDeviceDetected = False
                            MyUsbHid.Dispose()
                            MyUsbHid = Nothing

                        End If
                    Else
                        MyUsbHid = Nothing
                    End If

                    ' Onto other business on this device provided its not equal to nothing 
                    If (Not (MyUsbHid Is Nothing)) Then
                        ' Get the device capabilities.
                        MyUsbHid.MyHID.Capabilities = MyUsbHid.MyHID.GetDeviceCapabilities(MyUsbHid.HIDHandle)
                        'Get the HID usage.
                        MyUsbHid.HIDUsage = MyUsbHid.MyHID.GetHIDUsage(MyUsbHid.MyHID.Capabilities)

                        ' Sets the driver's input buffer count to 64 on the query handle.
                        MyUsbHid.SetNumberOfInputBuffers()


                        ' ***
                        ' API function: CreateFile
                        '
                        ' Purpose: Attempts to retrieve a handle to the device.
                        '
                        ' Accepts:
                        'A WIN32 GENERIC_READ access to the device;
                        'FILE_SHARE_READ Or FILE_SHARE_WRITE = the device can be shared;
                        'security attributes;
                        'OPEN_EXISTING = device must exist to obtain a handle to it;
                        'FILE_FLAG_OVERLAPPED;
                        'NULL = no template file;
                        MyUsbHid.ReadHandle = _
                        FileIOApiDeclarations.CreateFile(MyUsbHid.MyDevicePathName, _
                        FileIOApiDeclarations.GENERIC_READ, _
                        FileIOApiDeclarations.FILE_SHARE_READ Or FileIOApiDeclarations.FILE_SHARE_WRITE, _
                        MySecurityAttributes, _
                        FileIOApiDeclarations.OPEN_EXISTING, _
                        FileIOApiDeclarations.FILE_FLAG_OVERLAPPED, 0)

                        ' Returns: a handle with read access to the device, or INVALID_HANDLE_VALUE.
                        ' ***

                        If MyUsbHid.ReadHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE Then
                            ' Can't read from the device because we can't get a READ handle to it
                            MyUsbHid.ExclusiveAccess = True
                            MyUsbHid.Dispose()
                        Else
                            ' ***
                            ' API function: CreateFile
                            '
                            ' Purpose: Attempts to get a handle to the device for writing.
                            ' ***
                            MyUsbHid.WriteHandle = _
                            FileIOApiDeclarations.CreateFile(MyUsbHid.MyDevicePathName, _
                            FileIOApiDeclarations.GENERIC_WRITE, _
                            FileIOApiDeclarations.FILE_SHARE_READ Or FileIOApiDeclarations.FILE_SHARE_WRITE, _
                            MySecurityAttributes, _
                            FileIOApiDeclarations.OPEN_EXISTING, _
                            0, 0)


                            ' Stale queued input reports are discarded before the device is handed
                            ' out.
                            MyUsbHid.MyHID.FlushQueue(MyUsbHid.ReadHandle)
                            ' Add this device to the List of HIDs ready for operation.
                            HidList.Add(MyUsbHid)

                        End If
                    End If

                    i = i + 1
                    ' Instances that are not handed out leave Usb_Hids.
                    If Not HidList.Contains(MyNewUsbHid) Then Usb_Hids.Remove(MyNewUsbHid)

                    ' Checked after each slot, so a non-empty path ends the search at the first
                    ' device kept.
                    If (Not (search_for_device_pathname = "") And (HidList.Count = 1)) Then
                        Exit Do
                    End If

                Loop Until i = UBound(hid_paths) + 1 ' find next hid
                ' end of the loop to find all HIDs
            End If

            FindHids = HidList

        Catch ex As Exception
            ' The warning names the method "FindTheHid()".
            HandleException("FindTheHid()", ex)
            Return New System.Collections.ArrayList
        End Try

    End Function
    ''' <summary>
    ''' Returns False only after a removal notice matched this path. Dispose does not change it.
    ''' </summary>
    Public Function MyAdapterIsAttatched() As Boolean
        Return Not MyDeviceHasBeenDetached
    End Function

    ''' <summary>
    ''' Copies buf(0) to buf(length) inclusive, so buf needs length + 1 bytes and length must be
    ''' below FeatureReportByteLength. A larger value throws, and the exception becomes a Warning.
    ''' </summary>
    Private Sub ExchangeFeatureReports(ByVal buf() As Byte, ByVal length As Int32)

        Try

            ' Prepare the feature report requests
            Dim my_input_feature_report As New Hid.InFeatureReport
            Dim my_output_feature_report As New Hid.OutFeatureReport

            Dim request_buf() As Byte
            Dim response_buf() As Byte
            Dim byte_index As Int32

            If MyHID.Capabilities.FeatureReportByteLength > 0 Then
                ReDim request_buf(0 To MyHID.Capabilities.FeatureReportByteLength - 1)
                ' For example, length = 3 copies four bytes, buf(0) to buf(3).
                For byte_index = 0 To length
                    request_buf(byte_index) = buf(byte_index)
                Next

                ' Send the Feature report to the device
                Dim my_success As Boolean = my_output_feature_report.Write(request_buf, HIDHandle)

                ' Read the Feature report with the results of the command
                If MyHID.Capabilities.FeatureReportByteLength > 0 Then
                    ReDim response_buf(0 To MyHID.Capabilities.FeatureReportByteLength - 1)
                End If

                my_input_feature_report.Read(ReadHandle, _
                HIDHandle, WriteHandle, MyDeviceDetected, response_buf, my_success)

            End If

        Catch ex As Exception

            HandleException("ExchangeFeatureReports()", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Writes one output report, then reads one input report into InputReportBuffer. Returns True
    ''' only when the read succeeds, and False at once once the device is marked detached.
    ''' </summary>
    Public Function ExchangeInputAndOutputReports(ByVal buf() As Byte, ByVal length As Int32, ByRef InputReportBuffer() As Byte) As Boolean
        If MyDeviceHasBeenDetached Then
            Return False
        End If
        ' Clear the queue of the current pipe before the exchange
        MyHID.FlushQueue(ReadHandle)
        Try
            Dim my_success As Boolean = False ' Did I succeed writing
            If Not (ReadHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) And Not (WriteHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) Then
                If MyHID.Capabilities.OutputReportByteLength > 0 Then
                    ' This buffer holds 65 bytes: byte 0 is report id 0 and bytes 1 to 64 carry
                    ' data. length must not exceed 64. For example, length = 8 puts buf(0)..buf(7)
                    ' in bytes 1..8 and leaves the rest zero.
                    Dim output_report_buffer(64) As Byte
                    Dim byte_index As Int32
                    output_report_buffer(0) = &H0
                    For byte_index = 1 To length
                        output_report_buffer(byte_index) = buf(byte_index - 1)
                    Next

                    Dim output_report As New Hid.OutputReport
                    my_success = output_report.Write(output_report_buffer, WriteHandle)
                End If

                ' Read in the Input report byte length buffer

                my_success = False

                ' my_success was reset just above, so the result reflects only the read.
                If MyHID.Capabilities.InputReportByteLength > 0 Then
                    ' The caller's array is replaced with one of InputReportByteLength bytes.
                    ReDim InputReportBuffer(MyHID.Capabilities.InputReportByteLength - 1)

                    Dim InputReport As New Hid.InputReport
                    Dim device_detected As Boolean
                    ' device_detected receives the detected flag from the read and is not used
                    ' afterwards.
                    InputReport.Read(ReadHandle, HIDHandle, WriteHandle, device_detected, InputReportBuffer, my_success)
                End If

                If my_success Then
                    Return True
                End If
            End If
        Catch ex As Exception
            HandleException("ExchangeInputAndOutputReports", ex)

        End Try
        Return False ' Indicates no result from request for input and output reports
    End Function

    ''' <summary>
    ''' Sets the driver's input buffer count to 64.
    ''' </summary>
    Private Sub SetNumberOfInputBuffers()
        Try
            Const InputReportBufferSize As Integer = 64
            MyHID.SetNumberOfInputBuffers(HIDHandle, InputReportBufferSize)

        Catch ex As Exception
            HandleException("GetInputReportBufferSize()", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Completion callback for a BeginInvoke of ReadInputReportDelegate. ar.AsyncState must be that
    ''' delegate or the cast throws.
    ''' </summary>
    Private Sub GetInputReportData(ByVal ar As IAsyncResult)
        Try
            ' Retrieve the results of the asynchronous call.
            Dim asyncDelegate As ReadInputReportDelegate = DirectCast(ar.AsyncState, ReadInputReportDelegate)

            ' End the asynchronous call
            Dim buffer() As Byte
            Dim success As Boolean
            ' EndInvoke writes the ByRef results back, including into MyDeviceDetected.
            asyncDelegate.EndInvoke(MyDeviceDetected, buffer, success, ar)

            If (ar.IsCompleted And success) = True Then

            Else
                System.Diagnostics.Debug.Write("The attempt to read an Input report has failed")

            End If
        Catch ex As Exception
            HandleException("GetInputReportData()", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Exceptions are turned into Warning events with the module name prefixed. With no handler
    ''' attached, nothing is reported.
    ''' </summary>
    Public Shared Sub HandleException(ByVal moduleName As String, ByVal ex As System.Exception)

        OnWarning(moduleName + ": " + ex.Message)
    End Sub

    '***********************************************************************************************************

    Private Function isDeviceAttached() As Boolean


        ' This checks only that the handles are valid. It ignores MyDeviceHasBeenDetached.
        If Not (ReadHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) And _
            Not (WriteHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region " IDisposable Support "

    ''' <summary>
    ''' Holds every UsbHid constructed, less those that FindHids does not hand out, and is scanned by
    ''' path on each removal notice.
    ''' </summary>
    Public Shared Usb_Hids As New List(Of UsbHid)

#End Region

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Finalize()
    End Sub

    ''' <summary>
    ''' Closes the handles that FindHids opened and marks them invalid, so they are closed once and a
    ''' later exchange returns False.
    ''' </summary>
    Protected Overrides Sub Finalize()
        For Each MyHandle As Int32 In New Int32() {HIDHandle, ReadHandle, WriteHandle}
            If Not (MyHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) Then
                FileIOApiDeclarations.CloseHandle(MyHandle)
            End If
        Next
        HIDHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE
        ReadHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE
        WriteHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE
        MyBase.Finalize()
    End Sub

    ' Routines used to raise Warning events and fire changes
    Friend Shared MyDeviceManagement As New DeviceManagement
    ''' <summary>
    ''' Every error and status message in the library passes through here.
    ''' </summary>
    Friend Shared Sub OnWarning(ByVal msg As String)
        Dim e As New WarningEventArgs
        e.Message = msg
        RaiseEvent Warning(e)
    End Sub

    ''' <summary>
    ''' The path is taken from the message before handlers run.
    ''' </summary>
    Friend Shared Sub OnDeviceAttached(ByVal m As Message)
        Dim e As New DeviceAttachedEventArgs(m)
        RaiseEvent DeviceAttached(e)
    End Sub

    Friend Shared Sub OnDeviceDetached(ByVal m As Message)
        Dim e As New DeviceDetachedEventArgs(m)
        RaiseEvent DeviceDetached(e)
    End Sub

End Class
