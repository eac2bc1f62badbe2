Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports iConverter.Contracts
Imports iConverter.Core
Imports SamplePlugin

''' <summary>
''' The example plug-in as the program loads and runs it. The program's own wrappers hold WPF
''' types, which Mono cannot load, so these go through the contracts they call.
''' </summary>
Public Class PluginTests
    Inherits TempFolderTest

    ''' <summary>
    ''' Imports the providers the way ExtensionsManager does.
    ''' </summary>
    Private Class Importer
        ''' <summary>
        ''' MEF fills this list with one lazy export for each IPluginProvider part, together with
        ''' its metadata. The value is not built until .Value is read.
        ''' </summary>
        <ImportMany(GetType(IPluginProvider))>
        Public Property PluginProviders As List(Of Lazy(Of IPluginProvider, IPluginProviderMetadata))
    End Class

    ''' <summary>
    ''' The example assembly's types; under Mono its WPF configurator type cannot load, so an
    ''' AssemblyCatalog would fail where the program's DirectoryCatalog does not.
    ''' </summary>
    Private Shared Function LoadableTypes() As IEnumerable(Of Type)
        Try
            ' GetTypes throws ReflectionTypeLoadException if any type of the assembly fails to
            ' load.
            Return GetType(SampleProvider).Assembly.GetTypes()
        Catch ex As Reflection.ReflectionTypeLoadException
            ' Types holds Nothing in place of each type that failed to load. Dropping those leaves
            ' the types the catalog can use.
            Return ex.Types.Where(Function(t) t IsNot Nothing)
        End Try
    End Function

    Private Shared Function LoadProvider() As Lazy(Of IPluginProvider, IPluginProviderMetadata)
        Dim importer As New Importer
        ' A TypeCatalog over only the loadable types stands in for the catalog the program scans,
        ' so one unloadable type does not abort composition.
        Dim container As New CompositionContainer(New TypeCatalog(LoadableTypes()))
        container.ComposeParts(importer)
        ' Single asserts that the example assembly exports exactly one provider. It throws on none
        ' or on several.
        Return importer.PluginProviders.Single()
    End Function

    Private Function OpenDocument(text As String) As Models.ConvertDocument
        Dim file = Path.Combine(Folder, "doc.txt")
        ' A fresh doc.txt is written for each call in the test's own folder, and it is then opened
        ' as the program would open it.
        IO.File.WriteAllText(file, text, EncodingManager.UTF8)
        Return ConvertDocumentFactory.CreateFromFile(file)
    End Function

    <Fact>
    Public Sub TheProgramFindsTheExampleProviderWithItsMetadata()
        Dim export = LoadProvider()

        ' The string metadata must parse back into the Guid and Version declared by the provider's
        ' ExportMetadata attributes.
        Assert.Equal(New Guid("16dca723-b2c6-4294-98a0-27a50370577f"), New Guid(export.Metadata.ID))
        Assert.Equal(New Version(1, 0, 0), New Version(export.Metadata.Version))
        Assert.Equal("Sample plug-ins", export.Metadata.Name)
        Assert.Equal(GetType(SampleProvider), export.Metadata.Type)
        Assert.True(export.Value.CanConfigure)
        ' GetSettings must hand out the provider's SampleSettings, which the configurator also
        ' edits.
        Assert.IsType(Of SampleSettings)(export.Value.GetSettings())
    End Sub

    <Fact>
    Public Sub PostProcessingStepsChangeTheDocument()
        Dim plugins = LoadProvider().Value.GetPlugins()
        Dim post = Assert.IsAssignableFrom(Of IPostProcessing)(plugins.Single(Function(p) p.PluginType = PluginTypes.PostProcessing))
        Dim steps = post.GetProcessings().ToList()
        ' The input mixes a bare LF and a bare CR, so each step must normalise both kinds.
        Dim doc = OpenDocument("a" & vbLf & "b" & vbCr & "c")

        ' Step 0 is the CRLF processor, following the order in GenerateProcessings. Changing the
        ' content through it must also mark the document changed.
        steps(0).Processing(doc)
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c", doc.Content)
        Assert.True(doc.IsChanged)
        steps(1).Processing(doc)
        Assert.Equal("a" & vbLf & "b" & vbLf & "c", doc.Content)
        ' The processor's name is read back through the metadata contract, not through the
        ' concrete class.
        Assert.Equal(CType(steps(0), IProcessingMetadata).Name, "Windows (CRLF)")
    End Sub

    <Fact>
    Public Sub SendWritesTheDocumentInItsDestinationEncodingIntoTheSettingsFolder()
        Dim provider = LoadProvider().Value
        Dim send = Assert.IsAssignableFrom(Of ISend)(provider.GetPlugins().Single(Function(p) p.PluginType = PluginTypes.Send))
        Dim target = Path.Combine(Folder, "sent")
        ' This sets the folder on the provider's own settings object. The test relies on the send
        ' step reading that same instance.
        CType(provider.GetSettings(), SampleSettings).SendFolder = target
        Dim doc = OpenDocument("text")
        doc.DestinationEncoding = EncodingManager.UnicodeLittleEndian

        send.Sending(doc)

        Dim bytes = IO.File.ReadAllBytes(Path.Combine(target, "doc.txt"))
        ' The expected bytes are the UTF-16 little-endian BOM followed by the text, which shows
        ' that the document's destination encoding, not the UTF-8 it was opened in, was used.
        Assert.Equal(EncodingManager.UnicodeLittleEndian.GetPreamble().Concat(EncodingManager.UnicodeLittleEndian.GetBytes("text")), bytes)
    End Sub

    <Fact>
    Public Sub PluginsAndProcessingsAreBuiltOnceAndKept()
        Dim provider = LoadProvider().Value
        Dim plugins = provider.GetPlugins()
        ' Assert.Same checks identity, so GetPlugins must return the cached list and not build a
        ' new one. The same holds for GetProcessings below.
        Assert.Same(plugins, provider.GetPlugins())
        Dim post = plugins.OfType(Of IPostProcessing)().Single()
        Assert.Same(post.GetProcessings(), post.GetProcessings())
    End Sub
End Class
