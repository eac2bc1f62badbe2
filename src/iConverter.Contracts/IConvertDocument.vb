''' <summary>
''' текст документа в провайдере
''' </summary>
Public Interface IConvertDocument
    ''' <summary>
    ''' полный путь к файлу процессинга
    ''' </summary>
    ReadOnly Property FileName As String

    ReadOnly Property IsChanged As Boolean
    ''' <summary>
    ''' Контент файла в текстовом представлении
    ''' </summary>
    Property Content As String
    ''' <summary>
    ''' Source and destination encodings are exposed separately, so the file may be read and
    ''' written with different encodings.
    ''' </summary>
    Function GetSourceEncoding() As System.Text.Encoding
    Function GetDestinationEncoding() As System.Text.Encoding
End Interface
