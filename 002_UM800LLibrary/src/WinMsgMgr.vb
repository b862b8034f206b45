' Turns Windows device-change broadcasts received by this window into .NET events. WndProc
' inspects WM_DEVICECHANGE: arrival or removal of a port device raises DeviceChanged with the port
' name, and a device-node change raises DeviceNodesChanged. Both are queued with BeginInvoke, so
' handlers run on the window's thread after the current message returns. Every message also goes
' out through WindowProc before the base window procedure handles it.
Imports System.Runtime.InteropServices

<System.Diagnostics.DebuggerNonUserCode()> _
Friend Class WinMsgMgr
    Inherits MessageWindow

    Public Event WindowProc(ByRef oMsg As System.Windows.Forms.Message)

    Private Const WM_DEVICECHANGE As Integer = &H219   ' 改变硬件
    Private Const DBT_DEVTYP_OEM As Integer = &H0
    Private Const DBT_DEVTYP_DEVNODE As Integer = &H1       ' 设备节点
    Private Const DBT_DEVTYP_VOLUME As Integer = &H2        ' 逻辑卷
    Private Const DBT_DEVTYP_PORT As Integer = &H3          ' 端口
    Private Const DBT_DEVTYP_NET As Integer = &H4           ' 网络资源

    ' 设备改变消息的事件常数
    Private Const DBT_DEVNODES_CHANGED As Integer = 7   ' 设备节点数已改变
    Private Const DBT_DEVICEARRIVAL As Integer = &H8000           ' 一个新设备已添加
    Private Const DBT_DEVICEQUERYREMOVE As Integer = &H8001       ' 设备已被请求删除
    Private Const DBT_DEVICEQUERYREMOVEFAILED As Integer = &H8002 ' 删除设备的请求已被取消
    Private Const DBT_DEVICEREMOVEPENDING As Integer = &H8003     ' 设备将被删除 不能被阻止
    Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004    ' 设备已被删除
    Private Const DBT_DEVICETYPESPECIFIC As Integer = &H8005      ' 设备设备指定事件

    ''' <summary>
    ''' The values equal the wParam codes, so the raw wParam is passed straight through as the
    ''' action.
    ''' </summary>
    Public Enum DeviceChangeConstants
        DBT_DEVICEARRIVAL = &H8000&           ' 一个新设备已添加
        DBT_DEVICEREMOVECOMPLETE = &H8004&    ' 设备已被删除
    End Enum
    ''' <summary>
    ''' Port form of the device broadcast header; the name is marshalled as a fixed 32-character
    ''' buffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Private Structure DEV_BROADCAST_PORT
        Public DBCP_Size As Integer         ' Size of the structure
        Public DBCP_DeviceType As Integer   ' Set to DBT_DEVTYP_PORT 
        Public DBCP_Reserved As Integer     ' Reserved
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public DBCP_Names As String ' char[32] Port name; 32 should be enough for a *LPT[n] or COM[n] device
    End Structure
    
    Public Event DeviceChanged(ByVal szDevice As String, ByVal iAction As DeviceChangeConstants)
    Public Event DeviceNodesChanged()

    Private Delegate Sub DeviceNodesChangedHandler()
    ''' <summary>
    ''' The delegates are kept in fields so each posted notification reuses them.
    ''' </summary>
    Private m_oDeviceNodesChangedHandler As New DeviceNodesChangedHandler(AddressOf WinMsgMgr_DeviceNodesChanged)
    Private Delegate Sub DeviceChangedHandler(ByVal szDevice As String, ByVal iAction As DeviceChangeConstants)
    Private m_oDeviceChangedHandler As New DeviceChangedHandler(AddressOf WinMsgMgr_DeviceChanged)

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub WndProc(ByRef oMsg As System.Windows.Forms.Message)
        With oMsg
            Select Case .Msg
                Case WM_DEVICECHANGE
                    Select Case .WParam.ToInt32
                        Case DBT_DEVICEARRIVAL, DBT_DEVICEREMOVECOMPLETE

                            ' Only the device-type field is trusted before the port check;
                            ' non-port broadcasts are ignored.
                            Dim oDEV_BROADCAST_PORT As DEV_BROADCAST_PORT = Marshal.PtrToStructure(.LParam, GetType(DEV_BROADCAST_PORT))
                            If oDEV_BROADCAST_PORT.DBCP_DeviceType = DBT_DEVTYP_PORT Then ' Port
                                Dim szDevice As String = Nothing
                                ' The three Integer fields take 12 bytes; only a reported size
                                ' above 14 leaves room for name text, otherwise handlers receive
                                ' Nothing.
                                If oDEV_BROADCAST_PORT.DBCP_Size > 14 Then
                                    szDevice = oDEV_BROADCAST_PORT.DBCP_Names
                                End If
                                Try
                                    ' Posting rather than raising inline lets WndProc return to
                                    ' Windows before handlers run.
                                    Me.BeginInvoke(m_oDeviceChangedHandler, szDevice, .WParam.ToInt32)
                                Catch oEx As Exception
                                    ' Trap errors if this instance was disposed
                                End Try
                            End If
                        Case DBT_DEVNODES_CHANGED
                            Try
                                Me.BeginInvoke(m_oDeviceNodesChangedHandler)
                            Catch oEx As Exception
                                ' Trap errors if this instance was disposed
                            End Try
                    End Select
            End Select
        End With
        Try
            ' Raised for every message, device changes included; because the message is passed
            ' ByRef, a handler can alter it before MyBase.WndProc sees it.
            RaiseEvent WindowProc(oMsg)
        Catch oEx As Exception
            ' Ignore errors if this instance has no event sink
        End Try
        ' The base is MessageWindow, which swallows exceptions from default processing.
        MyBase.WndProc(oMsg)
    End Sub

    ''' <summary>
    ''' Runs later through BeginInvoke; an exception from a handler stops the remaining handlers but
    ''' is swallowed here instead of reaching the message loop.
    ''' </summary>
    Private Sub WinMsgMgr_DeviceChanged(ByVal szDevice As String, ByVal iAction As DeviceChangeConstants)
        Try
            RaiseEvent DeviceChanged(szDevice, iAction)
        Catch oEx As Exception
            ' Ignore errors if this instance has no event sink
        End Try
    End Sub
    ''' <summary>
    ''' Same deferred, exception-swallowing path as WinMsgMgr_DeviceChanged, with no arguments.
    ''' </summary>
    Private Sub WinMsgMgr_DeviceNodesChanged()
        Try
            RaiseEvent DeviceNodesChanged()
        Catch oEx As Exception
            ' Ignore errors if this instance has no event sink
        End Try
    End Sub
End Class
