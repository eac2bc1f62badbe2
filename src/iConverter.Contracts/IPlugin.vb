''' <summary>
''' Common plugin contract that reports its PluginTypes kind and a CheckCanRun flag.
''' </summary>
Public Interface IPlugin
    ReadOnly Property PluginType As PluginTypes
    ReadOnly Property CheckCanRun As Boolean
End Interface
