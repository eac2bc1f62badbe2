' Wraps one processing action of a post-processing plugin so the UI can show it with its name,
' description, icons, group name and a selection flag, and run it on a document. The wrapped
' object supplies both the action and its metadata. Icons are converted once in the constructor,
' while name, description and ID are read from the metadata on each access. Dispose drops the
' references, after which the metadata-backed properties cannot be read.
Imports System.Windows.Media
Imports iConverter.Contracts
Imports Fluent
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Primitives

Namespace Extensions
    Public Class Processer
        Implements IDisposable

#Region "Properties"
        Private _plugin As PostProcessing
        Private _processer As IProcessing
        Private _metadata As IProcessingMetadata
        Private _groupName As String
        Private _isSelected As Boolean
        Private _icon As ImageSource
        Private _sIcon As ImageSource

        ''' <summary>
        ''' A plain flag with no change notification; nothing in this class reads it.
        ''' </summary>
        Public Property isSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                _isSelected = value
            End Set
        End Property

        Public ReadOnly Property GroupName As String
            Get
                Return _groupName
            End Get
        End Property

        Private ReadOnly Property Metadata As IProcessingMetadata
            Get
                Return _metadata
            End Get
        End Property

        Private ReadOnly Property ProcessingPlugin As IProcessing
            Get
                Return _processer
            End Get
        End Property

        ''' <summary>
        ''' Exposed as the base Plugin type, although it holds the owning PostProcessing.
        ''' </summary>
        Friend ReadOnly Property Plugin As Plugin
            Get
                Return _plugin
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

        Public ReadOnly Property ID As Guid
            Get
                Return Metadata.ID
            End Get
        End Property

        Public ReadOnly Property Icon As ImageSource
            Get
                Return _icon
            End Get
        End Property

        Public ReadOnly Property SmallIcon As ImageSource
            Get
                Return _sIcon
            End Get
        End Property

        Public Sub Processing(doc As Models.ConvertDocument)
            ' Forwards the document unchanged to the wrapped action; any exception it throws
            ' reaches the caller.
            ProcessingPlugin.Processing(doc)
        End Sub
#End Region

        Friend Sub New(groupName As String, plugin As PostProcessing, processer As Object)
            _plugin = plugin
            _groupName = groupName
            ' Both casts target the same object, so it must implement IProcessing and
            ' IProcessingMetadata, or construction throws InvalidCastException.
            _processer = CType(processer, IProcessing)
            _metadata = CType(processer, IProcessingMetadata)
            ' The small and large icons are resolved separately from the metadata, once, and kept
            ' for the object's lifetime.
            _sIcon = ExtensionsFactory.TryGetImageSource(Metadata.SmallIcon)
            _icon = ExtensionsFactory.TryGetImageSource(Metadata.Icon)
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' 检测冗余的调用

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                ' The icons are kept; only the group name, metadata and plugin references are
                ' released.
                _groupName = Nothing
                _metadata = Nothing
                _processer = Nothing
                _plugin = Nothing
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
