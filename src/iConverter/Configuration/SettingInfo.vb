' Holds the program's user settings, plus a set of plugin provider IDs that can round-trip through
' XML. SettingInfo keeps each option in a backing field, and every setter raises PropertyChanged
' with the property's name, even when the value is unchanged. Clone goes through the copy
' constructor, which gives the copy the Clone of each collection instead of the same reference.
' PluginProviderIDList is the Guid set used for the disabled providers. Its XML form is an
' unnamespaced PluginProviders element holding one PluginProviderID element per ID.
' EncodingManager and EncodingConverter read the encoding options, and FileExtensionManager reads
' the extension lists.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Runtime.Serialization
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace Configuration

    ''' <summary>
    ''' 表示一个不重复的插件提供程序标识的集合
    ''' </summary>
    ''' <remarks>
    ''' 继承了 HashSet(Of Guid)，实现了 <see cref="IXmlSerializable">IXmlSerializable</see> 和 <see cref="ICloneable">ICloneable</see> 接口
    ''' </remarks>
    <Serializable>
    Public Class PluginProviderIDList

        Inherits HashSet(Of Guid)
        Implements IXmlSerializable
        Implements ICloneable

#Region "Constructor"
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal comparer As IEqualityComparer(Of Guid))
            MyBase.New(comparer)
        End Sub

        Public Sub New(ByVal collection As IEnumerable(Of Guid))
            MyBase.New(collection)
        End Sub

        Public Sub New(ByVal collection As IEnumerable(Of Guid), ByVal comparer As IEqualityComparer(Of Guid))
            MyBase.New(collection, comparer)
        End Sub

        ''' <summary>
        ''' This is the deserialization constructor. HashSet restores its contents from the
        ''' SerializationInfo, and a set derived from it and marked Serializable needs this overload
        ''' to reach that base logic.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
#End Region

#Region "Override"
        ''' <summary>
        ''' Stores the provider's ID rather than the object, so two providers with the same ID count
        ''' once. For Nothing the function falls through and returns False, the Boolean default.
        ''' </summary>
        Public Overloads Function Add(item As Extensions.PluginProvider) As Boolean
            '执行添加操作
            If item IsNot Nothing Then
                Return Add(item.ID)
            End If
        End Function

#End Region

#Region "Implements"

