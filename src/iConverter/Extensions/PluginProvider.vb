' Wraps a lazily created plugin provider so the host can list it and use it. Name, description,
' author, ID, version and icon come from the metadata alone. The configurator, settings and plugin
' list come from the provider instance on first request and are then cached. While IsEnabled is
' False those three answer Nothing and CanConfigure answers False, so a disabled provider is not
' instantiated through them. Dispose releases the cached plugins and drops every reference, so no
' member that reaches the metadata or provider should be used afterwards.
Imports System.ComponentModel.Composition
Imports System.Configuration
Imports System.Windows.Media
Imports iConverter.Contracts
Imports Fluent

Namespace Extensions
    Partial Public Class PluginProvider
        Implements IDisposable

#Region "Properties"

#Region "private fields"
        ''' <summary>
        ''' Metadata is readable without creating the provider; reading Value creates the instance
        ''' once, and later reads return that same instance.
        ''' </summary>
        Private _provider As Lazy(Of IPluginProvider, IPluginProviderMetadata)
        Private _icon As ImageSource
        Private _id As Guid

        Private _version As Version
        Private _configurator As IPluginConfigurator
        Private _settings As ApplicationSettingsBase
        Private _plugins As List(Of Plugin)
        Private _IsEnabled As Boolean
#End Region

#Region "metadata"
        Private ReadOnly Property Metadata As IPluginProviderMetadata
            Get
                Return _provider.Metadata
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return Metadata.Description
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Metadata.Name
            End Get
        End Property

        Public ReadOnly Property Author As String
            Get
                Return Metadata.Author
            End Get
        End Property
#End Region

        Public ReadOnly Property Icon As ImageSource
            Get
                Return _icon
            End Get
        End Property

        Public ReadOnly Property ID As Guid
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Version As Version
            Get
                Return _version
            End Get
        End Property

        Private ReadOnly Property Provider As IPluginProvider
            Get
                Return _provider.Value
            End Get
        End Property

        Public ReadOnly Property CanConfigure As Boolean
            Get
                ' AndAlso short-circuits, so a disabled provider answers False without touching
                ' Provider and therefore without creating the instance.
                Return IsEnabled AndAlso Provider.CanConfigure
            End Get
        End Property

        Public ReadOnly Property Configurator As IPluginConfigurator
            Get
                If Not IsEnabled Then Return Nothing
                ' The cache is keyed on Nothing, so if GetConfigurator returns Nothing the
                ' provider is asked again on every later read; a cached value survives IsEnabled
                ' being switched off and back on.
                If _configurator Is Nothing Then
                    _configurator = Provider.GetConfigurator()
                End If
                Return _configurator
            End Get
        End Property

        Public ReadOnly Property Settings As ApplicationSettingsBase
            Get
                If Not IsEnabled Then Return Nothing
                If _settings Is Nothing Then
                    _settings = Provider.GetSettings()
                End If
                Return _settings
            End Get
        End Property

        Public ReadOnly Property Plugins As List(Of Plugin)
            Get
                If Not IsEnabled Then Return Nothing
                If _plugins Is Nothing Then
                    ' Built once from the provider's plugins through ExtensionsFactory, with this
                    ' provider passed as owner; this list is what Dispose walks to dispose each
                    ' plugin.
                    _plugins = ExtensionsFactory.CreatePlugins(Me, Provider.GetPlugins)
                End If
                Return _plugins
            End Get
        End Property

        Friend Property IsEnabled As Boolean
            Get
                Return _IsEnabled
            End Get
            Set(value As Boolean)
                    ' Changing the flag does not clear the cached configurator, settings or
                    ' plugins; it only gates the getters above.
                    _IsEnabled = value
            End Set
        End Property
#End Region


        Friend Sub New(provider As Lazy(Of IPluginProvider, IPluginProviderMetadata))
            Me.New(provider, True)
        End Sub

        Friend Sub New(provider As Lazy(Of IPluginProvider, IPluginProviderMetadata), isEnabled As Boolean)
            _provider = provider
            _IsEnabled = isEnabled
            ' These reads go through Lazy.Metadata only, so constructing the wrapper does not
            ' create the provider; an ID or version value that the Guid or Version constructor
            ' rejects makes construction throw.
            _id = New Guid(Metadata.ID)
            _version = New Version(Metadata.Version)
            _icon = ExtensionsFactory.TryGetImageSource(Metadata.Icon)
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' 检测冗余的调用

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                ' Plugins are disposed only on an explicit Dispose call, and only if the list was
                ' ever built; the references below are dropped either way.
                If disposing AndAlso _plugins IsNot Nothing Then
                    For Each plugin In _plugins
                        plugin.Dispose()
                    Next
                    _plugins.Clear()
                End If

                _configurator = Nothing
                _icon = Nothing
                _plugins = Nothing
                _settings = Nothing
                _version = Nothing
                _provider = Nothing
            End If
            Me.disposedValue = True
        End Sub

        ' 添加此代码是为了正确实现可处置模式。
        Public Sub Dispose() Implements IDisposable.Dispose
            ' 请勿更改此代码。将清理代码放入上面的 Dispose(disposing As Boolean) 中。
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
