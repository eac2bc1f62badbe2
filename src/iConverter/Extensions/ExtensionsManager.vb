' Finds plugin providers through MEF by scanning assemblies in the application folder and its
' Extensions subfolder, importing them as lazy exports with metadata. The constructor composes the
' imports, and Providers turns them into PluginProvider wrappers on first access and caches the
' list. Dispose disposes each cached provider, releases the exports and disposes the container.
' Plugin is the base for plugin wrappers: it reads name, ID, description and icons from the
' plugin's metadata and forwards CheckCanRun and PluginType to the plugin object.
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.IO
Imports System.Windows.Media
Imports iConverter.Contracts

Namespace Extensions
''' <summary>
''' 扩展管理器。
''' </summary>
Public Class ExtensionsManager : Implements IDisposable
#Region "MEF"
    Private _container As CompositionContainer
    ''' <summary>
    ''' Filled by ComposeParts; the entries stay lazy, so a provider is created only when a Lazy's
    ''' Value is read.
    ''' </summary>
    <ImportMany(GetType(IPluginProvider))>
    Private Property PluginProviders As List(Of Lazy(Of IPluginProvider, Contracts.IPluginProviderMetadata))

    ''' <summary>
    ''' 扩展管理器。
    ''' </summary>
    Public Sub New()

        ' AggregateCatalog从不同的源收集组件。 in this case, from the  directory  catalogs
        '这个目录
        Dim aggregateCatalog As New AggregateCatalog()

        Dim filepath = IO.Path.Combine(My.Application.Info.DirectoryPath, "Extensions")
        ' DirectoryCatalog throws for a missing directory, so the folder is created before it is
        ' scanned.
        If IO.Directory.Exists(filepath) = False Then IO.Directory.CreateDirectory(filepath)

        ' Both folders are scanned, so a provider assembly in either place is found.
        aggregateCatalog.Catalogs.Add(New DirectoryCatalog(My.Application.Info.DirectoryPath))
        aggregateCatalog.Catalogs.Add(New DirectoryCatalog(filepath))

        _container = New CompositionContainer(aggregateCatalog)
        'Fill the imports of this object
        Try
            ' A composition failure is logged rather than thrown, and PluginProviders is then left
            ' unset.
            _container.ComposeParts(Me)
        Catch ex As Exception
            My.Log.WriteException(ex)
        End Try
    End Sub

#End Region

    Private _providers As List(Of PluginProvider)

    ''' <summary>
    ''' 获取已加载的插件提供程序集合。
    ''' </summary>
    Public ReadOnly Property Providers As List(Of PluginProvider)
        Get
            ' Built once; later reads return the same list, so PluginsManager and Dispose work
            ' with the same PluginProvider instances.
            If _providers Is Nothing Then _providers = GetPluginProviders(PluginProviders)
            Return _providers
        End Get
    End Property


    ''' <summary>
    ''' 要检测冗余调用，IsDisposed()
    ''' </summary>
    Private disposedValue As Boolean '要检测冗余调用

    ''' <summary>
    ''' 释放设置为 True 的代码 释放非托管资源。
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The cleanup runs only on the first call; later calls only set the flag again.
        If Me.disposedValue = False Then
            If disposing Then
                If _providers IsNot Nothing Then
                    For Each pp In _providers
                        pp.Dispose()
                    Next
                    ' Providers returns the cached _providers here because it is already not
                    ' Nothing.
                    Me.Providers.Clear()
                End If
                If _container IsNot Nothing AndAlso Me.PluginProviders IsNot Nothing Then
                    ' Hands the imported exports back to the container so it can release the parts
                    ' it created for them.
                    _container.ReleaseExports(Me.PluginProviders)
                    If Me.PluginProviders Is Nothing Then
                        My.Log.WriteEntry("PluginProviders is successful released.", TraceEventType.Verbose)
                    Else
                        My.Log.WriteEntry(String.Format("PluginProviders is Not released. Have counts is: {0} .", Me.PluginProviders.Count), TraceEventType.Verbose)
                    End If
                End If
                _container.Dispose()
            End If

            ' References are cleared whether or not disposing is True, so the providers and
            ' container are not reachable from this object afterwards.
            _providers = Nothing
            Me.PluginProviders = Nothing
            _container = Nothing
        End If
        Me.disposedValue = True
    End Sub


    ''' <summary>
    ''' 此代码添加以便正确实现可处置模式。
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。请将清理代码放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


End Class


''' <summary>
''' 扩展类，对应于 <see cref="Contracts.IPlugin "/> 的基类。
''' </summary>
Public MustInherit Class Plugin : Implements IDisposable


#Region "Property"
    ''' <summary>
    ''' Both point to the same object cast to two interfaces, so a plugin class must implement
    ''' IPlugin and IPluginMetadata together.
    ''' </summary>
    Private ReadOnly Property Metadata As Contracts.IPluginMetadata
    Private ReadOnly Property plugin As Contracts.IPlugin

    Friend ReadOnly Property Provider As PluginProvider

    Private _icon As ImageSource
    Private _sIcon As ImageSource
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Throws InvalidCastException if plugin lacks either interface; icons are converted once here,
    ''' and unreadable icons become Nothing.
    ''' </summary>
    Friend Sub New(provider As PluginProvider, plugin As Object)
        Me._provider = provider
        Me._plugin = CType(plugin, Contracts.IPlugin)
        Me._Metadata = CType(plugin, Contracts.IPluginMetadata)

        ' Icon and SmallIcon return these stored images, so a later change in the metadata is not
        ' picked up.
        _sIcon = TryGetImageSource(Me.Metadata.SmallIcon)
        _icon = TryGetImageSource(Me.Metadata.Icon)

    End Sub


#End Region

#Region "Other"
    ''' <summary>
    ''' 获取Xml格式的描述文件。
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            Return Me.Metadata.Description
        End Get
    End Property

    ''' <summary>
    ''' 获取名称。
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return Me.Metadata.Name
        End Get
    End Property
    ''' <summary>
    ''' 获取ID。
    ''' </summary>
    Public ReadOnly Property ID As Guid
        Get
            Return Me.Metadata.ID
        End Get
    End Property

    ''' <summary>
    ''' 获取大图标。
    ''' </summary>
    Public ReadOnly Property Icon As ImageSource
        Get
            Return _icon
        End Get
    End Property

    ''' <summary>
    ''' 获取小图标。
    ''' </summary>
    Public ReadOnly Property SmallIcon As ImageSource
        Get
            Return _sIcon
        End Get
    End Property

    Public ReadOnly Property CheckCanRun As Boolean
        Get
            ' Asked of the plugin on every read, not cached.
            Return Me.plugin.CheckCanRun
        End Get
    End Property
    ''' <summary>
    ''' 插件类型
    ''' </summary>
    Protected Friend ReadOnly Property PluginType As Contracts.PluginTypes
        Get
            Return Me.plugin.PluginType
        End Get
    End Property

#End Region


#Region "IDisposable Support"
    ''' <summary>
    ''' Protected so overrides of Dispose(Boolean) in subclasses can track repeat calls.
    ''' </summary>
    Protected disposedValue As Boolean ' 要检测冗余调用

    ' IDisposable
    Protected MustOverride Sub Dispose(ByVal disposing As Boolean)


    ''' <summary>
    ''' 此代码添加以便正确实现可处置模式。
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。请将清理代码放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class


End Namespace