#Region "IXmlSerializable"
        Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            '只要返回null即可
            Return Nothing
        End Function

        ''' <summary>
        ''' 将 xml 的内容反序列化到当前实例中
        ''' </summary>
        Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
            ' The namespace is empty, so only unqualified PluginProviderID elements match.
            Dim ns As XNamespace = ""
            Dim tn As XName = ns.GetName("PluginProviderID")
            ' Loads the whole current element from the reader. Descendants then finds
            ' PluginProviderID elements at any depth, not just direct children.
            Dim root As XElement = XElement.Load(reader)
            Dim rIDs = From x In root.Descendants(tn) Select x.Value
            Dim id As Guid
            ' Existing items are kept, not cleared first. Text that is not a valid Guid is skipped
            ' silently, and repeated IDs collapse in the set. For example, the same Guid twice
            ' plus the text abc adds a single item.
            For Each sid In rIDs
                If Guid.TryParse(sid, id) Then
                    Me.Add(id)
                End If
            Next
        End Sub

        Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
            '遍历当前实例的每一个元素，
            Dim ns As XNamespace = ""
            Dim tag As XName = ns.GetName("PluginProviders")
            Dim ttg As XName = ns.GetName("PluginProviderID")
            ' Writes one PluginProviders element with a child for each ID, in the set's
            ' enumeration order. An empty set writes an empty PluginProviders element.
            Dim xe As New XElement(tag)
            xe.Add(From id In Me Select New XElement(ttg, id))
            xe.WriteTo(writer)
        End Sub

#End Region

#Region "Clone"
        ''' <summary>
        ''' Copies the IDs into a new set. Guid is a value type, so the two sets change
        ''' independently afterwards.
        ''' </summary>
        Function Clone() As PluginProviderIDList
            Return New PluginProviderIDList(Me)
        End Function

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function
#End Region

#End Region

    End Class

    ''' <summary>
    ''' 程序的配置信息类型
    ''' </summary>
    Public Class SettingInfo
        Implements INotifyPropertyChanged
        Implements ICloneable

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Every setter calls this with its property name as a literal string, so renaming a
        ''' property means updating that string too.
        ''' </summary>
        Private Sub Notify(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' <see cref="Clone"/>
        ''' </summary>
        Function Clone() As SettingInfo
            ' Delegates to the copy constructor, which copies each setting.
            Return New SettingInfo(Me)
        End Function

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' Each collection starts empty rather than Nothing, so code reading a fresh instance can
        ''' enumerate them directly.
        ''' </summary>
        Sub New()
            MyBase.New
            Me._EncodingList = New EncodingList
            Me._KnowFileExtensions = New CommaDelimitedStringCollection
            Me._NotbeOpendFileExtensions = New CommaDelimitedStringCollection
            Me._DisabledPluginProviders = New PluginProviderIDList
            Me._UsePostProcessings = New PluginPostProcessingList
            Me._isAutoUsePostProcessings = False
        End Sub

        ''' <summary>
        ''' Runs the parameterless constructor first, then assigns through the properties, so each
        ''' assignment raises PropertyChanged on the new instance. Each collection is given the
        ''' Clone of the source's collection rather than the same reference. info must not be
        ''' Nothing.
        ''' </summary>
        Sub New(info As SettingInfo)
            Me.New
            With info
                Me.isBackupSaveDocument = .isBackupSaveDocument
                Me.KnowFileExtensions = .KnowFileExtensions.Clone
                Me.NotbeOpendFileExtensions = .NotbeOpendFileExtensions.Clone
                Me.EncodingList = .EncodingList.Clone
                Me.isUseAdvancedDestinationEncodingList = .isUseAdvancedDestinationEncodingList
                Me.isSkipUnicodeConversion = .isSkipUnicodeConversion
                Me.DisabledPluginProviders = .DisabledPluginProviders.Clone
                Me.isBatchConvertAfterAutoClose = .isBatchConvertAfterAutoClose
                Me.UsePostProcessings = .UsePostProcessings.Clone
                Me.isAutoUsePostProcessings = .isAutoUsePostProcessings
            End With
        End Sub

        Dim _isBackupSaveDocument As Boolean
        ''' <summary>
        ''' 获取或设置一个值，指定是否在保存文档时生成备份文件
        ''' </summary>
        Property isBackupSaveDocument As Boolean
            Get
                Return _isBackupSaveDocument
            End Get
            Set(value As Boolean)
                _isBackupSaveDocument = value
                Notify("isBackupSaveDocument")
            End Set
        End Property

        ''' <summary>
        ''' FileExtensionManager compares entries against Path.GetExtension output, so they need the
        ''' leading dot. The dialog filter built from this list is cached until
        ''' FileExtensionManager.RefreshFilterString is called.
        ''' </summary>
        Dim _KnowFileExtensions As CommaDelimitedStringCollection
        ''' <summary>
        ''' 获取或设置一个值，用户设置的常见文本文件的扩展名的集合。此集合用于对话框的过滤等。
        ''' </summary>
        ''' <remarks>
        ''' 此值是 <seealso cref="System.Configuration.CommaDelimitedStringCollection">System.Configuration.CommaDelimitedStringCollection </seealso>
        ''' </remarks>
        Property KnowFileExtensions As CommaDelimitedStringCollection
            Get
                Return _KnowFileExtensions
            End Get
            Set(value As CommaDelimitedStringCollection)
                _KnowFileExtensions = value
                Notify("KnowFileExtensions")
            End Set
        End Property

        ''' <summary>
        ''' FileExtensionManager.IsNotbeOpendFileExtension reads this on every call, so changes
        ''' apply at once. Matching ignores case.
        ''' </summary>
        Dim _NotbeOpendFileExtensions As CommaDelimitedStringCollection
        ''' <summary>
        ''' 获取或设置一个值，用户设置的可执行或库文件的扩展名的集合。在通过用户操作试图打开文件时，预先判断
        ''' </summary>
        ''' <seealso cref="KnowFileExtensions"/>
        Property NotbeOpendFileExtensions As CommaDelimitedStringCollection
            Get
                Return _NotbeOpendFileExtensions
            End Get
            Set(value As CommaDelimitedStringCollection)
                _NotbeOpendFileExtensions = value
                Notify("NotbeOpendFileExtensions")
            End Set
        End Property

        ''' <summary>
        ''' EncodingManager reads this only when it first builds its source and destination lists.
        ''' Replacing it shows there only after EncodingManager.ClearEncodingList.
        ''' </summary>
        Dim _EncodingList As EncodingList
        ''' <summary>
        ''' 获取或设置一个值，一个用户可用的在除了 unicode 系列编码之外，调配编码转换的编码集合。
        ''' </summary>
        Public Property EncodingList As EncodingList
            Get
                Return _EncodingList
            End Get
            Set(value As EncodingList)
                _EncodingList = value
                Notify("EncodingList")
            End Set
        End Property

        ''' <summary>
        ''' Read only when DestinationEncodingList is first built, so a change takes effect after
        ''' EncodingManager.ClearEncodingList.
        ''' </summary>
        Dim _isUseAdvancedDestinationEncodingList As Boolean
        ''' <summary>
        ''' 获取或设置一个值，指定目标编码列表是否也包含 <see cref="EncodingList"/> 中的编码
        ''' </summary>
        Property isUseAdvancedDestinationEncodingList As Boolean
            Get
                Return _isUseAdvancedDestinationEncodingList
            End Get
            Set(value As Boolean)
                _isUseAdvancedDestinationEncodingList = value
                Notify("isUseAdvancedDestinationEncodingList")
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True. With it on, EncodingConverter.Convert leaves text alone when its
        ''' ContentEncoding is in the Unicode list, even if SourceEncoding differs.
        ''' </summary>
        Dim _isSkipUnicodeConversion As Boolean = True
        ''' <summary>
        ''' 获取或设置一个值，为 true 时，如果文档内容的编码是 unicode 系列，则跳过中间的 unicode 内容转换
        ''' </summary>
        Property isSkipUnicodeConversion As Boolean
            Get
                Return _isSkipUnicodeConversion
            End Get
            Set(value As Boolean)
                _isSkipUnicodeConversion = value
                Notify("isSkipUnicodeConversion")
            End Set
        End Property

        Dim _DisabledPluginProviders As PluginProviderIDList
        ''' <summary>
        ''' 获取或设置一个值，指定的无法继续活动的插件提供程序
        ''' </summary>
        Property DisabledPluginProviders As PluginProviderIDList
            Get
                Return _DisabledPluginProviders
            End Get
            Set(value As PluginProviderIDList)
                _DisabledPluginProviders = value
                Notify("DisabledPluginProviders")
            End Set
        End Property

        Dim _isBatchConvertAfterAutoClose As Boolean
        ''' <summary>
        '''  获取或设置一个值，指定在自动编码转换完成后自动尝试关闭程序
        ''' </summary>
        Public Property isBatchConvertAfterAutoClose As Boolean
            Get
                Return _isBatchConvertAfterAutoClose
            End Get
            Set(value As Boolean)
                _isBatchConvertAfterAutoClose = value
                Notify("isBatchConvertAfterAutoClose")
            End Set
        End Property

        Dim _UsePostProcessings As PluginPostProcessingList
        ''' <summary>
        ''' 获取或设置一个值，指定用户希望使用的后期处理插件的列表
        ''' </summary>
        Public Property UsePostProcessings As PluginPostProcessingList
            Get
                Return _UsePostProcessings
            End Get
            Set(value As PluginPostProcessingList)
                _UsePostProcessings = value
                Notify("UsePostProcessings")
            End Set
        End Property

        Dim _isAutoUsePostProcessings As Boolean
        ''' <summary>
        ''' 获取或设置一个值，指定每一个新打开或新创建的文档将自动尝试添加所有 UsePostProcessings 中的每一个后处理插件进行处理
        ''' </summary>
        Public Property isAutoUsePostProcessings As Boolean
            Get
                Return _isAutoUsePostProcessings
            End Get
            Set(value As Boolean)
                _isAutoUsePostProcessings = value
                Notify("isAutoUsePostProcessings")
            End Set
        End Property
    End Class
End Namespace
