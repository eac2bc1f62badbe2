Imports System.ComponentModel.Composition
Imports System.Configuration
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports iConverter.Contracts
Imports iConverter.Extensions

''' <summary>
''' An example plug-in provider built on iConverter.Extensions: one post-processing with two line
''' ending steps, one sender that copies the document into a folder, and a settings editor.
''' </summary>
<Export(GetType(IPluginProvider))>
<ExportMetadata("ID", "16dca723-b2c6-4294-98a0-27a50370577f")>
<ExportMetadata("Name", "Sample plug-ins")>
<ExportMetadata("Description", "Sets line endings, and copies a document into a folder.")>
<ExportMetadata("Version", "1.0.0")>
<ExportMetadata("Author", "iConverter developers")>
<ExportMetadata("Icon", "pack://application:,,,/iConverter.Contracts;component/Resources/Images/Icons/ImageProvider_Bitmap_96.png")>
<ExportMetadata("Type", GetType(SampleProvider))>
Public Class SampleProvider
    Inherits PluginProvider(Of SampleSettings)

    ''' <summary>
    ''' The provider keeps one settings object for its whole life, and Settings hands out this same
    ''' instance on every call. The configurator binds to it in Load, and the send test sets
    ''' SendFolder on it and expects CopyToFolder to read that value.
    ''' </summary>
    Private ReadOnly _settings As New SampleSettings

    Public Overrides ReadOnly Property CanConfigure As Boolean
        Get
            ' Returns True unconditionally, which tells the host that this provider has a settings
            ' editor to offer through Configurator.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Created only when asked for, so the provider holds no WPF type.
    ''' </summary>
    Protected Overrides ReadOnly Property Configurator As IPluginConfigurator
        Get
            ' A new editor is built on every read, so no control is kept between two openings of
            ' the settings window.
            Return New SampleConfigurator
        End Get
    End Property

    Public Overrides ReadOnly Property Settings As SampleSettings
        Get
            Return _settings
        End Get
    End Property

    Protected Overrides Function GeneratePlugins() As List(Of Plugin(Of SampleSettings))
        ' The list holds exactly one post-processing and one send plug-in, and the tests find each
        ' by its PluginType. LineEndings is given the provider; CopyToFolder is not.
        Return New List(Of Plugin(Of SampleSettings)) From {New LineEndings(Me), New CopyToFolder}
    End Function
End Class

''' <summary>
''' User-scoped values are stored through the ApplicationSettingsBase indexer, keyed by the property
''' name. The key string "SendFolder" has to match both the property and the binding path used in
''' SampleConfigurator.Load.
''' </summary>
Public NotInheritable Class SampleSettings
    Inherits ApplicationSettingsBase

    ''' <summary>
    ''' Where CopyToFolder writes; empty means a Sent folder beside the document.
    ''' </summary>
    <UserScopedSetting(), DefaultSettingValue("")>
    Public Property SendFolder As String
        Get
            Return CStr(Me("SendFolder"))
        End Get
        Set(value As String)
            Me("SendFolder") = value
        End Set
    End Property
End Class

Public Class LineEndings
    Inherits PostProcessing(Of SampleSettings)

    Public Sub New(provider As SampleProvider)
        ' The Guid is a fixed literal, so this post-processing has the same ID on every run.
        MyBase.New(provider, New Guid("09e4a4bb-d6d8-44a9-8972-11b55d4bfa02"), "Line endings", "Gives every line of the text the same line ending.", Nothing, Nothing)
    End Sub

    Protected Overrides Function CheckRun() As Boolean
        ' Returns True unconditionally, so nothing is checked before this post-processing runs.
        Return True
    End Function

    Protected Overrides Function GenerateProcessings() As List(Of Processor(Of SampleSettings))
        ' The order of this list is the order GetProcessings reports. The CRLF step is index 0 and
        ' the LF step is index 1, and the plug-in test relies on that.
        Return New List(Of Processor(Of SampleSettings)) From {
            New LineEndingProcessor(New Guid("83da9512-e65c-495b-b7ea-56d50ea6496f"), "Windows (CRLF)", vbCrLf),
            New LineEndingProcessor(New Guid("00a39462-e8b8-4f99-8c45-e0d70fe30349"), "Unix (LF)", vbLf)}
    End Function
