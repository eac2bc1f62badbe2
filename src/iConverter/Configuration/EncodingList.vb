' Holds text encodings and stores them in XML as code page numbers. Add and AddRange hide the base
' methods so that they drop Nothing and encodings already present. This works only through an
' EncodingList reference; calls made through List(Of Encoding) or IList, and Insert or the
' indexer, bypass the check. WriteXml emits an Encodings element with one CodePage child per
' entry, and ReadXml rebuilds the entries in order with Encoding.GetEncoding.
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System.Text

Namespace Configuration

    <Serializable()>
    Public Class EncodingList
        Inherits List(Of Encoding)
        Implements IXmlSerializable, ICloneable

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub

        ''' <summary>
        ''' Distinct compares items with Encoding.Equals and keeps the first of each duplicate
        ''' group, in order. A Nothing collection throws.
        ''' </summary>
        Public Sub New(ByVal collection As IEnumerable(Of Encoding))
            MyBase.New(collection.Distinct())
        End Sub

        Public Shadows Sub Add(item As Encoding)
            If Not IsNothing(item) AndAlso Not Me.Contains(item) Then
                MyBase.Add(item)
            End If
        End Sub

        Public Shadows Sub AddRange(collection As System.Collections.Generic.IEnumerable(Of Encoding))
            If Not collection Is Nothing Then
                ' Drops Nothing, encodings already in the list and repeats within the input. For
                ' example, with Encoding.UTF8 already present, adding UTF8, Nothing, Unicode,
                ' Unicode appends only Unicode.
                Dim items = (From enc In collection Where enc IsNot Nothing AndAlso Not Me.Contains(enc)).Distinct()
                MyBase.AddRange(items)
            End If
        End Sub

        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Finds CodePage elements at any depth, so a wrapper around WriteXml's output is read
        ''' through. Entries are appended to those already present, non-numeric text is skipped, and
        ''' an unknown code page makes GetEncoding throw.
        ''' </summary>
        Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
            Dim ns = XNamespace.Get("")
            Dim codepageName As XName = ns.GetName("CodePage")
            Dim x = XElement.Load(reader)
            Dim items = From item In x.Descendants(codepageName)
                        Select item.Value
            Dim codepage As Int32
            For Each item As String In items
                If Not String.IsNullOrEmpty(item) AndAlso Int32.TryParse(item, codepage) Then
                    Me.Add(Encoding.GetEncoding(codepage))
                End If
            Next
        End Sub

        Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
            Dim ns = XNamespace.Get("")
            Dim encodingsName = ns.GetName("Encodings")
            Dim codepageName = ns.GetName("CodePage")
            Dim x = New XElement(encodingsName, (From encoding In Me Select New XElement(codepageName, encoding.CodePage)))
            x.WriteTo(writer)
        End Sub

        Public Shadows Function Clone() As EncodingList
            Return New EncodingList(Me)
        End Function

        Private Function System_ICloneable_Clone() As Object Implements System.ICloneable.Clone
            Return Me.Clone
        End Function

    End Class

End Namespace
