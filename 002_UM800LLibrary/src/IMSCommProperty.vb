''' <summary>
''' Contract for applying a property to an IMSComm, returning a Boolean result.
''' </summary>
Public Interface IMSCommProperty
    Function SetProperty(ByVal oIMSComm As IMSComm) As Boolean
End Interface
