' Plugin metadata that adds a Guid ID and two bitmap icons to the inherited name and description.
Imports System.Drawing

Public Interface IPluginMetadata
    Inherits IBaseMetadata
    ''' <summary>
    ''' Ид плагина
    ''' </summary>
    ReadOnly Property ID As Guid
    ReadOnly Property SmallIcon As Bitmap
    ReadOnly Property Icon As Bitmap
End Interface
