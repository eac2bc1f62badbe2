''' <summary>
''' Тип плагина
''' </summary>
Public Enum PluginTypes
    ''' <summary>
    ''' постобработка IPostProcessing
    ''' </summary>
    PostProcess
    ''' <summary>
    ''' The same kind as PostProcess, under the name the program and the extension library use.
    ''' </summary>
    PostProcessing = PostProcess
    ''' <summary>
    ''' отправка ISend
    ''' </summary>
    Send
End Enum
