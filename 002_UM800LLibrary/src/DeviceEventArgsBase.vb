''' <summary>
''' A device event ('D' frame): byte 1 is the source ID.
''' </summary>
<DebuggerNonUserCode()> _
<DebuggerDisplay("DeviceID: {DeviceID}, SourceID: {SourceID}")> _
Public Class DeviceEventArgsBase
    Inherits EventArgs

    Public ReadOnly DeviceID As Integer
    Public ReadOnly SourceID As DeviceSourceIDConstants

    Public Enum DeviceSourceIDConstants As Byte
        GPIO = 0
        Status = 1
    End Enum

    Public Sub New(ByVal iDeviceID As Integer, ByVal iSourceID As DeviceSourceIDConstants)
        Me.DeviceID = iDeviceID
        Me.SourceID = iSourceID
    End Sub

End Class

''' <summary>
''' GPIO levels: bit n of Status is the level of pin n, bit n of Mask marks pin n as reported.
''' </summary>
<DebuggerNonUserCode()> _
<DebuggerDisplay("DeviceID: {DeviceID}, SourceID: {SourceID}, Status: {Status}, Mask: {Mask}")> _
Public Class GPIOStatusChangedArgs
    Inherits DeviceEventArgsBase

    Public ReadOnly Status As Integer
    Public ReadOnly Mask As Integer

    Public Sub New(ByVal iDeviceID As Integer, ByVal iSourceID As DeviceSourceIDConstants, ByVal iStatus As Integer, ByVal iMask As Integer)
        MyBase.New(iDeviceID, iSourceID)
        Me.Status = iStatus
        Me.Mask = iMask
    End Sub

    ''' <summary>
    ''' One entry per pin GPIO0 to GPIO15 whose Mask bit is set.
    ''' </summary>
    Public Overridable Function ToGPIOStatusList() As UM800L.GPIOStatusList
        Dim oList As New UM800L.GPIOStatusList()
        For iPin As Integer = UM800L.GPIOPinNoConstants.GPIO0 To UM800L.GPIOPinNoConstants.GPIO15
            If ((Me.Mask >> iPin) And 1) <> 0 Then oList.Add(New UM800L.GPIOStatus(iPin, (Me.Status >> iPin) And 1))
        Next
        Return oList
    End Function

End Class

<DebuggerNonUserCode()> _
<DebuggerDisplay("DeviceID: {DeviceID}, SourceID: {SourceID}, StatusID: {StatusID}, Value: {Value}")> _
Public Class DeviceStatusChangedArgs
    Inherits DeviceEventArgsBase

    ''' <summary>
    ''' The code names no status IDs; an enum needs one member.
    ''' </summary>
    Public Enum StatusIDConstants As Byte
        Working = 0
    End Enum

    Public ReadOnly StatusID As StatusIDConstants
    Public ReadOnly Value As Integer

    Public Sub New(ByVal iDeviceID As Integer, ByVal iSourceID As DeviceSourceIDConstants, ByVal iStatusID As StatusIDConstants, ByVal iValue As Integer)
        MyBase.New(iDeviceID, iSourceID)
        Me.StatusID = iStatusID
        Me.Value = iValue
    End Sub

End Class
