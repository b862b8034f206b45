''' <summary>
''' A window that serves as a message sink; reading Handle in the constructor forces the native
''' window to exist and stores it in hWnd, and WndProc swallows exceptions from base handling.
''' </summary>
Friend Class MessageWindow
    Inherits System.Windows.Forms.Form

    Private Delegate Sub WndProcDelegate(ByRef oMsg As System.Windows.Forms.Message)
    Private m_oWndProcDelegate As New WndProcDelegate(AddressOf WndProc)
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub WndProc(ByRef oMsg As System.Windows.Forms.Message)
        Try
            MyBase.WndProc(oMsg)
        Catch oEx As Exception

        End Try
    End Sub

    Public ReadOnly hWnd As IntPtr

    Public Sub New()
        Me.Capture = True
        Me.Capture = False
        hWnd = Me.Handle
    End Sub
End Class