End Class

Public Class LineEndingProcessor
    Inherits Processor(Of SampleSettings)

    Private ReadOnly _lineEnding As String

    Public Sub New(id As Guid, name As String, lineEnding As String)
        ' The description is built from the display name. For example, "Windows (CRLF)" gives
        ' "Turns every line ending into Windows (CRLF).".
        MyBase.New(id, name, "Turns every line ending into " & name & ".", Nothing, Nothing)
        _lineEnding = lineEnding
    End Sub

    Protected Overrides Sub OnProcessing(doc As IConvertDocument)
        ' "\r\n" is tried before the single characters, so a CRLF pair counts as one ending and
        ' does not become two. For example, "a"+LF+"b"+CR+"c" with CRLF gives
        ' "a"+CRLF+"b"+CRLF+"c", and running LF on that gives "a"+LF+"b"+LF+"c".
        doc.Content = Regex.Replace(doc.Content, "\r\n|\r|\n", _lineEnding)
    End Sub
End Class

Public Class CopyToFolder
    Inherits Send(Of SampleSettings)

    Public Sub New()
        MyBase.New(New Guid("d3b3cab2-7916-434a-bc0c-b46b593961eb"), "Copy to folder", "Writes the document in its destination encoding into the send folder.", Nothing, Nothing)
    End Sub

    Protected Overrides Function CheckRun() As Boolean
        ' Returns True unconditionally, so sending is never held back by a check here.
        Return True
    End Function

    Protected Overrides Sub OnSending(doc As IConvertDocument)
        Dim folder = Settings.SendFolder
        ' Null or empty falls back to a Sent subfolder of the document's own folder. For example,
        ' D:\Docs\a.txt is written to D:\Docs\Sent\a.txt.
        If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetDirectoryName(doc.FileName), "Sent")
        ' CreateDirectory creates any missing parent folders and does nothing if the folder
        ' already exists, so the write below has a folder to go into.
        Directory.CreateDirectory(folder)
        ' The file keeps the document's file name and overwrites any file of that name already in
        ' the folder. The text is encoded with the destination encoding, so an encoding with a
        ' preamble writes its byte order mark first.
        File.WriteAllText(Path.Combine(folder, Path.GetFileName(doc.FileName)), doc.Content, doc.GetDestinationEncoding())
    End Sub
End Class

''' <summary>
''' Edits SampleSettings in place: Load binds the editor to the settings, whose edits the settings
''' window then saves (OK), reloads (Cancel) or resets; Unload lets go of them.
''' </summary>
Public Class SampleConfigurator
    Inherits UserControl
    Implements IPluginConfigurator

    ''' <summary>
    ''' This is the only input of the editor, and it is bound only between Load and Unload.
    ''' </summary>
    Private ReadOnly _folder As New TextBox

    Public Sub New()
        Dim panel As New StackPanel With {.Margin = New Thickness(12)}
        panel.Children.Add(New TextBlock With {.Text = "Send folder (empty: a Sent folder beside the document):"})
        panel.Children.Add(_folder)
        Content = panel
    End Sub

    Public Sub Load(settings As ApplicationSettingsBase) Implements IPluginConfigurator.Load
        ' The binding source is the settings object that is passed in. PropertyChanged writes
        ' every keystroke into SendFolder at once, so the window's OK, Cancel or Reset acts on
        ' values that are already in the settings.
        _folder.SetBinding(TextBox.TextProperty, New Binding("SendFolder") With {.Source = settings, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
    End Sub

    Public Sub Unload(settings As ApplicationSettingsBase) Implements IPluginConfigurator.Unload
        ' Clearing the binding stops the TextBox from writing to a settings object it no longer
        ' edits.
        BindingOperations.ClearBinding(_folder, TextBox.TextProperty)
    End Sub
End Class
