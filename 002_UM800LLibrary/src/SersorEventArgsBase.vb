Imports System.Runtime.InteropServices
Imports System.ComponentModel

''' <summary>
''' Base event data naming the device and the sensor, both fixed at construction. The subclasses add
''' a status or a numeric value.
''' </summary>
<DebuggerNonUserCode()> _
<DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}")> _
Public Class SersorEventArgsBase
    Inherits EventArgs

    Public ReadOnly DeviceID As Integer
    Public ReadOnly SensorID As SensorIDConstants

#Region "Types of Sensor"

    ''' <summary>
    ''' Numbered 0, 1, 2 in declaration order.
    ''' </summary>
    Public Enum SensorIDConstants As Integer
        IR = 0
        AnalogIR
        LaserRanging
    End Enum

#End Region

#Region "Sensor's Status and Value"

    ''' <summary>
    ''' Uncover = 0 and Cover = 1.
    ''' </summary>
    Public Enum SersorIRStatus

        Uncover = 0
        Cover

    End Enum


#End Region

    Public Sub New(ByVal iDeviceID As Integer, _
                   ByVal iSensorID As SensorIDConstants)

        Me.DeviceID = iDeviceID
        Me.SensorID = iSensorID

    End Sub

End Class

''' <summary>
''' Event data carrying the sensor's status as a SersorIRStatus.
''' </summary>
<DebuggerNonUserCode()> _
<DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}, Status: {Status}")> _
Public Class SersorStatusChangedArgs
    Inherits SersorEventArgsBase

    Public ReadOnly Status As SersorIRStatus

    Public Sub New(ByVal iDeviceID As Integer, _
                   ByVal iSensorID As SensorIDConstants, _
                   ByVal iStatus As SersorIRStatus)

        MyBase.New(iDeviceID, iSensorID)
        Me.Status = iStatus

    End Sub

End Class

''' <summary>
''' Event data carrying the sensor's integer value.
''' </summary>
<DebuggerNonUserCode()> _
<DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}, Value: {Value}")> _
Public Class SersorValueChangedArgs
    Inherits SersorEventArgsBase

    Public ReadOnly Value As Integer

    Public Sub New(ByVal iDeviceID As Integer, _
                   ByVal iSensorID As SensorIDConstants, _
                   ByVal iValue As Integer)

        MyBase.New(iDeviceID, iSensorID)
        Me.Value = iValue

    End Sub

End Class
