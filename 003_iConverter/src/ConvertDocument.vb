Class ConvertDocument
    Property Name As String
    Property FileName As String
    Property IsConverted As Boolean
    Property IsChanged As Boolean
    Property Content As New System.Text.StringBuilder
    Public Property ContentString As String
        Get
            Return Content.ToString()
        End Get
        Set(ByVal value As String)
            ' Clear first so the setter replaces the text instead of appending; the builder
            ' instance stays.
            Content.Clear()
            Content.Append(value)
        End Set
    End Property
End Class
