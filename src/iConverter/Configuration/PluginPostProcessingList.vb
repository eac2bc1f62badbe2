' Stores an ordered list of post-processing selections, each linking a provider, a post-processing
' step and a chosen processor by GUID, and persists the list as XML. WriteXml emits a
' PluginPostProcessings element with one item element per entry, carrying the three GUIDs as
' attributes. ReadXml turns item elements back into entries, in document order, through the
' three-GUID Add overload. Unlike EncodingList, this list accepts duplicates and keeps entries in
' the order they were added.
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization


Namespace Configuration

    <Serializable()>
    Public Class PluginPostProcessingList
        Inherits List(Of PluginPostProcessingItem)
        Implements IXmlSerializable, ICloneable

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub

        Public Sub New(ByVal collection As IEnumerable(Of PluginPostProcessingItem))
            MyBase.New(collection)
        End Sub

        ''' <summary>
        ''' Shorthand for building an item from three GUIDs; it does not check for an existing entry
        ''' with the same values.
        ''' </summary>
        Public Overloads Sub Add(providerId As Guid, postProcessingId As Guid, processerId As Guid)
            Me.Add(New PluginPostProcessingItem With {.ProviderID = providerId, .PostProcessingID = postProcessingId, .SelectProcesserID = processerId})
        End Sub

        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
            Return Nothing
        End Function

        Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
            Dim ns = System.Xml.Linq.XNamespace.Get("")
            Dim itemName As System.Xml.Linq.XName = ns.GetName("item")
            Dim providerName = ns.GetName("Provider")
            Dim postProcessingName = ns.GetName("PostProcessing")
            Dim selectProcesserIDName = ns.GetName("SelectProcesserID")
            Dim x = System.Xml.Linq.XElement.Load(reader)
            ' CStr on a missing attribute gives Nothing, which Guid.TryParse rejects, so an item
            ' that lacks or misformats any of its three attributes is skipped entirely. For
            ' example, an item with only Provider and PostProcessing attributes adds nothing.
            ' Entries are appended after any already in the list.
            Dim items = From item As System.Xml.Linq.XElement In x.Descendants(itemName)
                        Select Provider = CStr(item.Attribute(providerName)), PostProcessing = CStr(item.Attribute(postProcessingName)), SelectProcesserID = CStr(item.Attribute(selectProcesserIDName))
            Dim providerId, postProcessingId, processerId As Guid
            For Each entry In items
                If Guid.TryParse(entry.Provider, providerId) AndAlso Guid.TryParse(entry.PostProcessing, postProcessingId) AndAlso Guid.TryParse(entry.SelectProcesserID, processerId) Then
                    Me.Add(providerId, postProcessingId, processerId)
                End If
            Next
        End Sub

        Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
            Dim ns = System.Xml.Linq.XNamespace.Get("")

            Dim pluginPostProcessings As System.Xml.Linq.XName = ns.GetName("PluginPostProcessings")
            Dim itemName = ns.GetName("item")
            Dim provider = ns.GetName("Provider")
            Dim postProcessing = ns.GetName("PostProcessing")
            Dim selectProcesserID = ns.GetName("SelectProcesserID")
            Dim x As New System.Xml.Linq.XElement(pluginPostProcessings, From item In Me Select New XElement(itemName, New XAttribute(provider, item.ProviderID), New XAttribute(postProcessing, item.PostProcessingID), New XAttribute(selectProcesserID, item.SelectProcesserID)))
            x.WriteTo(writer)
        End Sub

        ''' <summary>
        ''' The copy is shallow: the new list holds the same PluginPostProcessingItem objects.
        ''' Editing an item's properties through the clone changes the original too, while adding or
        ''' removing entries does not.
        ''' </summary>
        Public Shadows Function Clone() As PluginPostProcessingList
            Return New PluginPostProcessingList(Me)
        End Function

        Private Function System_ICloneable_Clone() As Object Implements System.ICloneable.Clone
            Return Me.Clone
        End Function

    End Class

    ''' <summary>
    ''' A mutable record for one entry; all three IDs are Guid.Empty until they are set.
    ''' </summary>
    Public Class PluginPostProcessingItem

        Public Property ProviderID As Guid
        Public Property PostProcessingID As Guid
        Public Property SelectProcesserID As Guid
    End Class

End Namespace
