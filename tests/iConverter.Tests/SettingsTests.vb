Imports System.Configuration
Imports System.Xml
Imports System.Xml.Serialization
Imports iConverter.Configuration
Imports iConverter.Core

''' <summary>
''' The settings as the settings window stores them, and what is read from them: encoding lists,
''' file types, and the XML the lists persist as.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes the test class after each test. Resetting the stored settings and rebuilding
    ''' the derived encoding lists and file filter keeps one test's edits from reaching the next;
    ''' test parallelism is disabled for the same shared state.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Global.iConverter.My.MySettings.Default.Reset()
        SettingManager.Refresh()
        EncodingManager.ClearEncodingList()
        FileExtensionManager.RefreshFilterString()
    End Sub

    <Fact>
    Public Sub SavedSettingsAreReadBackAndResetRestoresTheDefaults()
        Dim providerId = Guid.NewGuid()
        Dim entry As New PluginPostProcessingItem With {.ProviderID = Guid.NewGuid(), .PostProcessingID = Guid.NewGuid(), .SelectProcesserID = Guid.NewGuid()}
        ' Refresh loads the stored values into SettingManager.Settings before they are edited.
        SettingManager.Refresh()
        With SettingManager.Settings
            .EncodingList.Add(Encoding.GetEncoding(1252))
            .DisabledPluginProviders.Add(providerId)
            .UsePostProcessings.Add(entry)
            .isBackupSaveDocument = True
            .isUseAdvancedDestinationEncodingList = True
            .isSkipUnicodeConversion = False
            .isBatchConvertAfterAutoClose = True
            .isAutoUsePostProcessings = True
            .KnowFileExtensions.Add(".md")
            .NotbeOpendFileExtensions.Remove(".zip")
        End With
        ' Save stores the edited values. The Refresh that follows re-reads them, so the asserts
        ' check the persisted values and not the edited objects.
        SettingManager.Save()

        SettingManager.Refresh()
        With SettingManager.Settings
            ' Only the added code page 1252 comes back, so the default encoding list is empty.
            Assert.Equal({1252}, .EncodingList.Select(Function(e) e.CodePage))
            Assert.Equal({providerId}, .DisabledPluginProviders)
            Assert.Equal(entry.SelectProcesserID, .UsePostProcessings.Single().SelectProcesserID)
            Assert.True(.isBackupSaveDocument AndAlso .isUseAdvancedDestinationEncodingList AndAlso .isBatchConvertAfterAutoClose AndAlso .isAutoUsePostProcessings)
            Assert.False(.isSkipUnicodeConversion)
            Assert.Contains(".md", .KnowFileExtensions.Cast(Of String))
            Assert.DoesNotContain(".zip", .NotbeOpendFileExtensions.Cast(Of String))
        End With

        ' Reset restores the defaults: empty lists, the four flags off and isSkipUnicodeConversion
        ' on.
        Global.iConverter.My.MySettings.Default.Reset()
        SettingManager.Refresh()
        With SettingManager.Settings
            Assert.Empty(.EncodingList)
            Assert.Empty(.DisabledPluginProviders)
            Assert.Empty(.UsePostProcessings)
            Assert.False(.isBackupSaveDocument OrElse .isUseAdvancedDestinationEncodingList OrElse .isBatchConvertAfterAutoClose OrElse .isAutoUsePostProcessings)
            Assert.True(.isSkipUnicodeConversion)
        End With
    End Sub

    <Fact>
    Public Sub EncodingListsOfferTheChosenEncodingsAsDestinationsOnlyInAdvancedMode()
        Dim ansi = Encoding.GetEncoding(1252)
        SettingManager.Refresh()
        SettingManager.Settings.EncodingList.Add(ansi)
        ' The encoding lists are built from the settings and kept. Clearing them makes the next
        ' read include the newly added encoding.
        EncodingManager.ClearEncodingList()

        ' The default encoding heads the source list, followed by the chosen encodings.
        ' Destinations stay the Unicode list until advanced mode is on.
        Assert.Equal(EncodingManager.DefaultEncoding, EncodingManager.SourceEncodingList.First())
        Assert.Contains(ansi, EncodingManager.SourceEncodingList)
        Assert.Equal(EncodingManager.UnicodeEncodingList, EncodingManager.DestinationEncodingList)

        SettingManager.Settings.isUseAdvancedDestinationEncodingList = True
        ' The lists must be cleared again after switching to advanced mode, or the cached
        ' destination list would stay Unicode-only.
        EncodingManager.ClearEncodingList()
        Assert.Contains(ansi, EncodingManager.DestinationEncodingList)
    End Sub

    <Fact>
    Public Sub FileTypesFilterTheDialogsAndBlockBinaries()
        SettingManager.Refresh()
        FileExtensionManager.RefreshFilterString()

        ' The filter is a file-dialog string of "label|pattern" pairs. Text and log files come
        ' first and "All Files" comes last.
        Assert.StartsWith("Text Files (*.txt)|*.txt|Log Files (*.log)|*.log|", FileExtensionManager.Filter)
        Assert.EndsWith("|All Files (*.*)|*.*", FileExtensionManager.Filter)
        Assert.True(FileExtensionManager.IsKnowFileExtension("notes.txt"))
        Assert.False(FileExtensionManager.IsKnowFileExtension("setup.exe"))
        Assert.True(FileExtensionManager.IsNotbeOpendFileExtension("setup.exe"))
        ' Extension checks ignore case. A name with no extension, or with an unlisted one, is
        ' neither known nor blocked.
        Assert.True(FileExtensionManager.IsKnowFileExtension("NOTES.TXT"))
        Assert.True(FileExtensionManager.IsNotbeOpendFileExtension("Setup.EXE"))
        Assert.False(FileExtensionManager.IsNotbeOpendFileExtension("photo.unknown"))
        Assert.False(FileExtensionManager.IsKnowFileExtension("photo.unknown"))
        Assert.False(FileExtensionManager.IsKnowFileExtension("README"))
        Assert.False(FileExtensionManager.IsNotbeOpendFileExtension("README"))
    End Sub

    Private Shared Function RoundTrip(Of T)(value As T) As T
        ' An XmlSerializer serializes into a string and reads that back into a new instance, which
        ' tests the lists' own XML reading and writing.
        Dim serializer As New XmlSerializer(GetType(T))
        Using writer As New StringWriter
            serializer.Serialize(writer, value)
            Using reader As New StringReader(writer.ToString())
                Return CType(serializer.Deserialize(reader), T)
            End Using
        End Using
    End Function

    Private Shared Function Read(Of T As {IXmlSerializable, New})(xml As String) As T
        Dim value As New T
        Using reader = XmlReader.Create(New StringReader(xml))
            ' MoveToContent places the reader on the root element, where ReadXml expects to start.
            reader.MoveToContent()
            value.ReadXml(reader)
        End Using
        Return value
    End Function

    <Fact>
    Public Sub ListsPersistAsXmlAndSkipMalformedEntries()
        Dim encodings As New EncodingList From {Encoding.UTF8, Encoding.GetEncoding(1252)}
        Assert.Equal({65001, 1252}, RoundTrip(encodings).Select(Function(e) e.CodePage))
        ' The non-numeric entry and the empty entry are skipped, leaving only 1252.
        Assert.Equal({1252}, Read(Of EncodingList)("<Encodings><CodePage>x</CodePage><CodePage/><CodePage>1252</CodePage></Encodings>").Select(Function(e) e.CodePage))

        Dim ids As New PluginProviderIDList From {Guid.NewGuid(), Guid.NewGuid()}
        ' Both sides are sorted before comparing, so only the set of IDs must survive, not their
        ' order.
        Assert.Equal(ids.OrderBy(Function(g) g), RoundTrip(ids).OrderBy(Function(g) g))
        Dim id = Guid.NewGuid()
        ' The unparsable "bad" entry is skipped and the valid Guid is kept.
        Assert.Equal({id}, Read(Of PluginProviderIDList)($"<PluginProviders><PluginProviderID>bad</PluginProviderID><PluginProviderID>{id}</PluginProviderID></PluginProviders>"))

        Dim entries As New PluginPostProcessingList
        entries.Add(Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid())
        entries.Add(Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid())
        Assert.Equal(entries.Select(Function(e) e.PostProcessingID), RoundTrip(entries).Select(Function(e) e.PostProcessingID))
        ' The first item has no SelectProcesserID and is dropped. Only the complete item is read.
        Dim entriesRead = Read(Of PluginPostProcessingList)($"<PluginPostProcessings><item Provider=""{id}"" PostProcessing=""{id}""/><item Provider=""{id}"" PostProcessing=""{id}"" SelectProcesserID=""{id}""/></PluginPostProcessings>")
        Assert.Equal(id, entriesRead.Single().SelectProcesserID)
    End Sub

    <Fact>
    Public Sub LicenseAndNoticesAreFlowDocuments()
        For Each xaml In {Global.iConverter.My.Resources.License, Global.iConverter.My.Resources.OtherCopyRight}
            ' Each resource must parse as XML whose root is a FlowDocument in the WPF presentation
            ' namespace.
            Dim root = XDocument.Parse(xaml).Root
            Assert.Equal("{http://schemas.microsoft.com/winfx/2006/xaml/presentation}FlowDocument", root.Name.ToString())
        Next
        ' The notices resource must contain at least one Hyperlink.
        Assert.NotEmpty(XDocument.Parse(Global.iConverter.My.Resources.OtherCopyRight).Descendants("{http://schemas.microsoft.com/winfx/2006/xaml/presentation}Hyperlink"))
    End Sub
End Class
