' Millisecond ticks masked to 31 bits so they never go negative, with elapsed time taken modulo
' 2^31.
Option Strict On
<DebuggerNonUserCode()> _
Friend Class TickCountSpan
    Public Shared ReadOnly Property TickCount31() As Integer
        Get
            Return Environment.TickCount And &H7FFFFFFF
        End Get
    End Property
    Public Shared Function GetElapsedTickCount31(ByVal iStartTickCount31 As Integer, ByVal iEndTickCount31 As Integer) As Integer
        ' Example: start &H7FFFFFF0 and end &H10 give 16 - 2147483632, which masks to 32, the
        ' forward distance across the wrap.
        Return ((iEndTickCount31 And &H7FFFFFFF) - (iStartTickCount31 And &H7FFFFFFF)) And &H7FFFFFFF ' if (iEndTickCount<iStartTickCount) then the bit 31 will be 1
    End Function
    Public Shared Function GetElapsedTickCount31(ByVal iStartTickCount31 As Integer) As Integer
        Return GetElapsedTickCount31(iStartTickCount31, TickCount31)
    End Function
End Class
