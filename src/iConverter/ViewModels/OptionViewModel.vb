' Backs an options window. On construction it clones the current settings and builds bindable
' lists of encodings, plugin providers and plugin post-processings. It then sets itself as the
' window's DataContext and attaches command bindings and a Closing handler. The user edits the
' clone and the lists, and only OK copies the list state into the clone through Update and hands
' it to SettingManager to apply and save. Plugin enable and disable act at once through
' PluginsManager, so the net toggles are recorded and Cancel reverses them. Every exit goes
' through Close, which detaches handlers before closing the window and then disposes.
Imports System.Text
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows
Imports iConverter.Configuration
Imports iConverter.Core
Imports iConverter.Extensions
Imports System.Collections.ObjectModel
Imports Microsoft.VisualBasic.FileIO

Namespace ViewModels
    Public Class OptionViewModel
        Implements INotifyPropertyChanged, IDisposable


        ''' <summary>
        ''' Wraps a value with a check state for list binding. CanCheck is fixed at construction, so
        ''' a locked item keeps the IsChecked it was created with unless code sets it.
        ''' </summary>
        Public Class CheckableItem(Of T)
            Implements INotifyPropertyChanged
            ''' <summary>
            ''' Raises PropertyChanged so bound check boxes and content refresh when Item or
            ''' IsChecked is set.
            ''' </summary>
            Private Sub Notify(propName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
            End Sub
            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
            ''' <summary>
            ''' Through the chained constructors this yields a checkable, unchecked item.
            ''' </summary>
            Public Sub New(item As T)
                Me.New(item, True)
            End Sub
            Public Sub New(item As T, CanCheck As Boolean)
                Me.New(item, CanCheck, False)
            End Sub
            Public Sub New(item As T, CanCheck As Boolean, isChecked As Boolean)
                Me._Item = item
                Me._CanCheck = CanCheck
                Me._IsChecked = isChecked
            End Sub
            Private _Item As T
            Public Property Item As T
                Get
                    Return Me._Item
                End Get
                Set(value As T)
                    Me._Item = value
                    Notify("Item")
                End Set
            End Property

            Private _IsChecked As Boolean
            Public Property IsChecked As Boolean
                Get
                    Return Me._IsChecked
                End Get
                Set(value As Boolean)
                    Me._IsChecked = value
                    Notify("IsChecked")
                End Set
            End Property
            Private _CanCheck As Boolean
            Public ReadOnly Property CanCheck As Boolean
                Get
                    Return Me._CanCheck
                End Get
            End Property


            ''' <summary>
            ''' Builds a checkable item, unchecked unless isChecked is passed.
            ''' </summary>
            Public Shared Function CreateCanCheck(item As T, Optional isChecked As Boolean = False) As CheckableItem(Of T)
                Return New CheckableItem(Of T)(item, True, isChecked)
            End Function

            ''' <summary>
            ''' Builds a locked item that is shown checked. It is used for encodings that stay on
            ''' whatever the user does.
            ''' </summary>
            Public Shared Function CreateCanNotCheck(item As T) As CheckableItem(Of T)
                Return New CheckableItem(Of T)(item, False, True)
            End Function
        End Class

#Region "IDisposable"
        ''' <summary>
        ''' With disposing True the encoding list is emptied first. In both cases the references are
        ''' dropped and the cloned settings lose their encoding list. disposedValue makes repeated
        ''' calls do nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    _encodingList.Clear()
                End If

                _encodingList = Nothing
                _settings.EncodingList = Nothing
                _win = Nothing
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' 请勿更改此代码。将清理代码放入以上 Dispose(disposing As Boolean)中。
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
        Private disposedValue As Boolean ' 检测冗余的调用

        Private _win As Window
        ''' <summary>
        ''' When False, the closing question is skipped. Close clears it before closing the window
        ''' itself.
        ''' </summary>
        Private _isAskClosing As Boolean
        ''' <summary>
        ''' Set to True by the first property change on the cloned settings and never reset.
        ''' </summary>
        Private _isChanged As Boolean
        ''' <summary>
        ''' Number of checked encodings when the window opened. IsChanged compares against it
        ''' because toggling check boxes changes no settings property until OK.
        ''' </summary>
        Private _checkedEncodingCount As Integer
        Private _settings As SettingInfo

        ''' <summary>
        ''' Order matters: _settings must hold the clone before CreateEncodingList reads its
        ''' encoding list, and the baseline count is taken only after the list exists. Working on a
        ''' clone leaves the live settings untouched until OK.
        ''' </summary>
        Public Sub New(win As Window)
            _isAskClosing = True
            _settings = SettingManager.Settings.Clone()
            AddHandler _settings.PropertyChanged, AddressOf SettingChanged
            CreateEncodingList()
            _checkedEncodingCount = GetCheckedEncodingCount()

            _win = win
            win.DataContext = Me
            RegisterCommandBindings()
            RegisterWindowsEvent()
        End Sub

        ''' <summary>
        ''' Clears the ask flag and unhooks Closing before closing the window, so the window's own
        ''' close does not re-enter Window_Closing. Pass isSkipWindow True when already inside a
        ''' close, as Window_Closing does.
        ''' </summary>
        Private Sub Close(Optional isSkipWindow As Boolean = False)
            _isAskClosing = False
            RemoveSettingsChangedHandler()
            UnRegisterWindowsEvent()
            If Not isSkipWindow Then
                _win.Close()
            End If
            Me.Dispose()
        End Sub

        ''' <summary>
        ''' Copies the state held in the bound lists into the cloned settings. OK must call it
        ''' before SettingManager.Update, or edits made only in the lists are lost.
        ''' </summary>
        Private Sub Update()
            UpdateEncodingList()
            UpdateUsePluginPostProcessings()
            UpdatePluginProviders()
        End Sub

        ''' <summary>
        ''' True once any settings property has changed, or when the number of checked encodings
        ''' differs from the count taken at opening.
        ''' </summary>
        Public ReadOnly Property IsChanged As Boolean
            Get
                Return _isChanged OrElse _checkedEncodingCount <> GetCheckedEncodingCount()
            End Get
        End Property
        ''' <summary>
        ''' Counts every checked item, locked ones included. Those are always checked, so they add
        ''' the same amount to both sides of the IsChanged comparison.
        ''' </summary>
        Private Function GetCheckedEncodingCount() As Integer
            Return Aggregate ci In EncodingList.AsParallel() Into Count(ci.IsChecked)
        End Function

        Private Sub SettingChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If Not _isChanged Then
                _isChanged = True
            End If
        End Sub

        Private Sub RemoveSettingsChangedHandler()
            RemoveHandler _settings.PropertyChanged, AddressOf SettingChanged
        End Sub

        Public ReadOnly Property CurrentSettings As SettingInfo
            Get
                Return _settings
            End Get
        End Property

        ''' <summary>
        ''' Stores only items that are both checkable and checked, in display order. The locked
        ''' default, Unicode and UTF-7 entries are therefore never written into the saved list.
        ''' </summary>
        Private Sub UpdateEncodingList()
            Dim list = From ci In EncodingList Where ci.CanCheck AndAlso ci.IsChecked Select ci.Item
            CurrentSettings.EncodingList.Clear()
            CurrentSettings.EncodingList.AddRange(list)
        End Sub

        Private _encodingList As ObservableCollection(Of CheckableItem(Of Encoding))
        Public ReadOnly Property EncodingList As ObservableCollection(Of CheckableItem(Of Encoding))
            Get
                If _encodingList Is Nothing Then
                    CreateEncodingList()
                End If
                Return _encodingList
            End Get
        End Property
        ''' <summary>
        ''' Builds the display order: the default encoding, the Unicode encodings and UTF-7, all
        ''' locked and checked. Then come the user's saved encodings, checked, and then every
        ''' remaining encoding, unchecked and sorted by EncodingName. The Where clause excludes
        ''' anything already placed, so no encoding appears twice. For example, a saved encoding X
        ''' that is also in AllEncodings shows once, checked, in the saved block. Items are gathered
        ''' in a List and then copied into a new ObservableCollection.
        ''' </summary>
        Private Sub CreateEncodingList()
            Dim tmp As New List(Of CheckableItem(Of Encoding))
            tmp.Add(CheckableItem(Of Encoding).CreateCanNotCheck(EncodingManager.DefaultEncoding))
            Dim uc = From e In EncodingManager.UnicodeEncodingList Select CheckableItem(Of Encoding).CreateCanNotCheck(e)
            tmp.AddRange(uc)
            tmp.Add(CheckableItem(Of Encoding).CreateCanNotCheck(EncodingManager.UTF7))
            Dim ul = From e In Me.CurrentSettings.EncodingList Select CheckableItem(Of Encoding).CreateCanCheck(e, True)
            tmp.AddRange(ul)
            Dim al = From e In EncodingManager.AllEncodings
                Where Not e.Equals(EncodingManager.DefaultEncoding) AndAlso Not e.Equals(EncodingManager.UTF7) AndAlso Not EncodingManager.IsUnicodeEncoding(e) AndAlso Not Me.CurrentSettings.EncodingList.Contains(e)
                Select ci = CheckableItem(Of Encoding).CreateCanCheck(e, False)
                Order By ci.Item.EncodingName
            tmp.AddRange(al)
            _encodingList = New ObservableCollection(Of CheckableItem(Of Encoding))
            For Each ci In tmp
                _encodingList.Add(ci)
            Next
        End Sub

        Private _PluginProviders As ObservableCollection(Of PluginProvider)
        Public ReadOnly Property PluginProviders As ObservableCollection(Of PluginProvider)
            Get
                If _PluginProviders Is Nothing Then
                    CreatePluginProvidersList()
                End If
                Return _PluginProviders
            End Get
        End Property
        ''' <summary>
        ''' Copies PluginsManager.Providers into a new collection on first access of
        ''' PluginProviders.
        ''' </summary>
        Private Sub CreatePluginProvidersList()
            _PluginProviders = New ObservableCollection(Of PluginProvider)(PluginsManager.Providers)
        End Sub

        ''' <summary>
        ''' Holds the net plugin toggles made in this window: True means enabled here, False means
        ''' disabled here. A toggle that undoes an earlier one removes the entry, so Cancel reverses
        ''' only real changes.
        ''' </summary>
        Private _operatingProvider As New Dictionary(Of PluginProvider, Boolean)
        Private Sub UpdatePluginProviders()
            ' Every provider disabled at this point is added, and every enabled one is removed, so an
            ' enabled provider starts enabled next time.
            Me.CurrentSettings.DisabledPluginProviders.ExceptWith(From item In PluginsManager.Providers Where item.IsEnabled Select item.ID)
            Dim removes = From item In PluginsManager.Providers Where Not item.IsEnabled
            For Each provider In removes
                Me.CurrentSettings.DisabledPluginProviders.Add(provider)
            Next
        End Sub

        Private _PluginPostProcessings As ObservableCollection(Of CheckableItem(Of PostProcessing))
        Public ReadOnly Property PluginPostProcessings As ObservableCollection(Of CheckableItem(Of PostProcessing))
            Get
                If _PluginPostProcessings Is Nothing Then
                    CreatePluginPostProcessingsList()
                End If
                Return _PluginPostProcessings
            End Get
        End Property
        ''' <summary>
        ''' Each post-processing starts checked only if one of its processings is already selected.
        ''' If none is, the first one is marked selected while the item stays unchecked, so checking
        ''' it later has a processing to use. One with no processings is left as it is.
        ''' </summary>
        Private Sub CreatePluginPostProcessingsList()
            Dim ppsc = From p In PluginsManager.PostProcessings Select New CheckableItem(Of PostProcessing)(p)
            Dim ppls = ppsc.ToList()
            For Each pp In ppls
                Dim tmp = pp.Item
                Dim hasSelect = tmp.Processings.Any(Function(x) x.isSelected)
                If Not hasSelect Then
                    Dim firstD = tmp.Processings.FirstOrDefault()
                    If firstD IsNot Nothing Then
                        firstD.isSelected = True
                    End If
                Else
                    pp.IsChecked = True
                End If
            Next
            _PluginPostProcessings = New ObservableCollection(Of CheckableItem(Of PostProcessing))(ppls)
        End Sub

        ''' <summary>
        ''' Rebuilds the used list from scratch. For each checked item, in the order the move
        ''' commands left them, it adds one entry: provider ID, post-processing ID and the ID of the
        ''' first selected processing. A checked item with no selected processing adds nothing.
        ''' </summary>
        Private Sub UpdateUsePluginPostProcessings()
            Dim lstPluginPP = Me.CurrentSettings.UsePostProcessings
            lstPluginPP.Clear()
            Dim lstPP = From pp In PluginPostProcessings Where pp.IsChecked Select pp.Item
            For Each pp In lstPP
                For Each proc In pp.Processings
                    If proc.isSelected Then
                        lstPluginPP.Add(pp.Provider.ID, pp.ID, proc.ID)
                        Exit For
                    End If
                Next
            Next
            ' The filled list is assigned back through the UsePostProcessings property.
            Me.CurrentSettings.UsePostProcessings = lstPluginPP
        End Sub


        Private Sub RegisterWindowsEvent()
            AddHandler _win.Closing, AddressOf Window_Closing
        End Sub
        Private Sub UnRegisterWindowsEvent()
            RemoveHandler _win.Closing, AddressOf Window_Closing
        End Sub
        ''' <summary>
        ''' Closing proceeds unless there are changes and the user answers No. When asking is off,
        ''' the question returns None, which is not No, so closing continues. Close(True) then
        ''' cleans up without closing the window a second time.
        ''' </summary>
        Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
            If IsChanged AndAlso ShowCloseQuestionMessage() = MessageBoxResult.No Then
                e.Cancel = True
            Else
                e.Cancel = False
                Close(True)
            End If
        End Sub

#Region "MVVM"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Raises the view model's own PropertyChanged for bindings.
        ''' </summary>
        Private Sub Notify(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Binds each option command to its CanExecute and Execute pair on the window, so routed
        ''' commands from the window's controls reach this view model.
        ''' </summary>
        Private Sub RegisterCommandBindings()
            _win.CommandBindings.Add(New CommandBinding(Commands.OptionCommands.OKCommand, AddressOf OnExecuteOK, AddressOf OnCanExecuteOK))
            _win.CommandBindings.Add(New CommandBinding(Commands.OptionCommands.CancelCommand, AddressOf OnExecuteCancel, AddressOf OnCanExecuteCancel))
            _win.CommandBindings.Add(New CommandBinding(Commands.OptionCommands.ResetCommand, AddressOf OnExecuteReset, AddressOf OnCanExecuteReset))

            _win.CommandBindings.Add(New CommandBinding(Commands.OptionCommands.PluginConfigCommand, AddressOf OnExecutePluginConfig, AddressOf OnCanExecutePluginConfig))
            _win.CommandBindings.Add(New CommandBinding(Commands.OptionCommands.PluginDisableCommand, AddressOf OnExecutePluginDisable, AddressOf OnCanExecutePluginDisable))
            _win.CommandBindings.Add(New CommandBinding(Commands.OptionCommands.PluginEnableCommand, AddressOf OnExecutePluginEnable, AddressOf OnCanExecutePluginEnable))

            _win.CommandBindings.Add(New CommandBinding(Commands.OptionCommands.MovePostProcessingTopCommand, AddressOf OnExecuteMovePostProcessingTop, AddressOf OnCanExecuteMovePostProcessingTop))
            _win.CommandBindings.Add(New CommandBinding(Commands.OptionCommands.MovePostProcessingUpCommand, AddressOf OnExecuteMovePostProcessingUp, AddressOf OnCanExecuteMovePostProcessingUp))
            _win.CommandBindings.Add(New CommandBinding(Commands.OptionCommands.MovePostProcessingDownCommand, AddressOf OnExecuteMovePostProcessingDown, AddressOf OnCanExecuteMovePostProcessingDown))
            _win.CommandBindings.Add(New CommandBinding(Commands.OptionCommands.MovePostProcessingBottomCommand, AddressOf OnExecuteMovePostProcessingBottom, AddressOf OnCanExecuteMovePostProcessingBottom))

        End Sub


        ''' <summary>
        ''' Every CanExecute handler sets Handled so the query stops here.
        ''' </summary>
        Private Sub OnCanExecutePluginDisable(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
            Dim p = TryCast(e.Parameter, PluginProvider)
            If p IsNot Nothing AndAlso p.IsEnabled Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
            e.Handled = True
        End Sub
        ''' <summary>
        ''' Execute handlers repeat the CanExecute checks because a command can run without a fresh
        ''' query. Disabling takes effect now. For example, disabling and then re-enabling the same
        ''' provider leaves no entry, so Cancel does nothing for it.
        ''' </summary>
        Private Sub OnExecutePluginDisable(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            Dim p = TryCast(e.Parameter, PluginProvider)
            If p IsNot Nothing AndAlso p.IsEnabled Then
                PluginsManager.DisablePlugin(p)
                If _operatingProvider.ContainsKey(p) AndAlso _operatingProvider(p) Then
                    _operatingProvider.Remove(p)
                Else
                    _operatingProvider(p) = False
                End If
            End If
            e.Handled = True
        End Sub

        Private Sub OnCanExecutePluginEnable(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
            Dim p = TryCast(e.Parameter, PluginProvider)
            If p IsNot Nothing AndAlso Not p.IsEnabled Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
            e.Handled = True
        End Sub
        ''' <summary>
        ''' Mirrors disable: an earlier False entry is removed, otherwise True is recorded.
        ''' </summary>
        Private Sub OnExecutePluginEnable(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            Dim p = TryCast(e.Parameter, PluginProvider)
            If p IsNot Nothing AndAlso Not p.IsEnabled Then
                PluginsManager.EnablePlugin(p)
                If _operatingProvider.ContainsKey(p) AndAlso Not _operatingProvider(p) Then
                    _operatingProvider.Remove(p)
                Else
                    _operatingProvider(p) = True
                End If
            End If
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Configuration is offered only for providers that are enabled and report CanConfigure.
        ''' </summary>
        Private Sub OnCanExecutePluginConfig(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
            Dim p = TryCast(e.Parameter, PluginProvider)
            If p IsNot Nothing AndAlso p.IsEnabled AndAlso p.CanConfigure Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
            e.Handled = True
        End Sub
        Private Sub OnExecutePluginConfig(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            Dim p = TryCast(e.Parameter, PluginProvider)
            If p IsNot Nothing AndAlso p.IsEnabled AndAlso p.CanConfigure Then
                PluginSettingsViewModel.ShowPluginSettingsDialog(p)
            End If
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Top and Up are unavailable for the first item, Down and Bottom for the last. On an empty
        ''' list FirstOrDefault is Nothing, which a non-null item never matches.
        ''' </summary>
        Private Sub OnCanExecuteMovePostProcessingTop(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
            Dim pp = TryCast(e.Parameter, CheckableItem(Of PostProcessing))
            e.CanExecute = pp IsNot Nothing AndAlso Not PluginPostProcessings.FirstOrDefault() Is pp
            e.Handled = True
        End Sub
        ''' <summary>
        ''' Removing and then inserting at 0 moves the item to the head.
        ''' </summary>
        Private Sub OnExecuteMovePostProcessingTop(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            Dim pp = TryCast(e.Parameter, CheckableItem(Of PostProcessing))
            If pp IsNot Nothing AndAlso Not PluginPostProcessings.FirstOrDefault() Is pp Then
                PluginPostProcessings.Remove(pp)
                PluginPostProcessings.Insert(0, pp)
            End If
            e.Handled = True
        End Sub

        Private Sub OnCanExecuteMovePostProcessingUp(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
            Dim pp = TryCast(e.Parameter, CheckableItem(Of PostProcessing))
            e.CanExecute = pp IsNot Nothing AndAlso Not PluginPostProcessings.FirstOrDefault() Is pp
            e.Handled = True
        End Sub
        ''' <summary>
        ''' The index is taken before removal. An item at index 2 is removed and reinserted at 1,
        ''' which swaps it with its upper neighbour.
        ''' </summary>
        Private Sub OnExecuteMovePostProcessingUp(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            Dim pp = TryCast(e.Parameter, CheckableItem(Of PostProcessing))
            If pp IsNot Nothing AndAlso Not PluginPostProcessings.FirstOrDefault() Is pp Then
                Dim i = PluginPostProcessings.IndexOf(pp)
                PluginPostProcessings.Remove(pp)
                PluginPostProcessings.Insert(i - 1, pp)
            End If
            e.Handled = True
        End Sub

        Private Sub OnCanExecuteMovePostProcessingDown(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
            Dim pp = TryCast(e.Parameter, CheckableItem(Of PostProcessing))
            e.CanExecute = pp IsNot Nothing AndAlso Not PluginPostProcessings.LastOrDefault() Is pp
            e.Handled = True
        End Sub
        ''' <summary>
        ''' After removal the list is one shorter, so inserting at i + 1 places the item after the
        ''' one that followed it. For example, index 2 in a list of four ends at index 3.
        ''' </summary>
        Private Sub OnExecuteMovePostProcessingDown(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            Dim pp = TryCast(e.Parameter, CheckableItem(Of PostProcessing))
            If pp IsNot Nothing AndAlso Not PluginPostProcessings.LastOrDefault() Is pp Then
                Dim i = PluginPostProcessings.IndexOf(pp)
                PluginPostProcessings.Remove(pp)
                PluginPostProcessings.Insert(i + 1, pp)
            End If
            e.Handled = True
        End Sub

        Private Sub OnCanExecuteMovePostProcessingBottom(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
            Dim pp = TryCast(e.Parameter, CheckableItem(Of PostProcessing))
            e.CanExecute = pp IsNot Nothing AndAlso Not PluginPostProcessings.LastOrDefault() Is pp
            e.Handled = True
        End Sub
        ''' <summary>
        ''' Removing and then adding puts the item at the end.
        ''' </summary>
        Private Sub OnExecuteMovePostProcessingBottom(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            Dim pp = TryCast(e.Parameter, CheckableItem(Of PostProcessing))
            If pp IsNot Nothing AndAlso Not PluginPostProcessings.LastOrDefault() Is pp Then
                PluginPostProcessings.Remove(pp)
                PluginPostProcessings.Add(pp)
            End If
            e.Handled = True
        End Sub

        Private Sub OnCanExecuteReset(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub
        ''' <summary>
        ''' After confirmation, SettingManager.Reset restores the defaults and the user is told the
        ''' program will exit. Close runs before Shutdown, so handlers are detached and no change
        ''' prompt appears.
        ''' </summary>
        Private Sub OnExecuteReset(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            Dim result = MessageBox.Show("你确定要重置所有设置到默认值吗？", "重置", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If result = MessageBoxResult.Yes Then
                SettingManager.Reset()
                MessageBox.Show("重置设置完成！程序将自动退出！请重新启动使设置生效！")
                Close()
                My.Application.Shutdown()
            End If
            e.Handled = True
        End Sub

        Private Sub OnCanExecuteOK(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub
        ''' <summary>
        ''' Update pushes the list state into the clone, SettingManager.Update applies it, Save
        ''' persists it, and then the window closes. Plugin toggles made here are kept as they are.
        ''' </summary>
        Private Sub OnExecuteOK(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            Update()

            SettingManager.Update(CurrentSettings)
            SettingManager.Save()
            Close()
            e.Handled = True
        End Sub

        Private Sub OnCanExecuteCancel(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub
        ''' <summary>
        ''' Reverses each recorded toggle: a provider enabled here is disabled again, and the
        ''' reverse. It then closes without asking, because Close clears the ask flag and detaches
        ''' Closing first. Edits to the cloned settings are dropped.
        ''' </summary>
        Private Sub OnExecuteCancel(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
            For Each kvp In _operatingProvider
                Dim p = kvp.Key
                Dim isEnabled = kvp.Value
                If isEnabled Then
                    PluginsManager.DisablePlugin(p)
                Else
                    PluginsManager.EnablePlugin(p)
                End If
            Next
            Close()
            e.Handled = True

        End Sub

#End Region

        ''' <summary>
        ''' Asks whether to discard changes only while _isAskClosing is True. Otherwise it returns
        ''' None without showing anything.
        ''' </summary>
        Private Function ShowCloseQuestionMessage() As MessageBoxResult
            If _isAskClosing Then
                Return MessageBox.Show("程序检测到设置更改，如果继续将会丢失更改。是否要放弃修改？", "设置更改", MessageBoxButton.YesNo, MessageBoxImage.Question)
            Else
                Return MessageBoxResult.None
            End If
        End Function

    End Class
End Namespace
