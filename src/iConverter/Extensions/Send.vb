' Wraps a send plugin and, before handing a document to it, saves the document when that is
' needed.
Imports iConverter.Contracts
Imports System.ComponentModel.Composition.Hosting
Imports System.ComponentModel.Composition.Primitives
Imports System.ComponentModel.Composition
Imports iConverter.Models
Imports iConverter.Core

Namespace Extensions
    Public Class Send
        Inherits Plugin

#Region "Properties"
        Private _plugin As ISend
        Private _metadata As ISendMetadata

        Private ReadOnly Property Plugin As ISend
            Get
                Return _plugin
            End Get
        End Property

        Private ReadOnly Property Metadata As ISendMetadata
            Get
                Return _metadata
            End Get
        End Property

        Public Sub SendTo(doc As ConvertDocument)
            ' A document opened from a file and left unchanged is sent as it is; a new or edited
            ' one is saved first, with backup following the isBackupSaveDocument setting.
            If Not ConvertDocumentFactory.IsFromFile(doc) OrElse doc.IsChanged Then
                doc.Save(SettingManager.Settings.isBackupSaveDocument)
            End If
            Plugin.Sending(doc)
        End Sub

#End Region

        Friend Sub New(provider As PluginProvider, plugin As Object)
            MyBase.new(provider, plugin)
            ' Both casts target the same object, which must implement ISend and ISendMetadata.
            Me._plugin = CType(plugin, ISend)
            Me._metadata = CType(plugin, ISendMetadata)
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean

        ' IDisposable
        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                _metadata = Nothing
                _plugin = Nothing
            End If
            Me.disposedValue = True
        End Sub
#End Region

    End Class
End Namespace
