Option Explicit On

Imports System.Windows.Forms
Imports CYNOREX

''' <summary>
''' Usage: Example SECONDS [BYTE ...]. Finds the adapters, exchanges the bytes (hex) with each,
''' prints the notices that come while it pumps messages for SECONDS, then disposes the adapters.
''' </summary>
Module Program

    Private Adapters As New ArrayList

    Sub Main(ByVal args() As String)
        ' The filter registers for this class when UsbHid is first touched, so it is set first.
        Dim HidGuid As Guid
        HidApiDeclarations.HidD_GetHidGuid(HidGuid)
        USBMessageFilter.GUID_DEVINTERFACE_USB_DEVICE = HidGuid

        AddHandler UsbHid.Warning, Sub(e) Console.WriteLine("Warning: " & e.Message)
        AddHandler UsbHid.DeviceAttached, Sub(e) Console.WriteLine("DeviceAttached: " & e.Pathname)
        AddHandler UsbHid.DeviceDetached, AddressOf OnDeviceDetached

        Adapters = UsbHid.FindHids("")
        Dim Request(args.Length - 2) As Byte
        For i As Integer = 1 To args.Length - 1
            Request(i - 1) = Convert.ToByte(args(i), 16)
        Next
        For Each Adapter As UsbHid In Adapters
            Console.WriteLine("Adapter: " & Adapter.MyDevicePathName)
            Dim Reply() As Byte = Nothing
            If Adapter.ExchangeInputAndOutputReports(Request, Request.Length, Reply) Then
                ' Byte 0 of the reply is the report id.
                Console.WriteLine("Reply: " & BitConverter.ToString(Reply, 1, Request.Length))
            Else
                Console.WriteLine("Exchange failed")
            End If
        Next

        Dim StopAt As DateTime = DateTime.Now.AddSeconds(CDbl(args(0)))
        Do While DateTime.Now < StopAt
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop

        For Each Adapter As UsbHid In Adapters
            Adapter.Dispose()
        Next
    End Sub

    Private Sub OnDeviceDetached(ByVal e As UsbHid.DeviceDetachedEventArgs)
        Console.WriteLine("DeviceDetached: " & e.Pathname)
        For Each Adapter As UsbHid In Adapters
            Console.WriteLine(Adapter.MyDevicePathName & " attached: " & Adapter.MyAdapterIsAttatched())
        Next
    End Sub

End Module
