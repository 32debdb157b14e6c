Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Holds one device's attributes and capabilities, and reads and writes its reports.
''' </summary>
Public Class Hid

    ' Fields, not properties: callers set DeviceAttributes.Size and pass both ByRef.
    Public DeviceAttributes As HidApiDeclarations.HIDD_ATTRIBUTES
    Public Capabilities As HidApiDeclarations.HIDP_CAPS

    ''' <summary>
    ''' Report lengths in the result include the report id byte.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As Int32) As HidApiDeclarations.HIDP_CAPS
        Dim PreparsedData As IntPtr
        Dim MyCapabilities As New HidApiDeclarations.HIDP_CAPS

        If HidApiDeclarations.HidD_GetPreparsedData(hidHandle, PreparsedData) Then
            HidApiDeclarations.HidP_GetCaps(PreparsedData, MyCapabilities)
            HidApiDeclarations.HidD_FreePreparsedData(PreparsedData)
        End If
        Return MyCapabilities
    End Function

    ''' <summary>
    ''' The top-level usage page and usage, in hex, as "page:usage".
    ''' </summary>
    Public Function GetHIDUsage(ByVal MyCapabilities As HidApiDeclarations.HIDP_CAPS) As String
        Return Hex(MyCapabilities.UsagePage) & ":" & Hex(MyCapabilities.Usage)
    End Function

    ''' <summary>
    ''' Discards the input reports that the driver holds for the device.
    ''' </summary>
    Public Function FlushQueue(ByVal hidHandle As Int32) As Boolean
        Return HidApiDeclarations.HidD_FlushQueue(hidHandle)
    End Function

    Public Function SetNumberOfInputBuffers(ByVal hidHandle As Int32, ByVal numberBuffers As Int32) As Boolean
        Return HidApiDeclarations.HidD_SetNumInputBuffers(hidHandle, numberBuffers)
    End Function

    ''' <summary>
    ''' Writes the whole buffer, report id in byte 0, on a handle opened without FILE_FLAG_OVERLAPPED.
    ''' </summary>
    Public Class OutputReport
        Public Function Write(ByVal reportBuffer() As Byte, ByVal writeHandle As Int32) As Boolean
            Dim NumberOfBytesWritten As Int32
            Return FileIOApiDeclarations.WriteFile(writeHandle, reportBuffer, reportBuffer.Length, NumberOfBytesWritten, IntPtr.Zero) _
                AndAlso NumberOfBytesWritten = reportBuffer.Length
        End Function
    End Class

    ''' <summary>
    ''' Reads one input report on the overlapped read handle. A read that has not finished within
    ''' ReadTimeout milliseconds is cancelled, and success is False.
    ''' </summary>
    Public Class InputReport
        Public Const ReadTimeout As Int32 = 1000

        Public Sub Read(ByVal readHandle As Int32, ByVal hidHandle As Int32, ByVal writeHandle As Int32, _
            ByRef myDeviceDetected As Boolean, ByRef inputReportBuffer() As Byte, ByRef success As Boolean)

            Dim EventObject As Int32 = FileIOApiDeclarations.CreateEvent(IntPtr.Zero, False, False, Nothing)
            Dim HidOverlapped As New FileIOApiDeclarations.OVERLAPPED
            HidOverlapped.hEvent = New IntPtr(EventObject)

            ' The system writes to both blocks until the read ends, so neither may move.
            Dim UnManagedOverlapped As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(HidOverlapped))
            Dim UnManagedBuffer As IntPtr = Marshal.AllocHGlobal(inputReportBuffer.Length)
            Marshal.StructureToPtr(HidOverlapped, UnManagedOverlapped, False)

            Dim NumberOfBytesRead As Int32
            success = False
            If FileIOApiDeclarations.ReadFile(readHandle, UnManagedBuffer, inputReportBuffer.Length, NumberOfBytesRead, UnManagedOverlapped) _
                OrElse Marshal.GetLastWin32Error() = FileIOApiDeclarations.ERROR_IO_PENDING Then

                If FileIOApiDeclarations.WaitForSingleObject(EventObject, ReadTimeout) <> FileIOApiDeclarations.WAIT_OBJECT_0 Then
                    ' The cancelled read still ends, and sets the event, before its blocks are freed.
                    FileIOApiDeclarations.CancelIo(readHandle)
                    FileIOApiDeclarations.WaitForSingleObject(EventObject, FileIOApiDeclarations.INFINITE)
                End If
                HidOverlapped = CType(Marshal.PtrToStructure(UnManagedOverlapped, GetType(FileIOApiDeclarations.OVERLAPPED)), FileIOApiDeclarations.OVERLAPPED)
                success = (HidOverlapped.Internal = IntPtr.Zero)
                If success Then
                    Marshal.Copy(UnManagedBuffer, inputReportBuffer, 0, inputReportBuffer.Length)
                End If
            End If

            Marshal.FreeHGlobal(UnManagedBuffer)
            Marshal.FreeHGlobal(UnManagedOverlapped)
            FileIOApiDeclarations.CloseHandle(EventObject)
        End Sub
    End Class

    ''' <summary>
    ''' Sends a feature report, report id in byte 0, through the HID handle.
    ''' </summary>
    Public Class OutFeatureReport
        Public Function Write(ByVal reportBuffer() As Byte, ByVal hidHandle As Int32) As Boolean
            Return HidApiDeclarations.HidD_SetFeature(hidHandle, reportBuffer, reportBuffer.Length)
        End Function
    End Class

    ''' <summary>
    ''' Reads a feature report through the HID handle into the whole buffer.
    ''' </summary>
    Public Class InFeatureReport
        Public Sub Read(ByVal readHandle As Int32, ByVal hidHandle As Int32, ByVal writeHandle As Int32, _
            ByRef myDeviceDetected As Boolean, ByRef featureReportBuffer() As Byte, ByRef success As Boolean)

            success = HidApiDeclarations.HidD_GetFeature(hidHandle, featureReportBuffer, featureReportBuffer.Length)
        End Sub
    End Class

End Class
