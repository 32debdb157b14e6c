Option Explicit On

''' <summary>
''' Each UsbHid holds one. It has no members: nothing in the library calls one.
''' </summary>
Public Class Debugging

End Class
