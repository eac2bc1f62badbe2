' Abstract base classes that bind strongly typed ApplicationSettingsBase settings to the Contracts
' plugin interfaces. A PluginProvider builds its plugins through GeneratePlugins on the first
' GetPlugins call and assigns itself as each plugin's Provider. A PostProcessing plugin builds its
' Processor list the same way and hands its own Provider down to each processor. Plugin and
' Processor read Settings through that Provider, so Settings is Nothing until the provider has
' been assigned. Send and PostProcessing fix the plugin type, and all metadata is set once at
' construction and exposed read-only.
Imports System.Drawing
Imports System.Configuration

''' <summary>
''' Represente un plugin pouvant être utilisé sur Iconizer
''' utilise la classe Settings, classe import de méthodes permettant d'utiliser c# fortement typé, 
''' Comme une instance visual basic
''' </summary>
Public MustInherit Class Plugin(Of TSettings As ApplicationSettingsBase)
    Implements Contracts.IPlugin, Contracts.IPluginMetadata

    ''' <summary>
    ''' Stores the metadata exactly as given, with no validation; no setters exist, so these values
    ''' are fixed for the object's lifetime. Provider is not set here and stays Nothing until
    ''' PluginProvider.GetPlugins assigns it.
    ''' </summary>
    Public Sub New(type As Contracts.PluginTypes, id As Guid, name As String, description As String, lIcon As Bitmap, sIcon As Bitmap)
        With Me
            ._pluginType = type
            ._id = id
            ._name = name
            ._description = description
            ._icon = lIcon
            ._smallIcon = sIcon
        End With
    End Sub
    ''' <summary>
    ''' Voir les conditions nécéssaire pour que ce plugin fonctionne
    ''' </summary>
    Protected MustOverride Function CheckRun() As Boolean
    ''' <summary>
    ''' Backing field for Provider, filled by the owning provider's GetPlugins loop.
    ''' </summary>
    Dim _Provider As PluginProvider(Of TSettings)
    ''' <summary>
    ''' Represente le fournisseur de sélectionnable dans c#
    ''' </summary>
    Protected Friend Property Provider As PluginProvider(Of TSettings)
        Get
            Return _Provider
        End Get
        Set(ByVal value As PluginProvider(Of TSettings))
            _Provider = value
        End Set
    End Property

    ''' <summary>
    ''' Permet  de mettre en propriété 
    ''' la classe surchargé des settings qui est inappelable en c#
    ''' </summary>
    Protected ReadOnly Property Settings As TSettings
        Get
            ' Guards the case where the plugin is used before a provider has wired it, for example
            ' when it is constructed directly, so callers get Nothing rather than an exception.
            If Provider Is Nothing Then Return Nothing
            Return Provider.Settings
        End Get

    End Property

    Public ReadOnly Property CheckCanRun As Boolean Implements Contracts.IPlugin.CheckCanRun
        Get
            ' CheckRun is called again on every read, and nothing is cached, so the result can
            ' change between reads.
            Return CheckRun()
        End Get
    End Property

    ''' <summary>
    ''' Type d'extension 
    ''' </summary>
    Dim _pluginType As Contracts.PluginTypes

    Public ReadOnly Property PluginType As Contracts.PluginTypes Implements Contracts.IPlugin.PluginType
        Get
            Return _pluginType
        End Get
    End Property
    Dim _id As Guid
    Dim _description As String
    Dim _name As String
    Dim _icon, _smallIcon As Bitmap

    Public ReadOnly Property Description As String Implements Contracts.IPluginMetadata.Description
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property Name As String Implements Contracts.IPluginMetadata.Name
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Icon As Bitmap Implements Contracts.IPluginMetadata.Icon
        Get
            Return _icon
        End Get
    End Property

    ''' <summary>
    ''' SmallIcon is part of IPluginMetadata, so the program reads it through the contract.
    ''' </summary>
    Public ReadOnly Property SmallIcon As Bitmap Implements Contracts.IPluginMetadata.SmallIcon
        Get
            Return _smallIcon
        End Get
    End Property


    Public ReadOnly Property ID As Guid Implements Contracts.IPluginMetadata.ID
        Get
            Return _id
        End Get
    End Property


End Class


''' <summary>
''' Crée un fournisseur de Plugin (surchargé)
''' </summary>
Public MustInherit Class PluginProvider(Of T As ApplicationSettingsBase)
    Implements Contracts.IPluginProvider
    ''' <summary>
    ''' CanConfigure gates both GetConfigurator and GetSettings: when it is False, both return
    ''' Nothing even if Configurator or Settings would have a value.
    ''' </summary>
    Public MustOverride ReadOnly Property CanConfigure As Boolean Implements Contracts.IPluginProvider.CanConfigure
    ''' <summary>
    ''' Cache of generated plugins; Nothing means GetPlugins has not run yet.
    ''' </summary>
    Private _plugins As List(Of Plugin(Of T))

    ''' <summary>
    ''' Configurateur de plugin
    ''' </summary>
    Protected MustOverride ReadOnly Property Configurator As Contracts.IPluginConfigurator

    Public Function GetConfigurator() As Contracts.IPluginConfigurator Implements Contracts.IPluginProvider.GetConfigurator
        If Not CanConfigure Then Return Nothing
        Return Configurator
    End Function
    Public MustOverride ReadOnly Property Settings As T

    ''' <summary>
    ''' Although Private, this still implements the interface member, so it is reachable only
    ''' through IPluginProvider; the typed Settings property is not gated by CanConfigure.
    ''' </summary>
    Private Function GetSettings() As ApplicationSettingsBase Implements Contracts.IPluginProvider.GetSettings
        If Not CanConfigure Then Return Nothing
        Return Settings
    End Function

    Protected MustOverride Function GeneratePlugins() As List(Of Plugin(Of T))

    Public Function GetPlugins() As IEnumerable(Of Contracts.IPlugin) Implements Contracts.IPluginProvider.GetPlugins
        ' GeneratePlugins runs only on the first call; later calls return the same list instance
        ' without regenerating it or re-assigning providers.
        If _plugins Is Nothing Then
            _plugins = GeneratePlugins()
            For Each plug As Plugin(Of T) In _plugins
                ' This assignment is what makes each plugin's Settings property return this
                ' provider's Settings.
                plug.Provider = Me
            Next
        End If
        Return _plugins
    End Function
