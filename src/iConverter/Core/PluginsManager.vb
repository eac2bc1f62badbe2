' Loads plugin providers once through an ExtensionsManager and indexes them by GUID in shared
' dictionaries: every provider, each post-processing plugin, its processers, each send plugin and
' each configurable settings object. The public lookups and collections read from these
' dictionaries. Initialize must run first; before it the dictionaries are Nothing, so lookups
' return Nothing and collections are empty. Providers listed as disabled stay in the provider
' dictionary, but their plugins are not indexed. UpdateProcessers applies the saved
' post-processing choices and raises ProvidersChanged, and EnablePlugin and DisablePlugin add or
' remove a provider's entries at runtime.
Imports iConverter.Extensions
Imports iConverter.Contracts

Namespace Core
''' <summary>
''' 插件管理器。
''' </summary>
Public Module PluginsManager
    ''' <summary>
    ''' 扩展管理器
    ''' </summary>
    Private Property Extensions As ExtensionsManager
    ''' <summary>
    ''' Holds every provider the ExtensionsManager returned, enabled or not; the other dictionaries
    ''' hold only entries from providers that were initialized.
    ''' </summary>
    Private Property DictPluginsProvider As Dictionary(Of Guid, PluginProvider)
    Private Property DictPostProcessing As Dictionary(Of Guid, PostProcessing)
    ''' <summary>
    ''' Keyed by each processer's own ID, flattened from the Processings of every indexed
    ''' post-processing plugin, so a processer is found without knowing its parent plugin.
    ''' </summary>
    Private Property DictProcesser As Dictionary(Of Guid, Processer)
    Private Property DictSend As Dictionary(Of Guid, Send)
    ''' <summary>
    ''' Only providers whose CanConfigure is True and whose Plugins is not Nothing get an entry
    ''' here; ResetAllSettings resets these.
    ''' </summary>
    Private Property DictSettingsProvider As Dictionary(Of Guid, System.Configuration.ApplicationSettingsBase)
    ''' <summary>
    ''' 插件处理程序更改事件。
    ''' </summary>
    Public Event ProvidersChanged As EventHandler
    ''' <summary>
    ''' Creates a new ExtensionsManager and new dictionaries on each call, so calling it again
    ''' discards what was indexed before. Dictionary.Add throws ArgumentException if two providers,
    ''' plugins or processers share an ID.
    ''' </summary>
    Friend Sub Initialize()
        '加载插件
        Extensions = New ExtensionsManager
        Dim allProviders = Extensions.Providers
        ' A Nothing provider list stops initialization here, before any dictionary is created.
        If allProviders Is Nothing Then Throw New InvalidOperationException(" Extensions  Provider is nothing.!")
        '如果禁用这里将不加载
        DictPluginsProvider = New Dictionary(Of Guid, PluginProvider)
        DictPostProcessing = New Dictionary(Of Guid, PostProcessing)
        DictProcesser = New Dictionary(Of Guid, Processer)
        DictSend = New Dictionary(Of Guid, Send)
        DictSettingsProvider = New Dictionary(Of Guid, System.Configuration.ApplicationSettingsBase)
        ' Read through the Settings property, which loads the settings from storage on first
        ' access.
        Dim dis = Settings.DisabledPluginProviders
        For Each item In allProviders
            ' Disabled providers are added too, so EnablePlugin and GetProvider can still find
            ' them by ID.
            DictPluginsProvider.Add(item.ID, item)
            If dis.Contains(item.ID) = True Then
                ' Clearing IsEnabled rather than skipping the provider makes UpdateProcessers
                ' ignore its saved choices.
                item.IsEnabled = False
            Else
                InitializePluginProvider(item)
            End If
        Next
        ' Runs only after every provider is indexed, because applying saved selections needs
        ' DictPostProcessing and DictProcesser filled.
        UpdateProcessers()
    End Sub

    ''' <summary>
    ''' Indexes one provider's PostProcessing plugins with their processers, and its Send plugins;
    ''' other plugin types are ignored. A provider whose Plugins is Nothing adds nothing, not even
    ''' its settings.
    ''' </summary>
    Private Sub InitializePluginProvider(item As Extensions.PluginProvider)
        Dim plugins = item.Plugins
        If plugins Is Nothing Then Exit Sub
        ' Add throws if the ID is already present, so a provider must not be indexed twice without
        ' being deinitialized in between.
        If item.CanConfigure Then DictSettingsProvider.Add(item.ID, item.Settings)
        For Each cb In plugins
            Select Case cb.PluginType
                Case PluginTypes.PostProcessing
                    ' The PluginType check makes this cast hold, since CreatePlugins builds a
                    ' PostProcessing object for that type.
                    Dim p = CType(cb, PostProcessing)
                    DictPostProcessing.Add(cb.ID, p)
                    For Each pr In p.Processings
                        DictProcesser.Add(pr.ID, pr)
                    Next
                Case PluginTypes.Send
                    DictSend.Add(cb.ID, CType(cb, Send))
            End Select
        Next
    End Sub

#Region "扩展"

    ''' <summary>
    ''' 更新处理程序。
    ''' </summary>
    Public Sub UpdateProcessers()
        ' Each saved entry names a provider, a post-processing plugin and the processer to select
        ' in it. An entry is applied only if its provider is known and enabled, its
        ' post-processing and processer are indexed, and no earlier entry has already set that
        ' post-processing.
        Dim usePostProcessings = Settings.UsePostProcessings
        Dim PostProcessingID As New HashSet(Of Guid)
        For Each item In usePostProcessings
            If DictPluginsProvider.ContainsKey(item.ProviderID) Then
                Dim provider = DictPluginsProvider(item.ProviderID)
                ' For example, with entries (post P, processer X) then (post P, processer Y), the
                ' first selects X, clears Y and records P, so the second is skipped.
                If provider.IsEnabled AndAlso PostProcessingID.Contains(item.PostProcessingID) = False AndAlso DictPostProcessing.ContainsKey(item.PostProcessingID) AndAlso DictProcesser.ContainsKey(item.SelectProcesserID) Then
                    Dim post = DictPostProcessing(item.PostProcessingID)
                    For Each pr In post.Processings
                        ' Every processer of the plugin is assigned, True only for the chosen ID,
                        ' so any earlier selection in the group is cleared.
                        pr.isSelected = (pr.ID = item.SelectProcesserID)
                    Next
                    PostProcessingID.Add(item.PostProcessingID)
                End If
            End If
        Next
        ' The sender is Nothing because a module has no instance; handlers read the current state
        ' from the collections.
        RaiseEvent ProvidersChanged(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' 获取已加载的插件提供程序集合。
    ''' </summary>
    Public ReadOnly Property Providers As System.Collections.Generic.IEnumerable(Of PluginProvider)
        Get
            ' Before Initialize the dictionary is Nothing, so an empty sequence is returned
            ' instead of failing.
            If DictPluginsProvider Is Nothing Then Return System.Linq.Enumerable.Empty(Of PluginProvider)
            ' _DictPluginsProvider is the backing field of the DictPluginsProvider auto-property,
            ' so this is the same dictionary.
            Return _DictPluginsProvider.Values
        End Get

    End Property

    ''' <summary>
    ''' 获取已加载的具有后期处理功能的<see cref="PostProcessing"/>集合。
    ''' </summary>
    Public ReadOnly Property PostProcessings As System.Collections.Generic.IEnumerable(Of PostProcessing)
        Get
            If DictPostProcessing Is Nothing Then Return System.Linq.Enumerable.Empty(Of PostProcessing)
            ' The saved order is captured on each read, so the result follows the current
            ' UsePostProcessings order.
            Dim ids = (From x In Settings.UsePostProcessings Select x.PostProcessingID).ToList
            ' Plugins missing from the saved list get Integer.MaxValue and sort last; saved order
            ' [Q, P] with loaded P, Q, R gives Q (0), P (1), R (MaxValue).
            Dim getIndex = Function(id As Guid)
                               Dim index = ids.IndexOf(id)
                               If index <> -1 Then Return index
                               Return Integer.MaxValue
                           End Function
            ' The query is deferred, and Order By is stable, so unlisted plugins keep dictionary
            ' order among themselves.
            Return From item In DictPostProcessing.Values
                   Let Index = getIndex(item.ID)
                   Order By Index
                   Select item
        End Get
    End Property


    ''' <summary>
    ''' 获取已加载的具有处理功能的<see cref="Processer"/>集合。
    ''' </summary>
    Public ReadOnly Property Processers As System.Collections.Generic.IEnumerable(Of Processer)
        Get
            If DictProcesser Is Nothing Then Return System.Linq.Enumerable.Empty(Of Processer)
            Return DictProcesser.Values
        End Get
    End Property

    ''' <summary>
    ''' 获取已加载的具有发送功能的<see cref="Send"/>集合。
    ''' </summary>
    Public ReadOnly Property Sends As System.Collections.Generic.IEnumerable(Of Send)
        Get
            If DictSend Is Nothing Then Return System.Linq.Enumerable.Empty(Of Send)
            Return DictSend.Values
        End Get
    End Property
#End Region


    ''' <summary>
    ''' 按GUID获取插件提供程序。
    ''' </summary>
    ''' <param name="id"> GUID号。 </param>
    Public Function GetProvider(ByVal id As Guid) As PluginProvider

        ' Returns Nothing both before Initialize and for unknown IDs; disabled providers are still
        ' found.
        If DictPluginsProvider IsNot Nothing AndAlso DictPluginsProvider.ContainsKey(id) Then Return DictPluginsProvider(id)
        Return Nothing
    End Function

    ''' <summary>
    ''' 按GUID获取 <see cref="PostProcessing"/>。
    ''' </summary>
    ''' <param name="id"> GUID号。 </param>
    Public Function GetPostProcessing(ByVal id As Guid) As PostProcessing
        ' Only plugins of initialized providers are indexed, so a plugin of a disabled provider
        ' gives Nothing.
        If DictPostProcessing IsNot Nothing AndAlso DictPostProcessing.ContainsKey(id) Then Return DictPostProcessing(id)
        Return Nothing
    End Function

    ''' <summary>
    ''' 按GUID获取具有处理功能的<see cref="Processer"/>。
    ''' </summary>
    ''' <param name="id"> GUID号。 </param>
    Public Function GetProcesser(ByVal id As Guid) As Processer
        If DictProcesser IsNot Nothing AndAlso DictProcesser.ContainsKey(id) Then Return DictProcesser(id)
        Return Nothing
    End Function


    ''' <summary>
    ''' 按GUID获取具有发送功能的<see cref="Send"/>。
    ''' </summary>
    ''' <param name="id"> GUID号。 </param>
    Public Function GetSend(ByVal id As Guid) As Send
        If DictSend IsNot Nothing AndAlso DictSend.ContainsKey(id) Then Return DictSend(id)
        Return Nothing
    End Function

    ''' <summary>
    ''' 重置全部设置
    ''' </summary>
    Public Sub ResetAllSettings()
        ' Covers only configurable providers currently initialized; a provider removed by
        ' DisablePlugin has no entry and is not reset here.
        For Each item In DictSettingsProvider
            item.Value.Reset()
        Next
    End Sub

    ''' <summary>
    ''' 禁用插件
    ''' </summary>
    Public Sub DisablePlugin(p As PluginProvider)
        ' Looks up by ID, so the stored instance is the one changed even when p is a different
        ' object with the same ID.
        If p IsNot Nothing AndAlso DictPluginsProvider.ContainsKey(p.ID) Then
            Dim pm = DictPluginsProvider(p.ID)
            DeinitializePluginProvider(pm)
            pm.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Removes the same keys InitializePluginProvider added; Dictionary.Remove on a missing key
    ''' returns False without throwing.
    ''' </summary>
    Private Sub DeinitializePluginProvider(item As Extensions.PluginProvider)

        If item.CanConfigure Then DictSettingsProvider.Remove(item.ID)
        ' A disabled provider has no plugins, so disabling it again changes nothing.
        If item.Plugins Is Nothing Then Exit Sub
        For Each cb In item.Plugins
            Select Case cb.PluginType
                Case PluginTypes.PostProcessing
                    Dim p = CType(cb, PostProcessing)
                    DictPostProcessing.Remove(cb.ID)
                    For Each pr In p.Processings
                        DictProcesser.Remove(pr.ID)
                    Next
                Case PluginTypes.Send
                    DictSend.Remove(cb.ID)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' 启用插件
    ''' </summary>
    Public Sub EnablePlugin(p As PluginProvider)
        If p IsNot Nothing AndAlso DictPluginsProvider.ContainsKey(p.ID) Then
            Dim pm = DictPluginsProvider(p.ID)
            ' IsEnabled is set before indexing and UpdateProcessers runs last, because
            ' UpdateProcessers skips disabled providers and needs the new entries to restore their
            ' saved selections.
            pm.IsEnabled = True
            InitializePluginProvider(pm)
            UpdateProcessers()
        End If
    End Sub

End Module
End Namespace
