' Backs the main window of a text-encoding converter. It keeps the open ConvertDocument list and a
' selected index, and exposes the selected document's source and destination encodings for
' binding. It also builds plugin menu items for post-processing and sending. The constructor makes
' this object the window's DataContext, registers every routed command handler on the window, and
' hooks window and manager events. Convert and Batch Convert first call UpdateConverter so the one
' shared EncodingConverter carries the plugins that are checked at that moment. Closing a
' document, closing the window and Exit all go through CloseDocument, which may prompt and may
' route to Save As.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Input

Imports iConverter.Commands
Imports iConverter.Core
Imports iConverter.Extensions
Imports iConverter.Models

Imports Fluent

Namespace ViewModels
    ''' <summary>
    ''' Many properties here have no backing field and are computed from SelectDocumentIndex, so the
    ''' setters raise change notices for every dependent name by hand.
    ''' </summary>
    Public Class iConverterViewModel
        Implements INotifyPropertyChanged

#Region "Notify Changed Related"

        ''' <summary>
        ''' Each call raises PropertyChanged with a literal name. A binding refreshes only when this
        ''' string matches its property name exactly.
        ''' </summary>
        Private Sub Notify(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region


#Region "Constructor related"

        ''' <summary>
        ''' PluginsManager is initialized before anything here reads its plugin lists. DataContext
        ''' is set before the command bindings are added, and the manager events are hooked last.
        ''' </summary>
        Sub New(ByVal win As MainWindow)

            PluginsManager.Initialize()

            ' Both lists are copies. The same two collection instances are later refilled in place
            ' by UpdateEncodingList, so bindings to them never need a new target.
            _SourceEncodingList = New ObservableCollection(Of Encoding)(EncodingManager.SourceEncodingList)
            _DestinationEncodingList = New ObservableCollection(Of Encoding)(EncodingManager.DestinationEncodingList)

            ' Only the starting value comes from settings; the setter below just stores the value
            ' and notifies.
            IsAutoUsePostProcessings = SettingManager.Settings.isAutoUsePostProcessings

            'set view am
            _win = win
            ' From here on, every binding in the window without its own source resolves against
            ' this object.
            win.DataContext = Me

            'Register Command
            RegisterCommandBindings()

            RegisterWindowsEvent()
            ' These two handlers are never removed in this class, unlike the window handlers,
            ' which UnRegisterWindowsEvent removes.
            AddHandler EncodingManager.EncodingListChanged, AddressOf UpdateEncodingList
            AddHandler PluginsManager.ProvidersChanged, AddressOf UpdatePlugins
        End Sub

#End Region

        Private _win As MainWindow

#Region "EncodingList related"

        Private _DestinationEncodingList As ObservableCollection(Of Encoding)
        ReadOnly Property DestinationEncodingList As ObservableCollection(Of Encoding)
            Get
                Return _DestinationEncodingList
            End Get
        End Property

        Private _SourceEncodingList As ObservableCollection(Of Encoding)
        ReadOnly Property SourceEncodingList As ObservableCollection(Of Encoding)
            Get
                Return _SourceEncodingList
            End Get
        End Property


        ''' <summary>
        ''' Refills both collections in place instead of replacing them. It then notifies the
        ''' selected-encoding properties so the selectors pick the document's encoding again after
        ''' their items were swapped. While the list is empty during a refill, a selector may push
        ''' Nothing back, and the setters ignore that.
        ''' </summary>
        Private Sub UpdateEncodingList(sender As Object, e As EventArgs)
            _SourceEncodingList.Clear()
            EncodingManager.SourceEncodingList.ForEach(Sub(x As Encoding) _SourceEncodingList.Add(x))
            _DestinationEncodingList.Clear()
            EncodingManager.DestinationEncodingList.ForEach(Sub(x As Encoding) _DestinationEncodingList.Add(x))

            Notify("SourceEncodingList")
            Notify("DestinationEncodingList")
            Notify("SelectDocumentSourceEncoding")
            Notify("SelectDocumentDestinationEncoding")
        End Sub

#End Region

#Region "ConvertDocument Manager related"

        Private _documentCollection As New ObservableCollection(Of ConvertDocument)
        ReadOnly Property DocumentCollection As ObservableCollection(Of ConvertDocument)
            Get
                Return _documentCollection
            End Get
        End Property

        ''' <summary>
        ''' True only with two or more documents. For example, one open document gives False, which
        ''' keeps Batch Convert disabled.
        ''' </summary>
        ReadOnly Property isHaveMoreDocuments As Boolean
            Get
                Return DocumentCollection.Count > 1
            End Get
        End Property

        ''' <summary>
        ''' -1 means no selection.
        ''' </summary>
        Private _selectDocumentIndex As Integer = -1
        Public Property SelectDocumentIndex As Integer
            Get
                Return _selectDocumentIndex
            End Get
            Set(value As Integer)
                ' Any integer is accepted without a range check; IsSelectDocument guards every
                ' read. For example, index 3 with two documents gives no selection and a Nothing
                ' SelectDocument.
                _selectDocumentIndex = value
                Notify("SelectDocumentIndex")
                Notify("IsSelectDocument")
                Notify("SelectDocument")
                Notify("SelectDocumentSourceEncoding")
                Notify("SelectDocumentDestinationEncoding")
                Notify("isHaveMoreDocuments")
            End Set
        End Property

        ReadOnly Property IsSelectDocument As Boolean
            Get
                ' Valid range is 0 to Count - 1. For example, with three documents, indexes 0, 1
                ' and 2 select, while -1 and 3 do not.
                If SelectDocumentIndex < 0 OrElse SelectDocumentIndex >= DocumentCollection.Count Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        ReadOnly Property SelectDocument As ConvertDocument
            Get
                If IsSelectDocument Then
                    Return DocumentCollection(SelectDocumentIndex)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes go straight to the selected document's own encoding, so switching
        ''' documents shows each document's choice.
        ''' </summary>
        Property SelectDocumentSourceEncoding As Encoding
            Get
                If IsSelectDocument Then
                    Return SelectDocument.SourceEncoding
                Else
                    Return Nothing
                End If

            End Get
            Set(value As Encoding)
                ' With no selection, or no value (a ComboBox whose list is being refilled), the
                ' assignment is silently dropped.
                If IsSelectDocument AndAlso value IsNot Nothing Then
                    SelectDocument.SourceEncoding = value
                End If
            End Set
        End Property

        Property SelectDocumentDestinationEncoding As Encoding
            Get
                If IsSelectDocument Then
                    Return SelectDocument.DestinationEncoding
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Encoding)
                ' Same rule as the source setter: no selection or a Nothing value leaves the
                ' document unchanged.
                If IsSelectDocument AndAlso value IsNot Nothing Then
                    SelectDocument.DestinationEncoding = value
                End If
            End Set
        End Property

#End Region

        ReadOnly Property LinkHelp As String
            Get
                Return "http://converter.example/wikipage?title=Help"
            End Get
        End Property

        ReadOnly Property LinkStartUse As String
            Get
                Return "http://converter.example/wikipage?title=StartUse"
            End Get
        End Property

        ReadOnly Property LinkCheckUpdate As String
            Get
                Return "http://converter.example/releases"
            End Get
        End Property

        ReadOnly Property LinkWebSite As String
            Get
                Return "http://converter.example/"
            End Get
        End Property

        ReadOnly Property LinkPendingRequest As String
            Get
                Return "http://converter.example/discussions"
            End Get
        End Property

        ReadOnly Property LinkFeedback As String
            Get
                Return "http://converter.example/workitem/list/basic"
            End Get
        End Property

        ReadOnly Property LinkContactus As String
            Get
                Return "mailto:support@converter.example?subject=iConverter"
            End Get
        End Property

#Region "PostProcessings Related"
        Private _IsAutoUsePostProcessings As Boolean
        ''' <summary>
        ''' Bound to IsEnabled of each post-processing menu item, and read by UpdateConverter to
        ''' decide whether any processer is passed to the converter.
        ''' </summary>
        Property IsAutoUsePostProcessings As Boolean
            Get
                Return _IsAutoUsePostProcessings
            End Get
            Set(value As Boolean)
                _IsAutoUsePostProcessings = value
                Notify("IsAutoUsePostProcessings")
            End Set
        End Property

        Private _PostProcessingMenuItems As ObservableCollection(Of MenuItem)
        ''' <summary>
        ''' Built on first read. UpdatePlugins sets the field back to Nothing and notifies, so the
        ''' next read rebuilds the items from the current plugin list.
        ''' </summary>
        ReadOnly Property PostProcessingMenuItems As ObservableCollection(Of MenuItem)
            Get
                If _PostProcessingMenuItems Is Nothing Then
                    CreatePostProcessingMenuItems()
                End If
                Return _PostProcessingMenuItems
            End Get
        End Property

        ''' <summary>
        ''' One binding object is shared by all top-level items, so each is enabled only while
        ''' IsAutoUsePostProcessings is True. Sub-items are checkable and bound two-way to the
        ''' processer's isSelected. Checking a sub-item therefore changes the processer itself,
        ''' which is what UpdateConverter later filters on.
        ''' </summary>
        Private Sub CreatePostProcessingMenuItems()
            _PostProcessingMenuItems = New ObservableCollection(Of MenuItem)

            Dim binding = New Data.Binding With {.Source = Me, .Path = New PropertyPath("IsAutoUsePostProcessings")}
            For Each pp As PostProcessing In PluginsManager.PostProcessings
                ' DataContext keeps the plugin object with its menu item.
                Dim newMenuItem = New MenuItem With {.Header = pp.Name, .Icon = pp.SmallIcon, .DataContext = pp}
                newMenuItem.SetBinding(UIElement.IsEnabledProperty, binding)

                For Each p As Processer In pp.Processings
                    Dim newsubMenuItem = New MenuItem With {.Header = p.Name, .Icon = p.SmallIcon, .IsCheckable = True, .GroupName = p.GroupName, .DataContext = p}
                    Dim selectbinding = New Data.Binding With {.Source = p, .Path = New PropertyPath("isSelected"), .Mode = Data.BindingMode.TwoWay}
                    newsubMenuItem.SetBinding(MenuItem.IsCheckedProperty, selectbinding)
                    newMenuItem.Items.Add(newsubMenuItem)
                Next
                _PostProcessingMenuItems.Add(newMenuItem)
            Next
        End Sub

        ''' <summary>
        ''' A copy of PluginsManager.Processers made on first read and discarded by UpdatePlugins.
        ''' </summary>
        Private _PluginProcessers As ObservableCollection(Of Processer)
        Public ReadOnly Property PluginProcessers As ObservableCollection(Of Processer)
            Get
                If _PluginProcessers Is Nothing Then
                    CreatePluginPostProcessingsList()
                End If

                Return _PluginProcessers
            End Get
        End Property


        Private Sub CreatePluginPostProcessingsList()
            _PluginProcessers = New ObservableCollection(Of Processer)(PluginsManager.Processers)
        End Sub
#End Region

#Region "Update Plugins related"

        ''' <summary>
        ''' Clears bindings from every sub-item and top-level item so the discarded menu items stop
        ''' holding the old plugin objects. It then drops all four caches and notifies, so each
        ''' getter rebuilds on its next read. The loop reads the cached fields, so it must run
        ''' before they are set to Nothing.
        ''' </summary>
        Private Sub UpdatePlugins(sender As Object, e As EventArgs)

            ' Post-processing items come first, then send items. Send items have no sub-items, so
            ' the inner loop does nothing for them.
            For Each menu As MenuItem In _PostProcessingMenuItems.Concat(_PluginSendMenuItems)
                For Each item As Object In menu.Items
                    Data.BindingOperations.ClearAllBindings(item)
                Next
                Data.BindingOperations.ClearAllBindings(menu)
            Next

            _PostProcessingMenuItems.Clear()
            _PluginSendMenuItems.Clear()

            _PostProcessingMenuItems = Nothing
            _PluginSendMenuItems = Nothing
            _PluginProcessers = Nothing
            _PluginSends = Nothing

            Notify("PostProcessingMenuItems")
            Notify("PluginProcessers")

            Notify("PluginSends")
            Notify("PluginSendMenuItems")
        End Sub

#End Region

#Region "Send Related"

        Private _IsAutoUseSend As Boolean
        ''' <summary>
        ''' Starts False on every run. It enables the send menu items and decides whether
        ''' UpdateConverter picks a Send at all.
        ''' </summary>
        Property IsAutoUseSend As Boolean
            Get
                Return _IsAutoUseSend
            End Get
            Set(value As Boolean)
                _IsAutoUseSend = value
                Notify("IsAutoUseSend")
            End Set
        End Property

        Private _PluginSendMenuItems As ObservableCollection(Of MenuItem)
        Public ReadOnly Property PluginSendMenuItems As ObservableCollection(Of MenuItem)
            Get
                If _PluginSendMenuItems Is Nothing Then
                    CreatePluginSendMenuItems()
                End If
                Return _PluginSendMenuItems
            End Get
        End Property

        ''' <summary>
        ''' All send items are checkable in the one group "PluginsSend", and each keeps its Send in
        ''' DataContext. UpdateConverter finds the chosen Send by reading back a checked item's
        ''' DataContext.
        ''' </summary>
        Private Sub CreatePluginSendMenuItems()
            _PluginSendMenuItems = New ObservableCollection(Of MenuItem)

            Dim binding = New Data.Binding With {.Source = Me, .Path = New PropertyPath("IsAutoUseSend")}
            For Each s In PluginsManager.Sends
                Dim newMenuItem = New MenuItem With {.Header = s.Name, .Icon = s.SmallIcon, .IsCheckable = True, .GroupName = "PluginsSend", .DataContext = s}
                newMenuItem.SetBinding(UIElement.IsEnabledProperty, binding)
                _PluginSendMenuItems.Add(newMenuItem)
            Next
        End Sub

        Private _PluginSends As ObservableCollection(Of Send)
        Public ReadOnly Property PluginSends As ObservableCollection(Of Send)
            Get
                If _PluginSends Is Nothing Then
                    CreatePluginSendsList()
                End If

                Return _PluginSends
            End Get
        End Property

        Private Sub CreatePluginSendsList()
            _PluginSends = New ObservableCollection(Of Send)(PluginsManager.Sends)
        End Sub


#End Region

#Region "Window Event Related"
        ''' <summary>
        ''' Added once from the constructor and removed only when a window close goes ahead.
        ''' </summary>
        Private Sub RegisterWindowsEvent()
            AddHandler _win.Closing, AddressOf Window_Closing
            AddHandler _win.Drop, AddressOf Window_Drop
            AddHandler _win.ContentRendered, AddressOf Window_ContentRendered
        End Sub

        Private Sub UnRegisterWindowsEvent()
            RemoveHandler _win.Closing, AddressOf Window_Closing
            RemoveHandler _win.Drop, AddressOf Window_Drop
            RemoveHandler _win.ContentRendered, AddressOf Window_ContentRendered
        End Sub

        ''' <summary>
        ''' Cancel from CloseAllDocument keeps the window open with the remaining documents. Any
        ''' other result lets it close and detaches the window handlers.
        ''' </summary>
        Private Sub Window_Closing(sender As Object, e As ComponentModel.CancelEventArgs)
            Dim close = CloseAllDocument()
            If close = MessageBoxResult.Cancel Then
                e.Cancel = True
            Else
                e.Cancel = False
                UnRegisterWindowsEvent()
            End If
        End Sub

        ''' <summary>
        ''' Drops that are not a DataObject with a file list are ignored. Each dropped path goes
        ''' through OpenDocument with its own checks and prompts, so the last accepted file ends up
        ''' selected.
        ''' </summary>
        Private Sub Window_Drop(sender As Object, e As DragEventArgs)
            Dim data = TryCast(e.Data, DataObject)
            If data IsNot Nothing AndAlso data.ContainsFileDropList() Then
                For Each item As String In data.GetFileDropList()
                    OpenDocument(item)
                Next
            End If
        End Sub

        ''' <summary>
        ''' With no configured encodings, settings open on first render. OnExecuteSettingsCommand
        ''' maps no tab index for General, so the dialog shows its default tab.
        ''' </summary>
        Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
            If SettingManager.Settings.EncodingList.Count = 0 Then
                iConverterCommands.SettingsCommand.Execute(OptionTabs.General, _win)
            End If

        End Sub

#End Region

        ''' <summary>
        ''' Every handler is attached to the window's CommandBindings. The seven link commands share
        ''' one handler pair, and the command parameter carries the target string.
        ''' </summary>
        Private Sub RegisterCommandBindings()
            _win.CommandBindings.Add(New CommandBinding(ApplicationCommands.[New], AddressOf OnExecuteNew, AddressOf OnCanExecuteNew))
            _win.CommandBindings.Add(New CommandBinding(ApplicationCommands.Open, AddressOf OnExecuteOpen, AddressOf OnCanExecuteOpen))
            _win.CommandBindings.Add(New CommandBinding(ApplicationCommands.Close, AddressOf OnExecuteClose, AddressOf OnCanExecuteClose))
            _win.CommandBindings.Add(New CommandBinding(ApplicationCommands.Save, AddressOf OnExecuteSave, AddressOf OnCanExecuteSave))
            _win.CommandBindings.Add(New CommandBinding(ApplicationCommands.SaveAs, AddressOf OnExecuteSaveAs, AddressOf OnCanExecuteSaveAs))
            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.SaveADVCommand, AddressOf OnExecuteSaveADV, AddressOf OnCanExecuteSaveADV))

            _win.CommandBindings.Add(New CommandBinding(ApplicationCommands.Help, AddressOf OnExecuteOpenLink, AddressOf OnCanExecuteOpenLink))
            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.StartUseCommand, AddressOf OnExecuteOpenLink, AddressOf OnCanExecuteOpenLink))
            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.CheckUpdateCommand, AddressOf OnExecuteOpenLink, AddressOf OnCanExecuteOpenLink))
            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.WebSiteCommand, AddressOf OnExecuteOpenLink, AddressOf OnCanExecuteOpenLink))
            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.PendingRequestCommand, AddressOf OnExecuteOpenLink, AddressOf OnCanExecuteOpenLink))
            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.FeedbackCommand, AddressOf OnExecuteOpenLink, AddressOf OnCanExecuteOpenLink))
            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.ContactusCommand, AddressOf OnExecuteOpenLink, AddressOf OnCanExecuteOpenLink))

            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.SettingsCommand, AddressOf OnExecuteSettingsCommand, AddressOf OnCanExecuteSettingsCommand))

            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.ShowVersionAndCopyRightInfoCommand, AddressOf OnExecuteShowVersionAndCopyRightInfoCommand, AddressOf OnCanExecuteShowVersionAndCopyRightInfoCommand))
            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.ShowLicenseInfoCommand, AddressOf OnExecuteShowLicenseInfoCommand, AddressOf OnCanExecuteShowLicenseInfoCommand))

            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.ConvertCommand, AddressOf OnExecuteConvertCommand, AddressOf OnCanExecuteConvertCommand))
            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.BatchConvertCommand, AddressOf OnExecuteBatchConvertCommand, AddressOf OnCanExecuteBatchConvertCommand))

            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.ExitCommand, AddressOf OnExecuteExit, AddressOf OnCanExecuteExit))

            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.SendCommand, AddressOf OnExecuteSend, AddressOf OnCanExecuteSend))
            _win.CommandBindings.Add(New CommandBinding(iConverterCommands.ProcessCommand, AddressOf OnExecuteProcess, AddressOf OnCanExecuteProcess))
        End Sub

#Region "ShowVersionAndCopyRightInfo,ShowLicenseInfo"

        Private Sub OnCanExecuteShowVersionAndCopyRightInfoCommand(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub

        Private Sub OnExecuteShowVersionAndCopyRightInfoCommand(sender As Object, e As ExecutedRoutedEventArgs)
            Dim about As New AboutWindow
            about.Owner = _win
            about.ShowDialog()
            e.Handled = True
        End Sub

        Private Sub OnCanExecuteShowLicenseInfoCommand(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub

        Private Sub OnExecuteShowLicenseInfoCommand(sender As Object, e As ExecutedRoutedEventArgs)
            Dim license As New LicenseWindow
            license.Owner = _win
            license.ShowDialog()
            e.Handled = True
        End Sub

#End Region

#Region "Settings Related"

        Private Sub OnCanExecuteSettingsCommand(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub

        ''' <summary>
        ''' OptionTabs values map to tab indexes 1 to 4; for example, Plugins selects index 2. Any
        ''' other value, or a missing or wrongly typed parameter, leaves the tab unchanged.
        ''' </summary>
        Private Sub OnExecuteSettingsCommand(sender As Object, e As ExecutedRoutedEventArgs)
            Dim setting As New SettingWindow()
            If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is OptionTabs Then
                Select Case CType(e.Parameter, OptionTabs)
                    Case OptionTabs.Encodings
                        setting.tabOption.SelectedIndex = 1
                    Case OptionTabs.Plugins
                        setting.tabOption.SelectedIndex = 2
                    Case OptionTabs.Conversion
                        setting.tabOption.SelectedIndex = 3
                    Case OptionTabs.Batch
                        setting.tabOption.SelectedIndex = 4
                End Select
            End If

            setting.Owner = _win
            setting.ShowDialog()
            e.Handled = True
        End Sub

#End Region

#Region "Convert Related"

        Private Sub OnCanExecuteConvertCommand(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = IsSelectDocument
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Created on first conversion and reused afterwards; its plugins are reset before every
        ''' conversion.
        ''' </summary>
        Private _converter As EncodingConverter
        ''' <summary>
        ''' Handled is set only when a document was converted.
        ''' </summary>
        Private Sub OnExecuteConvertCommand(sender As Object, e As ExecutedRoutedEventArgs)
            If IsSelectDocument Then
                UpdateConverter()
                _converter.Convert(SelectDocument)

                e.Handled = True
            End If

        End Sub

        ''' <summary>
        ''' processers stays Nothing when auto post-processing is off. Otherwise it is a deferred
        ''' query over every processing of every post-processing where isSelected is True, so it is
        ''' evaluated only when enumerated. send stays Nothing when auto send is off or no send item
        ''' is checked. Reading PluginSendMenuItems here builds those items if they do not exist
        ''' yet.
        ''' </summary>
        Private Sub UpdateConverter()
            If _converter Is Nothing Then
                _converter = New EncodingConverter
            End If

            Dim processers As IEnumerable(Of Processer) = Nothing
            If IsAutoUsePostProcessings Then
                processers = From pp As PostProcessing In PluginsManager.PostProcessings _
                               From p In pp.Processings _
                               Where p.isSelected _
                               Select p
            End If

            Dim send As Send = Nothing
            If IsAutoUseSend Then
                send = (From item In PluginSendMenuItems _
                        Let s = TryCast(item.DataContext, Send) _
                        Where item.IsChecked AndAlso s IsNot Nothing _
                        Select s).FirstOrDefault()
            End If

            ' Called before each Convert, so the converter always carries the plugins selected at
            ' that moment.
            _converter.SetPlugins(processers, send)
        End Sub

#End Region


#Region "Batch Convert"

        Private Sub OnCanExecuteBatchConvertCommand(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = IsSelectDocument AndAlso isHaveMoreDocuments
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Every document gets the selected document's encoding pair before it is converted, so all
        ''' of them end with the same pair. Closing is collected in a separate list because
        ''' CloseDocument removes from DocumentCollection, which must not change while the For Each
        ''' runs. A cancelled close leaves that document open while the rest of the list still
        ''' closes.
        ''' </summary>
        Private Sub OnExecuteBatchConvertCommand(sender As Object, e As ExecutedRoutedEventArgs)
            UpdateConverter()
            Dim willcloselist As New List(Of ConvertDocument)

            ' Captured before the loop; the selected document is in the collection too and simply
            ' gets its own values again.
            Dim sourceencoding As Encoding = SelectDocument.SourceEncoding
            Dim destencoding As Encoding = SelectDocument.DestinationEncoding

            For Each doc As ConvertDocument In DocumentCollection
                doc.SourceEncoding = sourceencoding
                doc.DestinationEncoding = destencoding
                _converter.Convert(doc)

                If SettingManager.Settings.isBatchConvertAfterAutoClose Then
                    willcloselist.Add(doc)
                End If
            Next

            If SettingManager.Settings.isBatchConvertAfterAutoClose Then
                For Each doc As ConvertDocument In willcloselist
                    CloseDocument(doc)
                Next
            End If

            e.Handled = True
        End Sub

#End Region

        Private Sub OnCanExecuteCopy(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = IsSelectDocument
            e.Handled = True
        End Sub

        Private Sub OnCanExecutePaste(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub

#Region "Open Related"
        Private Sub OnCanExecuteOpen(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
        End Sub

        Private Sub OnExecuteOpen(sender As Object, e As ExecutedRoutedEventArgs)
            ' Only one file is taken from the dialog; a cancelled dialog opens nothing.
            Dim openFile = New Microsoft.Win32.OpenFileDialog With {.DefaultExt = ".txt", .Filter = FileExtensionManager.Filter}
            If openFile.ShowDialog().GetValueOrDefault() Then
                OpenDocument(openFile.FileName)
            End If

            e.Handled = True
        End Sub

        ''' <summary>
        ''' A missing path returns silently. A blocked extension shows a message and stops. An
        ''' unknown extension asks Yes/No, and No stops. An accepted file is appended and selected.
        ''' Opening the same path twice adds two separate documents.
        ''' </summary>
        Private Sub OpenDocument(filename As String)
            If File.Exists(filename) = False Then
                Return
            End If

            If FileExtensionManager.IsNotbeOpendFileExtension(filename) Then
                MessageBox.Show(String.Format("程序检测到不应该打开的文件：{0} 请确保选择正确文件类型。", filename), "打开消息", MessageBoxButton.OK)
                Return
            End If

            If FileExtensionManager.IsKnowFileExtension(filename) = False AndAlso MessageBox.Show(String.Format("程序不知道文件（{0}）的类型，如果继续打开可能会有意外结果，是否仍要打开？", filename), "打开消息", MessageBoxButton.YesNo) = MessageBoxResult.No Then
                Return
            End If

            Dim doc = ConvertDocumentFactory.CreateFromFile(filename)
            _documentCollection.Add(doc)
            SetSelectDocument(doc)
        End Sub

        ''' <summary>
        ''' IndexOf returns -1 for a document not in the collection, which clears the selection. An
        ''' empty collection leaves the index untouched.
        ''' </summary>
        Private Sub SetSelectDocument(doc As ConvertDocument)
            If _documentCollection.Count > 0 Then
                SelectDocumentIndex = _documentCollection.IndexOf(doc)
            End If
        End Sub

#End Region

#Region "New Related"

        Private Sub OnCanExecuteNew(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub

        Private Sub OnExecuteNew(sender As Object, e As ExecutedRoutedEventArgs)
            Dim newdoc = ConvertDocumentFactory.CreateNew()
            ' Increment returns the new value, so the first new document is "Test 1" and the next
            ' "Test 2". The counter is never reset, so closing documents does not reuse numbers.
            newdoc.Name = String.Format("Test {0}", System.Threading.Interlocked.Increment(_num))
            _documentCollection.Add(newdoc)

            SetSelectDocument(newdoc)

            e.Handled = True
        End Sub

#End Region

#Region "Close Releated"

        Private Sub OnCanExecuteClose(sender As Object, e As CanExecuteRoutedEventArgs)
            ' With no parameter, Close targets the selected document. With a parameter, it is
            ' enabled only when that parameter is a ConvertDocument.
            e.CanExecute = If(e.Parameter Is Nothing, IsSelectDocument, TypeOf e.Parameter Is ConvertDocument)
            e.Handled = True
        End Sub

        Private Sub OnExecuteClose(sender As Object, e As ExecutedRoutedEventArgs)
            Dim canclose = If(e.Parameter Is Nothing, IsSelectDocument, TypeOf e.Parameter Is ConvertDocument)

            If canclose Then
                ' The same test as the CanExecute handler decides which document is closed.
                Dim doc = If(e.Parameter Is Nothing, SelectDocument, DirectCast(e.Parameter, ConvertDocument))
                CloseDocument(doc)
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Returns None for an unchanged document, Yes or No after the prompt, and Cancel when the
        ''' user aborts or cancels the Save As that Yes opens. Only on Cancel does the document stay
        ''' in the collection.
        ''' </summary>
        Private Function CloseDocument(doc As ConvertDocument) As MessageBoxResult
            ' Starts as None, so an unchanged document is removed without any prompt.
            Dim userresult As MessageBoxResult = MessageBoxResult.None
            If doc.IsChanged Then
                userresult = MessageBox.Show(String.Format("文档 {0} 已经修改，请问是否保存？", doc.Name), "询问", MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes)
                Select Case userresult
                    Case MessageBoxResult.Yes
                        SaveDocument(doc)
                        ' Cancel is detected by IsChanged still being True after the save attempt,
                        ' for example when the Save As dialog opened for a new document is
                        ' dismissed.
                        If doc.IsChanged Then Return MessageBoxResult.Cancel
                    Case MessageBoxResult.No
                        'empty!
                    Case MessageBoxResult.Cancel
                        Return userresult
                End Select
            End If

            _documentCollection.Remove(doc)
            Return userresult
        End Function

#End Region

#Region "Save related"

        Private Sub OnCanExecuteSave(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = IsSelectDocument
            e.Handled = True
        End Sub

        Private Sub OnExecuteSave(sender As Object, e As ExecutedRoutedEventArgs)
            ' An unchanged document is not saved, and Handled stays False.
            If IsSelectDocument AndAlso SelectDocument.IsChanged Then
                SaveDocument(SelectDocument)

                e.Handled = True
            End If
        End Sub

        Private Sub OnCanExecuteSaveAs(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = IsSelectDocument
            e.Handled = True
        End Sub

        Private Sub OnExecuteSaveAs(sender As Object, e As ExecutedRoutedEventArgs)
            If IsSelectDocument Then
                SaveAsDocument(SelectDocument)

                e.Handled = True
            End If
        End Sub

        Private Sub OnCanExecuteSaveADV(sender As Object, e As CanExecuteRoutedEventArgs)
            ' Needs a selected document and an Encoding parameter; that encoding is used for the
            ' written file.
            e.CanExecute = IsSelectDocument AndAlso e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is Encoding
            e.Handled = True
        End Sub

        Private Sub OnExecuteSaveADV(sender As Object, e As ExecutedRoutedEventArgs)
            If IsSelectDocument AndAlso e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is Encoding Then
                SaveAsDocument(SelectDocument, DirectCast(e.Parameter, Encoding))

                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Uses no instance state, so it is Shared. A document that came from a file saves in place
        ''' with the backup flag from settings; any other goes to Save As.
        ''' </summary>
        Private Shared Sub SaveDocument(doc As ConvertDocument)
            If ConvertDocumentFactory.IsFromFile(doc) Then
                doc.Save(SettingManager.Settings.isBackupSaveDocument)
            Else
                SaveAsDocument(doc)
            End If
        End Sub

        Private Shared Sub SaveAsDocument(doc As ConvertDocument, Optional encoding As Encoding = Nothing)
            ' The dialog is prefilled with the document name. Cancelling writes nothing, which
            ' leaves IsChanged as it was for the callers that test it.
            Dim saveFile = New Microsoft.Win32.SaveFileDialog With {.FileName = doc.Name, .DefaultExt = ".txt", .Filter = FileExtensionManager.Filter}
            If saveFile.ShowDialog().GetValueOrDefault() Then
                Dim filename As String = saveFile.FileName
                If encoding Is Nothing Then
                    doc.SaveToFile(False, filename)
                Else
                    doc.SaveToFileWithEncoding(False, filename, encoding)
                End If
            End If
        End Sub
#End Region

#Region "Open For"

        Private Sub OnCanExecuteOpenLink(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub

        Private Sub OnExecuteOpenLink(sender As Object, e As ExecutedRoutedEventArgs)
            ' Only a non-empty string parameter is handed to Process.Start; anything else leaves
            ' the command unhandled.
            If TypeOf e.Parameter Is String AndAlso Not [String].IsNullOrEmpty(e.Parameter) Then
                System.Diagnostics.Process.Start(e.Parameter)

                e.Handled = True
            End If
        End Sub

#End Region

#Region "Exit Releated"

        Private Sub OnCanExecuteExit(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub

        Private Sub OnExecuteExit(sender As Object, e As ExecutedRoutedEventArgs)
            ' Shutdown runs only after every document was closed; on Cancel the application keeps
            ' running with the remaining documents.
            Dim canclose = CloseAllDocument()
            If canclose <> MessageBoxResult.Cancel Then
                Application.Current.Shutdown()
            End If

            e.Handled = True
        End Sub

        Private Function CloseAllDocument() As MessageBoxResult
            ' CloseDocument removes the document it closes, so index 0 is always the next one. A
            ' Cancel stops the loop and leaves that document and every later one open.
            While DocumentCollection.Count <> 0
                Dim canclose = CloseDocument(DocumentCollection(0))
                If canclose = MessageBoxResult.Cancel Then
                    Return canclose
                End If
            End While
            ' None here means every document was closed.
            Return MessageBoxResult.None
        End Function

#End Region

        ''' <summary>
        ''' Numbering counter used only by OnExecuteNew.
        ''' </summary>
        Private _num As Integer = 0

#Region "Sends Related"

        Private Sub OnCanExecuteSend(sender As Object, e As CanExecuteRoutedEventArgs)
            Dim send = TryCast(e.Parameter, Send)
            ' CheckCanRun is asked each time WPF re-queries the command, so the Send itself can
            ' turn the command on or off.
            e.CanExecute = IsSelectDocument AndAlso send IsNot Nothing AndAlso send.CheckCanRun
            e.Handled = True
        End Sub

        Private Sub OnExecuteSend(sender As Object, e As ExecutedRoutedEventArgs)
            Dim send As Send = TryCast(e.Parameter, Send)
            If IsSelectDocument AndAlso send IsNot Nothing AndAlso send.CheckCanRun Then
                ' A document that is not from a file is saved through Save As first. A cancelled
                ' dialog sends nothing.
                If Not ConvertDocumentFactory.IsFromFile(SelectDocument) Then SaveAsDocument(SelectDocument)
                ' IsFromFile is checked again because the Save As above may have been cancelled.
                If ConvertDocumentFactory.IsFromFile(SelectDocument) Then send.SendTo(SelectDocument)

            End If
            e.Handled = True
        End Sub

#End Region

#Region "Process Releated"

        Private Sub OnCanExecuteProcess(sender As Object, e As CanExecuteRoutedEventArgs)
            Dim process = TryCast(e.Parameter, Processer)
            e.CanExecute = IsSelectDocument AndAlso process IsNot Nothing
            e.Handled = True
        End Sub

        Private Sub OnExecuteProcess(sender As Object, e As ExecutedRoutedEventArgs)
            Dim process = TryCast(e.Parameter, Processer)
            If IsSelectDocument AndAlso process IsNot Nothing Then
                ' The processer runs directly on the selected document, whether or not
                ' IsAutoUsePostProcessings is set.
                process.Processing(SelectDocument)

                e.Handled = True
            End If
        End Sub

#End Region

    End Class
End Namespace