End Class
''' <summary>
''' Represente un traitement pouvant être utilisé sur Iconizer
''' C'est une classe surchargé des Settings pour le convertisseur
''' </summary>
Public MustInherit Class PostProcessing(Of TSettings As ApplicationSettingsBase)
    Inherits Plugin(Of TSettings)
    Implements Contracts.IPostProcessing, Contracts.IPostProcessingMetadata
    ''' <summary>
    ''' Cache of generated processors; Nothing until the first GetProcessings call.
    ''' </summary>
    Private _ProcessingList As List(Of Processor(Of TSettings))

    Protected MustOverride Function GenerateProcessings() As List(Of Processor(Of TSettings))


    ''' <summary>
    ''' The plugin type is fixed, so PluginType always reports PostProcessing for subclasses.
    ''' </summary>
    Public Sub New(ByRef provider As PluginProvider(Of TSettings), id As Guid, name As String, description As String, lIcon As Bitmap, sIcon As Bitmap)
        ' The plugin type is always PostProcessing for this class.
        MyBase.New(Contracts.PluginTypes.PostProcessing, id, name, description, lIcon, sIcon)
    End Sub

    Public Function GetProcessings() As IEnumerable(Of Contracts.IProcessing) Implements Contracts.IPostProcessing.GetProcessings
        ' The list is built once and cached, so whichever Provider is current at that first call
        ' is the one the processors keep.
        If _ProcessingList Is Nothing Then
            _ProcessingList = GenerateProcessings()
            For Each post As Processor(Of TSettings) In _ProcessingList
                ' Copies this plugin's Provider, which is only set by PluginProvider.GetPlugins.
                ' Call GetProcessings after GetPlugins has run; otherwise each processor caches a
                ' Nothing provider and its Settings returns Nothing.
                post.Provider = Provider
            Next
        End If
        Return _ProcessingList
    End Function

