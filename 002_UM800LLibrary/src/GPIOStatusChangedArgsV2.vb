' Event arguments for a GPIO status change; the override turns the stored Status value into a
' GPIOStatusListV2.
Option Strict On

''' <summary>
''' GPIO status changed event args for the GPIOStatusListV2
''' </summary>
<Global.System.Diagnostics.DebuggerNonUserCode(), _
 Global.System.Diagnostics.DebuggerDisplayAttribute("DeviceID: {DeviceID}, SourceID: {SourceID}, Mask: {Mask}, Status: {Status}")> _
 Public Class GPIOStatusChangedArgsV2 : Inherits GPIOStatusChangedArgs

    Public Sub New(ByVal iDeviceID As Integer, ByVal iSourceID As DeviceEventArgsBase.DeviceSourceIDConstants, ByVal iMask As Integer, ByVal iStatus As Integer)
        ' Status is passed ahead of mask here, the reverse of this constructor's own parameter
        ' order.
        MyBase.New(iDeviceID, iSourceID, iStatus, iMask)
    End Sub
    Public Overrides Function ToGPIOStatusList() As UM800L.GPIOStatusList
        Return New UM800L.GPIOStatusListV2(Me.Status)
    End Function

End Class
