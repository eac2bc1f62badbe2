' A provider lists its plugins and exposes its settings, along with a configurator that loads and
' saves those settings. A companion metadata interface describes the providers themselves.
Imports System.Configuration
Imports System.Collections.Generic

Public Interface IPluginProvider
    ReadOnly Property CanConfigure As Boolean
    ''' <summary>
    ''' конфигуратор настроек провайдера и плагинов
    ''' </summary>
    Function GetConfigurator() As IPluginConfigurator
    ''' <summary>
    ''' настройки провайдера
    ''' </summary>
    Function GetSettings() As ApplicationSettingsBase

    Function GetPlugins() As IEnumerable(Of IPlugin)
End Interface

Public Interface IPluginProviderMetadata
    Inherits IBaseMetadata
    ''' <summary>
    ''' Unlike IPluginMetadata, the ID and Icon here are strings rather than a Guid and a Bitmap.
    ''' </summary>
    ReadOnly Property ID As String
    ReadOnly Property Version As String
    ReadOnly Property Author As String
    ReadOnly Property Icon As String
    ReadOnly Property Type As Type

End Interface
