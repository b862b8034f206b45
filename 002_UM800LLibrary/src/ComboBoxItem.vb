''' <summary>
''' A combo box entry: a value and the text shown for it.
''' </summary>
<DebuggerNonUserCode()> _
Public Class ComboBoxItem

    Public ReadOnly IsDefault As Boolean
    Public ReadOnly Value As Object
    Public ReadOnly Text As String

    Public Sub New(ByVal bIsDefault As Boolean, ByVal oValue As Object, ByVal szText As String)
        IsDefault = bIsDefault
        Value = oValue
        Text = szText
    End Sub

    Public Sub New(ByVal oValue As Object, ByVal szText As String)
        MyClass.New(False, oValue, szText)
    End Sub

    ''' <summary>
    ''' The text a ComboBox shows.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Text
    End Function

End Class
