''' <summary>
''' Shared base for plug-in and provider metadata; both inherit Name and Description.
''' </summary>
Public Interface IBaseMetadata
    ''' <summary>
    ''' имя плагина
    ''' </summary>
    ReadOnly Property Name As String
    ''' <summary>
    ''' описание плагина
    ''' </summary>
    ReadOnly Property Description As String
End Interface
