Option Explicit On

Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports CYNOREX
Imports Xunit

''' <summary>
''' Runs UsbHid as the example does, on the stand-in's bus: the lines of DeviceFile are the plugged
''' devices. The filter is made on a thread of its own that pumps messages, so notices arrive there.
''' </summary>
Public Class UsbHidTests

    ''' <summary>
    ''' Each device is a line of vendor id, product id and serial; the two adapters share vendor and
    ''' product, and OtherHid differs in both.
    ''' </summary>
    Private Const AdapterA As String = "0451 5F00 A1"
    Private Const AdapterB As String = "0451 5F00 B2"
    Private Const OtherHid As String = "046D C077 M1"
    ''' <summary>
    ''' The process id keeps concurrent test runs from sharing one device file.
    ''' </summary>
    Private Shared ReadOnly DeviceFile As String = Path.Combine(Path.GetTempPath(), "cynorex-tests-" & Process.GetCurrentProcess().Id)

    Shared Sub New()
        ' The empty file and the variable are in place before UsbHid is first touched, so it
        ' starts with no devices plugged.
        File.WriteAllText(DeviceFile, "")
        Environment.SetEnvironmentVariable("STUB_USB_DEVICES", DeviceFile)
        Dim Ready As New ManualResetEvent(False)
        Dim Pump As New Thread(Sub()
                                   Dim HidGuid As Guid
                                   HidApiDeclarations.HidD_GetHidGuid(HidGuid)
                                   USBMessageFilter.GUID_DEVINTERFACE_USB_DEVICE = HidGuid
                                   ' The first call into UsbHid makes the filter, on this thread. A Shared field
                                   ' read here instead could make it before the GUID is set.
                                   UsbHid.FindHids("")
                                   Ready.Set()
                                   ' Pumps messages for the life of the process, so the filter
                                   ' made on this thread keeps receiving notices.
                                   Application.Run()
                               End Sub)
        Pump.IsBackground = True
        Pump.Start()
        ' Blocks until the filter exists, so no test runs before notices can arrive.
        Ready.WaitOne()
    End Sub

    ''' <summary>
    ''' Plugs the devices given and nothing else, and lets the notices of the change pass.
    ''' </summary>
    Private Shared Sub Plug(ByVal ParamArray devices() As String)
        ' Writing the lines replaces the whole set, so any device left out is unplugged.
        File.WriteAllLines(DeviceFile, devices)
        Thread.Sleep(400)
    End Sub

    Private Shared Function PathOf(ByVal device As String) As String
        ' For example "0451 5F00 A1" splits into 0451, 5f00 and a1 and gives
        ' \\?\hid#vid_0451&pid_5f00#a1# followed by the braced suffix below.
        Dim Parts() As String = device.ToLower().Split(" "c)
        Return "\\?\hid#vid_" & Parts(0) & "&pid_" & Parts(1) & "#" & Parts(2) & "#{4d1e55b2-f16f-11cf-88cb-001111000030}"
    End Function

    Private Shared Function Exchange(ByVal adapter As UsbHid, ByVal request() As Byte, ByRef reply() As Byte) As Boolean
        Return adapter.ExchangeInputAndOutputReports(request, request.Length, reply)
    End Function

    <Fact>
    Public Sub FindHidsKeepsTheAdaptersAndSkipsOtherHids()
        Plug(AdapterA, OtherHid, AdapterB)
        ' Usb_Hids keeps adapters across calls and tests, so the test checks that it grows by 2
        ' rather than that it reaches a fixed count.
        Dim Before As Integer = UsbHid.Usb_Hids.Count
        Dim Found As ArrayList = UsbHid.FindHids("")
        ' The expected order is A then B, and OtherHid is left out even though it is plugged
        ' between them.
        Assert.Equal({PathOf(AdapterA), PathOf(AdapterB)}, Found.Cast(Of UsbHid).Select(Function(h) h.MyDevicePathName))
        Assert.Equal(Before + 2, UsbHid.Usb_Hids.Count)
    End Sub

    <Fact>
    Public Sub FindHidsWithAPathGivesThatAdapterOnly()
        Plug(AdapterA, AdapterB)
        Dim Found As ArrayList = UsbHid.FindHids(PathOf(AdapterB))
        Assert.Equal(PathOf(AdapterB), Assert.Single(Found.Cast(Of UsbHid)).MyDevicePathName)
        Assert.Empty(UsbHid.FindHids(PathOf("0451 5F00 ZZ")))
    End Sub

    <Fact>
    Public Sub AnExchangeReturnsTheBytesSentAndALengthOver64IsAWarning()
        Plug(AdapterA)
        Dim Adapter As UsbHid = CType(Assert.Single(UsbHid.FindHids("")), UsbHid)
        Dim Reply() As Byte = Nothing
        Assert.True(Exchange(Adapter, {&H10, &H20, &HFF}, Reply))
        ' Byte 0 of the reply is report id 0, the three bytes sent follow it, and byte 4 is 0.
        Assert.Equal(New Byte() {0, &H10, &H20, &HFF, 0}, Reply.Take(5))

        Dim Warnings As New List(Of String)
        Dim OnWarning As UsbHid.WarningEventHandler = Sub(e) Warnings.Add(e.Message)
        AddHandler UsbHid.Warning, OnWarning
        ' New Byte(64) {} has 65 elements, one more than 64, so the exchange is expected to fail
        ' with a single warning.
        Assert.False(Exchange(Adapter, New Byte(64) {}, Reply))
        RemoveHandler UsbHid.Warning, OnWarning
        Assert.StartsWith("ExchangeInputAndOutputReports", Assert.Single(Warnings))
    End Sub

    <Fact>
    Public Sub AnExchangeFailsAfterDispose()
        Plug(AdapterA)
        Dim Adapter As UsbHid = CType(Assert.Single(UsbHid.FindHids("")), UsbHid)
        Adapter.Dispose()
        Dim Reply() As Byte = Nothing
        Assert.False(Exchange(Adapter, {1}, Reply))
    End Sub

    <Fact>
    Public Sub AnAttachedDeviceRaisesAWarningThenDeviceAttachedWithItsPath()
        Plug(AdapterA)
        Dim Heard As New List(Of String)
        Dim Attached As New ManualResetEvent(False)
        Dim OnWarning As UsbHid.WarningEventHandler = Sub(e) Heard.Add(e.Message)
        Dim OnAttached As UsbHid.DeviceAttachedEventHandler =
            Sub(e)
                ' Notices about other devices can reach this handler too, so only B's path sets
                ' the event.
                If e.Pathname_Matches(PathOf(AdapterB)) Then Heard.Add("attached") : Attached.Set()
            End Sub
        AddHandler UsbHid.Warning, OnWarning
        AddHandler UsbHid.DeviceAttached, OnAttached
        ' Writes the file directly instead of calling Plug, so the wait below is on the event
        ' rather than on a fixed sleep.
        File.WriteAllLines(DeviceFile, {AdapterA, AdapterB})
        Dim Arrived As Boolean = Attached.WaitOne(5000)
        ' The events are Shared, so the handlers are removed before any assert can fail and leave
        ' them attached for later tests.
        RemoveHandler UsbHid.Warning, OnWarning
        RemoveHandler UsbHid.DeviceAttached, OnAttached

        Assert.True(Arrived)
        ' The warning must come before DeviceAttached, and no other warning may be raised.
        Assert.Equal({"a PC device has been attached", "attached"}, Heard)
        Assert.Equal(PathOf(AdapterB), Assert.Single(UsbHid.FindHids(PathOf(AdapterB)).Cast(Of UsbHid)).MyDevicePathName)
    End Sub

    <Fact>
    Public Sub ARemovedAdapterIsMarkedAndItsExchangeFailsWhileTheOtherGoesOn()
        Plug(AdapterA, AdapterB)
        Dim Found As ArrayList = UsbHid.FindHids("")
        Dim A As UsbHid = CType(Found(0), UsbHid), B As UsbHid = CType(Found(1), UsbHid)
        Dim Heard As New List(Of String)
        Dim Detached As New ManualResetEvent(False)
        Dim OnWarning As UsbHid.WarningEventHandler = Sub(e) Heard.Add(e.Message)
        Dim OnDetached As UsbHid.DeviceDetachedEventHandler =
            Sub(e)
                ' Sets the event only once B already reports detached, so the check after the wait
                ' sees it marked.
                If e.Pathname_Matches(B.MyDevicePathName) AndAlso Not B.MyAdapterIsAttatched() Then Detached.Set()
            End Sub
        AddHandler UsbHid.Warning, OnWarning
        AddHandler UsbHid.DeviceDetached, OnDetached
        File.WriteAllLines(DeviceFile, {AdapterA})
        Dim Removed As Boolean = Detached.WaitOne(5000)
        RemoveHandler UsbHid.Warning, OnWarning
        RemoveHandler UsbHid.DeviceDetached, OnDetached

        Assert.True(Removed)
        Assert.Equal({"a PC device has been removed"}, Heard)
        Dim Reply() As Byte = Nothing
        Assert.False(Exchange(B, {1}, Reply))
        Assert.True(A.MyAdapterIsAttatched())
        Assert.True(Exchange(A, {1}, Reply))
    End Sub

End Class
