''' <summary>
''' A combo box entry, shown by its text. The value and the default flag are not kept: nothing
''' reads them, and FrequencyProfileItem keeps its own profile.
''' </summary>
<DebuggerNonUserCode()> _
Public Class ComboBoxItem

    Private ReadOnly m_szText As String

    Public Sub New(ByVal bIsDefault As Boolean, ByVal oValue As Object, ByVal szText As String)
        m_szText = szText
    End Sub

    Public Sub New(ByVal oValue As Object, ByVal szText As String)
        m_szText = szText
    End Sub

    Public Overrides Function ToString() As String
        Return m_szText
    End Function

End Class
