Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' hid.dll declarations. Handles are held as Int32.
''' </summary>
Public Class HidApiDeclarations

    ''' <summary>
    ''' Size must be set to Marshal.SizeOf of this structure before HidD_GetAttributes is called,
    ''' which is 12: the 10 bytes of fields padded to a multiple of 4.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDD_ATTRIBUTES
        Public Size As Int32
        ''' <summary>
        ''' The three words are unsigned in the API, so a value of &amp;H8000 or above reads here as
        ''' negative.
        ''' </summary>
        Public VendorID As Int16
        Public ProductID As Int16
        Public VersionNumber As Int16
    End Structure

    ''' <summary>
    ''' The 64-byte HIDP_CAPS. Reserved stands for its 17 reserved words and the 10 counts of link
    ''' collection nodes, buttons, values and data indices that follow them.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_CAPS
        Public Usage As Int16
        Public UsagePage As Int16
        Public InputReportByteLength As Int16
        Public OutputReportByteLength As Int16
        Public FeatureReportByteLength As Int16
        ''' <summary>
        ''' The five fields above plus these 27 make 32 words of 2 bytes, which is 64 bytes.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=27)> _
        Public Reserved() As Int16
    End Structure

    ''' <summary>
    ''' No SetLastError here, because the call returns nothing and reports no failure.
    ''' </summary>
    <DllImport("hid.dll")> _
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As System.Guid)
    End Sub

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As Int32, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
    End Function

    ''' <summary>
    ''' The pointer it returns has to be released with HidD_FreePreparsedData, which
    ''' Hid.GetDeviceCapabilities does right after HidP_GetCaps.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetPreparsedData(ByVal HidDeviceObject As Int32, ByRef PreparsedData As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns an NTSTATUS code rather than a Boolean, and fills the caller's HIDP_CAPS in place
    ''' through ByRef.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_FlushQueue(ByVal HidDeviceObject As Int32) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_SetNumInputBuffers(ByVal HidDeviceObject As Int32, ByVal NumberBuffers As Int32) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_SetFeature(ByVal HidDeviceObject As Int32, ByVal lpReportBuffer() As Byte, ByVal ReportBufferLength As Int32) As Boolean
    End Function

    ''' <summary>
    ''' The array is marked In and Out so the bytes the driver writes are copied back, and byte 0
    ''' carries the report id on the way in.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetFeature(ByVal HidDeviceObject As Int32, <[In](), Out()> ByVal lpReportBuffer() As Byte, ByVal ReportBufferLength As Int32) As Boolean
    End Function

End Class
