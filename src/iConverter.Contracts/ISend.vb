''' <summary>
''' Send-kind plugin contract, where Sending takes an IConvertDocument and ISendMetadata describes
''' such plugins.
''' </summary>
Public Interface ISend
    Inherits IPlugin
    Sub Sending(doc As IConvertDocument)
End Interface

Public Interface ISendMetadata
    Inherits IPluginMetadata
End Interface
