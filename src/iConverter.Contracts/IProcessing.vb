Imports System.Collections.Generic
Public Interface IProcessing

    Sub Processing(doc As IConvertDocument)
End Interface

''' <summary>
''' One post-processing plug-in supplies several IProcessing steps; IProcessing itself is not an
''' IPlugin.
''' </summary>
Public Interface IPostProcessing
    Inherits IPlugin
    Function GetProcessings() As IEnumerable(Of IProcessing)
End Interface

''' <summary>
''' Describes one IProcessing step: ID, Name, Description and both icons.
''' </summary>
Public Interface IProcessingMetadata
    Inherits IPluginMetadata
End Interface

Public Interface IPostProcessingMetadata
    Inherits IPluginMetadata
End Interface
