Partial Class USBMessageFilter
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing AndAlso Me.InvokeRequired Then
            Dim MyDisposeInvoker As New DisposeDelegate(AddressOf Dispose)
            Me.Invoke(MyDisposeInvoker, New Object() {disposing})
        Else
            Unregister()
            If (disposing) Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End If
    End Sub

    ' Required by the Windows Form Designer.
    Private components As System.ComponentModel.IContainer

    ' Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        components = New System.ComponentModel.Container
        '
        ' USBMessageFilter
        '
        Me.Text = "EventHandler"

    End Sub

End Class
