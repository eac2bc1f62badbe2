' Builds the wrapper objects for imported plugins: a PluginProvider per lazy export, a
' PostProcessing or Send per IPlugin according to its type, and a Processer per IProcessing
' grouped under its owning plugin. It also turns icons given as a bitmap, a URI string or a stream
' into frozen WPF ImageSources. When the data is absent or unreadable, it returns Nothing instead
' of throwing.
Imports System.IO
Imports System.Drawing
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Namespace Extensions
''' <summary>
''' Extensions工厂
''' </summary>
Module ExtensionsFactory
    Private _imageSourceConverter As New ImageSourceConverter
    ''' <summary>
    ''' 获取组名
    ''' </summary>
    Private Function GetGroupName(plugin As PostProcessing) As String
        ' Provider ID a and plugin ID b give "a.b", so all processers of one plugin share one
        ' group name.
        Return String.Format("{0}.{1}", plugin.Provider.ID, plugin.ID)
    End Function

    ''' <summary>
    ''' 获取ProcessingItem的实现
    ''' </summary>
    Public Function CreateProcessings(plugin As PostProcessing, ips As IEnumerable(Of Contracts.IProcessing)) As List(Of Processer)
        Dim result As New List(Of Processer)
        '“id1.id2”
        Dim groupName = GetGroupName(plugin)
        For Each p In ips
            result.Add(New Processer(groupName, plugin, p))
        Next
        Return result
    End Function

    ''' <summary>
    ''' 获取Plugin的实现
    ''' </summary>
    Public Function CreatePlugins(provider As PluginProvider, ips As IEnumerable(Of Contracts.IPlugin)) As List(Of Plugin)
        Dim result As New List(Of Plugin)
        For Each p In ips
            ' Plugins of any other type are dropped, so the result can be shorter than ips.
            Select Case p.PluginType
                Case Contracts.PluginTypes.PostProcessing
                    result.Add(New PostProcessing(provider, p))
                Case Contracts.PluginTypes.Send
                    result.Add(New Send(provider, p))
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' 获取PluginProvider
    ''' </summary>
    Public Function GetPluginProviders(ByVal providers As List(Of Lazy(Of Contracts.IPluginProvider, Contracts.IPluginProviderMetadata))) As List(Of PluginProvider)
        ' One PluginProvider per lazy export, in list order.
        Return (From p In providers
                Select New PluginProvider(p)).ToList
    End Function

    Public Function TryGetImageSource(bitmap As Bitmap) As System.Windows.Media.ImageSource
        If bitmap Is Nothing Then Return Nothing
        Using ms As New MemoryStream
            ' Encodes as PNG in memory, then decodes through the stream overload; disposing the
            ' stream afterwards is possible because that overload loads with OnLoad.
            bitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ms.Position = 0
            Return TryGetImageSource(ms)
        End Using
    End Function

    ''' <summary>
    ''' Reads an image from a URI or path, such as a pack URI.
    ''' </summary>
    Public Function TryGetImageSource(source As String) As System.Windows.Media.ImageSource
        If String.IsNullOrEmpty(source) Then Return Nothing
        Try
            ' Any conversion failure, such as a missing resource or a malformed path, gives
            ' Nothing.
            Return CType(_imageSourceConverter.ConvertFromString(source), ImageSource)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function TryGetImageSource(stream As IO.Stream) As System.Windows.Media.ImageSource
        If stream Is Nothing Then Return Nothing
        Dim BI As BitmapImage = Nothing
        Try
            BI = New BitmapImage()
            ' Rewinds a seekable stream so data already read past is decoded from the start; a
            ' non-seekable stream is read from its current position.
            If stream.CanSeek AndAlso stream.Position > 0 Then stream.Position = 0
            BI.BeginInit()
            ' OnLoad reads all image data during EndInit, so the caller may close the stream
            ' afterwards.
            BI.CacheOption = BitmapCacheOption.OnLoad
            BI.StreamSource = stream
            BI.EndInit()
            ' A frozen image can be used from threads other than the one that created it.
            BI.Freeze() '指示 Freezable 对象应被冻结，并失去其更改通知支持。
        Catch ex As Exception
            ' Data that does not decode gives no image.
            Return Nothing
        End Try
        Return BI
    End Function

End Module
End Namespace