End Class

''' <summary>
''' One processing step exposed by a PostProcessing plugin. It is not a Plugin subclass, so it keeps
''' its own metadata fields and provider reference, and it has no plugin type or run check.
''' </summary>
Public MustInherit Class Processor(Of TSettings As ApplicationSettingsBase)
    Implements Contracts.IProcessing, Contracts.IProcessingMetadata


    Public Sub New(id As Guid, name As String, description As String, lIcon As Bitmap, sIcon As Bitmap)

        With Me
            ._id = id
            ._name = name
            ._description = description
            ._icon = lIcon
            ._smallIcon = sIcon
        End With
    End Sub

    Protected MustOverride Sub OnProcessing(ByVal doc As Contracts.IConvertDocument)
    ''' <summary>
    ''' Set only by PostProcessing.GetProcessings, which passes along the parent plugin's provider.
    ''' </summary>
    Dim _Provider As PluginProvider(Of TSettings)

    Protected Friend Property Provider As PluginProvider(Of TSettings)
        Get
            Return _Provider
        End Get
        Set(ByVal value As PluginProvider(Of TSettings))
            _Provider = value
        End Set
    End Property
    Protected ReadOnly Property Settings As TSettings
        Get

            ' Returns Nothing when no provider has been passed down yet.
            If Provider Is Nothing Then Return Nothing
            Return Provider.Settings
        End Get
    End Property

    ''' <summary>
    ''' Public contract entry point; it forwards the document unchanged to the subclass override,
    ''' with no null check and no settings check.
    ''' </summary>
    Public Sub Processing(doc As Contracts.IConvertDocument) Implements Contracts.IProcessing.Processing
        OnProcessing(doc)
    End Sub

    Dim _id As Guid
    Dim _description As String
    Dim _name As String
    Dim _icon, _smallIcon As Bitmap

    Public ReadOnly Property ID As Guid Implements Contracts.IProcessingMetadata.ID
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property Description As String Implements Contracts.IProcessingMetadata.Description
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property Name As String Implements Contracts.IProcessingMetadata.Name
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Icon As Bitmap Implements Contracts.IProcessingMetadata.Icon
        Get
            Return _icon
        End Get
    End Property

    Public ReadOnly Property SmallIcon As Bitmap Implements Contracts.IProcessingMetadata.SmallIcon
        Get
            Return _smallIcon
        End Get
    End Property
End Class

''' <summary>
''' Represente un envoi possible sur iconizer
''' </summary>
''' <remarks>
''' Cette classe est surchargeable afin de créer un nouveau plugin
''' </remarks>
Public MustInherit Class Send(Of TSettings As ApplicationSettingsBase)
    Inherits Plugin(Of TSettings)
    Implements Contracts.ISend, Contracts.ISendMetadata


    ''' <summary>
    ''' Fixes the plugin type to Send, so subclasses only supply metadata.
    ''' </summary>
    Public Sub New(id As Guid, name As String, description As String, lIcon As Bitmap, sIcon As Bitmap)
        MyBase.New(Contracts.PluginTypes.Send, id, name, description, lIcon, sIcon)
    End Sub

    ''' <summary>
    ''' Methode d'envoi
    ''' </summary>
    Protected MustOverride Sub OnSending(ByVal doc As Contracts.IConvertDocument)

    ''' <summary>
    ''' Forwards the document unchanged to OnSending. CheckCanRun is not consulted here; the run
    ''' check is only available through the separate CheckCanRun property.
    ''' </summary>
    Public Sub Sending(doc As Contracts.IConvertDocument) Implements Contracts.ISend.Sending
        OnSending(doc)
    End Sub

End Class
