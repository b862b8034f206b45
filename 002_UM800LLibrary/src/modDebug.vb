''' <summary>
''' Formats an exception's message, module, throwing method and full text, but shows it in a
''' critical message box only when g_bIsShowMsgDisplayException is True, which starts False.
''' </summary>
Friend Module modDebug
    Public g_bIsShowMsgDisplayException As Boolean = False
    Public Sub DisplayException(ByVal moduleName As String, ByVal e As Exception)
        ' Create message
        Dim msg As String
        msg = "Exception: " & e.Message & vbCrLf & _
              "Module: " & moduleName & vbCrLf & _
        "Method: " & e.TargetSite.Name & vbCrLf & _
        "Description: " & e.ToString

        ' Create title
        Dim title As String = "Unexpected Exception"

        If g_bIsShowMsgDisplayException Then
            MsgBox(msg, MsgBoxStyle.Critical, title)
        End If
    End Sub
End Module
