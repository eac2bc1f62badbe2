Imports System.Configuration

''' <summary>
''' Load and Unload take the same ApplicationSettingsBase type that IPluginProvider.GetSettings
''' returns.
''' </summary>
Public Interface IPluginConfigurator
    ''' <summary>
    ''' загрузка настроек
    ''' </summary>
    Sub Load(Settings As ApplicationSettingsBase)
    ''' <summary>
    ''' сохранение настроек
    ''' </summary>
    Sub Unload(Settings As ApplicationSettingsBase)
End Interface
