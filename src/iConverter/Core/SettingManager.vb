' Keeps one cached SettingInfo for the application, loaded lazily from My.Settings on first read
' and written back only when Save is called. Update replaces the cache and then clears the
' encoding list and reapplies plugin processer selections. Reset restores My.Settings defaults,
' resets each plugin settings object and reloads the cache.
Imports iConverter.Configuration

Namespace Core
''' <summary>
''' 设置管理器
''' </summary>
Module SettingManager
    Private _settings As SettingInfo
    Public ReadOnly Property Settings As SettingInfo
        Get
            ' The first read loads from storage; later reads return the same object, so edits to
            ' it are seen everywhere before Save.
            If _settings Is Nothing Then _settings = GetSettings()
            Return _settings
        End Get
    End Property

    Public Sub Update(info As SettingInfo)
        If info Is Nothing Then Exit Sub
        ' The cache holds the result of Clone, not info itself.
        _settings = info.Clone
        ' The cache is replaced first because UpdateProcessers reads UsePostProcessings through
        ' Settings.
        ClearEncodingList()
        UpdateProcessers()
    End Sub


    Public Function GetSettings() As SettingInfo
        ' Reload discards unsaved in-memory changes to My.Settings, so the result reflects stored
        ' values.
        My.Settings.Reload() '加载信息
        Dim ret As New SettingInfo

        With ret
            ' Stored values that are Nothing leave SettingInfo's own defaults in place.
            If My.Settings.SelectEncodings IsNot Nothing Then .EncodingList = My.Settings.SelectEncodings

            .isBackupSaveDocument = My.Settings.isBackupSaveDocument
            .isUseAdvancedDestinationEncodingList = My.Settings.isUseAdvancedDestinationEncoding
            Dim CDC As New System.Configuration.CommaDelimitedStringCollectionConverter()
            ' Extensions are stored as one comma-separated string; for example "txt,log" parses
            ' into a collection of two items.
            If String.IsNullOrEmpty(My.Settings.FileExtensions) = False Then .KnowFileExtensions = CType(CDC.ConvertFromString(My.Settings.FileExtensions), System.Configuration.CommaDelimitedStringCollection)
            If String.IsNullOrEmpty(My.Settings.NotbeOpendFileExtensions) = False Then .NotbeOpendFileExtensions = CType(CDC.ConvertFromString(My.Settings.NotbeOpendFileExtensions), System.Configuration.CommaDelimitedStringCollection)

            .isSkipUnicodeConversion = My.Settings.isSkipUnicodeConversion

            If My.Settings.DisabledPluginProviders IsNot Nothing Then .DisabledPluginProviders = My.Settings.DisabledPluginProviders
            '批量降码
            .isBatchConvertAfterAutoClose = My.Settings.isBatchConvertAfterAutoClose

            '后期处理
            If My.Settings.PluginPostProcessings IsNot Nothing Then .UsePostProcessings = My.Settings.PluginPostProcessings
            '自动处理
            .isAutoUsePostProcessings = My.Settings.isAutoUsePostProcessings

        End With
        Return ret
    End Function

    ''' <summary>
    ''' Writes from _settings, so Settings, Update or Refresh must have filled it first; the
    ''' extension collections go back through ToString as comma-separated text.
    ''' </summary>
    Public Sub Save()
        With _settings
            My.Settings.SelectEncodings = .EncodingList
            My.Settings.FileExtensions = .KnowFileExtensions.ToString
            My.Settings.NotbeOpendFileExtensions = .NotbeOpendFileExtensions.ToString
            '禁用插件
            My.Settings.DisabledPluginProviders = .DisabledPluginProviders
            '后期处理
            My.Settings.PluginPostProcessings = .UsePostProcessings

            '备份
            My.Settings.isBackupSaveDocument = .isBackupSaveDocument
            My.Settings.isUseAdvancedDestinationEncoding = .isUseAdvancedDestinationEncodingList

            My.Settings.isSkipUnicodeConversion = .isSkipUnicodeConversion

            My.Settings.isBatchConvertAfterAutoClose = .isBatchConvertAfterAutoClose
            '自动处理
            My.Settings.isAutoUsePostProcessings = .isAutoUsePostProcessings

        End With
        My.Settings.Save()
    End Sub

    Public Sub Reset()
        My.Settings.Reset()
        ' Plugin settings are reset before Refresh rebuilds the cache from the now-default
        ' My.Settings.
        PluginsManager.ResetAllSettings()
        Refresh()
    End Sub

    Public Sub Refresh()
        _settings = Nothing
        _settings = GetSettings()
    End Sub

End Module
End Namespace
