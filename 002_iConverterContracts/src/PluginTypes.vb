''' <summary>
''' Тип плагина
''' </summary>
Public Enum PluginTypes
    ''' <summary>
    ''' постобработка IPostProcessing
    ''' </summary>
    PostProcess
    ''' <summary>
    ''' отправка ISend
    ''' </summary>
    Send
End Enum
