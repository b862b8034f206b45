Option Strict On
''' <summary>
''' Times one period in milliseconds. The constructor starts the period, and so do Reset and
''' every assignment to Timeout: GNetPlus sets Timeout and then polls IsTimeout.
''' </summary>
<DebuggerNonUserCode()> _
Public Class Timeout
    Private m_iTimeout As Integer
    Private m_iStartTickCount31 As Integer

    Public Sub New()
        Me.New(0)
    End Sub
    Public Sub New(ByVal iTimeout As Integer)
        Me.Timeout = iTimeout
    End Sub
    Public WriteOnly Property Timeout() As Integer
        Set(ByVal value As Integer)
            m_iTimeout = value
            Reset()
        End Set
    End Property
    Public Sub Reset()
        m_iStartTickCount31 = TickCountSpan.TickCount31
    End Sub
    Public ReadOnly Property IsTimeout() As Boolean
        Get
            Return TickCountSpan.GetElapsedTickCount31(m_iStartTickCount31) >= m_iTimeout
        End Get
    End Property
End Class
