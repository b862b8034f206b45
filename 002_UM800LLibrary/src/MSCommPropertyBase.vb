' Base for setting objects that apply themselves to one concrete comm type. A caller hands
' SetProperty any IMSComm; it casts that to the type parameter and, on success, passes it to the
' subclass's OnUpdateProperty. The interface member routes to the same method.
Option Strict On

Public MustInherit Class MSCommPropertyBase(Of IMSCommType As IMSComm) : Implements IMSCommProperty
    Protected Friend MustOverride Sub OnUpdateProperty(ByVal oMSComm As IMSCommType)
    Protected Friend ReadOnly Property MSCommType() As Type
        Get
            Return GetType(IMSCommType)
        End Get
    End Property
    Protected Friend Function SetProperty(ByVal oIMSComm As IMSComm) As Boolean
        Dim bReturns As Boolean
        Dim oMSComm As IMSCommType

        bReturns = False
        Try
            ' A comm of another type makes DirectCast throw, and that is caught below, so the
            ' result is False; Nothing casts to Nothing and also gives False. Exceptions thrown
            ' inside OnUpdateProperty are swallowed the same way.
            oMSComm = DirectCast(oIMSComm, IMSCommType)
            If (Not oMSComm Is Nothing) Then
                Me.OnUpdateProperty(oMSComm)
                bReturns = True
            End If
        Catch ex As Exception
            oMSComm = Nothing
        End Try
        Return bReturns
    End Function
    Private Function IMSCommProperty_SetProperty(ByVal oIMSComm As IMSComm) As Boolean Implements IMSCommProperty.SetProperty
        Return Me.SetProperty(oIMSComm)
    End Function
End Class
