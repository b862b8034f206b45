' Builds one delimited line of text in a StringBuilder. AppendNewField puts FieldDelimiter before
' every field except the first, and Append continues the current field without one. ToString
' returns the accumulated text.
Imports System.Text

Friend Class TextRecordBuilder
    Public ReadOnly TextBuilder As StringBuilder
    Public ReadOnly FieldDelimiter As String

    Public Sub New(ByVal szFieldDelimiter As String)
        TextBuilder = New StringBuilder()
        If szFieldDelimiter Is Nothing Then
            ' A null delimiter falls back to comma-space; an empty string is kept as given.
            szFieldDelimiter = ", "
        End If
        FieldDelimiter = szFieldDelimiter
    End Sub

    Public Sub Append(ByVal ParamArray szFieldTexts As String())
        If szFieldTexts IsNot Nothing Then
            Dim i As Integer
            For i = 0 To szFieldTexts.Length() - 1
                TextBuilder.Append(szFieldTexts(i))
            Next i
        End If
    End Sub

    Public Sub AppendNewField()
        With TextBuilder
            ' An empty builder gets no delimiter, so the first field never starts with one.
            If .Length() > 0 Then
                .Append(FieldDelimiter)
            End If
        End With
    End Sub

    Public Sub AppendNewField(ByVal ParamArray szFieldTexts As String())
        Dim iLen As Integer = 0
        If szFieldTexts IsNot Nothing Then
            Dim i As Integer
            For i = 0 To szFieldTexts.Length() - 1
                If szFieldTexts(i) IsNot Nothing Then
                    iLen += szFieldTexts(i).Length()
                End If
            Next i
        End If
        ' If every text is null or empty, nothing is added, not even a delimiter; e.g.
        ' AppendNewField("", Nothing) leaves the builder unchanged.
        If iLen > 0 Then
            Call AppendNewField()
            Call Append(szFieldTexts)
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return TextBuilder.ToString()
    End Function
End Class
