''' <summary>
''' Read-only command outcome that exposes an UM800L error code and a success flag.
''' </summary>
Public Interface IUM800LCommandResult
    ReadOnly Property ErrorCode As UM800L.UM800LErrorCode
    ReadOnly Property IsSuccess As Boolean
End Interface
