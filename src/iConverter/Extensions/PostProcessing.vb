' Represents a post-processing plugin from a provider and exposes its processings as Processer
' objects, built on first request through ExtensionsFactory and then cached. Dispose disposes
' those cached processers, clears the list and drops the plugin and metadata references.
Imports iConverter.Contracts
Imports System.ComponentModel.Composition.Hosting
Imports System.ComponentModel.Composition.Primitives
Imports System.ComponentModel.Composition

Namespace Extensions
    Public Class PostProcessing
        Inherits Plugin

#Region "Properties"

        Private _plugin As IPostProcessing
        Private _metadata As IPostProcessingMetadata
        Private _Processings As List(Of Processer)

        Private ReadOnly Property Plugin As IPostProcessing
            Get
                Return _plugin
            End Get
        End Property

        Private ReadOnly Property Metadata As IPostProcessingMetadata
            Get
                Return _metadata
            End Get
        End Property

        Public ReadOnly Property Processings As List(Of Processer)
            Get
                If _Processings Is Nothing Then
                    ' Built lazily, so processers are created only once the list is first read; Me
                    ' is passed as the owner of each one.
                    _Processings = ExtensionsFactory.CreateProcessings(Me, Plugin.GetProcessings)
                End If
                Return _Processings
            End Get
        End Property

#End Region

        Friend Sub New(provider As PluginProvider, plugin As Object)
            MyBase.New(provider, plugin)
            Me._plugin = plugin
            ' The same plugin object must also implement IPostProcessingMetadata, otherwise CType
            ' throws InvalidCastException here.
            Me._metadata = CType(plugin, IPostProcessingMetadata)
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean

        ' IDisposable
        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                ' Only an explicit Dispose disposes the processers, and if the list was never
                ' built there is nothing to dispose.
                If disposing AndAlso _Processings IsNot Nothing Then
                    For Each pl In _Processings
                        pl.Dispose()
                    Next
                    _Processings.Clear()
                End If

                _Processings = Nothing
                _metadata = Nothing
                _plugin = Nothing
            End If
            Me.disposedValue = True
        End Sub
#End Region

    End Class
End Namespace
