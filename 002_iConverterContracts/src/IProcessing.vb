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
