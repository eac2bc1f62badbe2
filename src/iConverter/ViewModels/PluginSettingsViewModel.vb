' Plugin settings editor dialog; no member takes the value 4.
Imports iConverter.Commands, iConverter.Extensions, iConverter.Contracts, System.ComponentModel, System.Configuration, System.Windows.Input, System.Windows

Namespace ViewModels
    
    Public Class PluginSettingsViewModel
        Implements INotifyPropertyChanged, IDisposable
        
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        
        Private Sub Notify(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
        
#Region "IDispose"

        ''' <summary>
        ''' Guards Dispose so a second call does nothing, as happens when Close disposes and the
        ''' caller disposes again.
        ''' </summary>
        Private disposedValue As Boolean
        
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _win IsNot Nothing Then
                        ' Detaches the configurator view from the window. The window is closed
                        ' here only when Close has not already closed it or found it closing.
                        _win.SettingsView.Content = Nothing
                        If _isAskClosing Then _win.Close()
                    End If
                End If
                ' The references are cleared even when disposing is False, so every later member
                ' call on this instance hits Nothing.
                Me._configurator = Nothing
                Me._settings = Nothing
                Me._provider = Nothing
                Me._win = Nothing
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
        
        ''' <summary>
        ''' Builds a fresh window and view model and blocks until the dialog closes, returning the
        ''' window's ShowDialog result.
        ''' </summary>
        Public Shared Function ShowPluginSettingsDialog(provider As PluginProvider) As Boolean?
            Return New PluginSettingsViewModel(provider).ShowDialog()
        End Function

        Public Sub New(provider As PluginProvider)
            Me.New(New PluginSettingsWindow(), provider)
        End Sub
        
        Public Sub New(win As PluginSettingsWindow, provider As PluginProvider)
            ' Throws before any handler or binding is attached, so a rejected provider leaves
            ' nothing hooked.
            If provider.Settings Is Nothing Then Throw New ArgumentException(" 插件不支持配置或禁用")

            ' Stays True until Close runs, so a Dispose without Close still closes the window.
            _isAskClosing = True

            Me._provider = provider
            Me._settings = provider.Settings
            AddHandler Me._settings.PropertyChanged, AddressOf SettingChanged
            Me._win = win
            win.DataContext = Me
            RegisterCommandBindings()
            RegisterWindowsEvent()
            Me._configurator = provider.Configurator
            ' The configurator is filled from the settings before it becomes visible in the
            ' window.
            Me._configurator.Load(Me._settings)
            Me._win.SettingsView.Content = Me._configurator

        End Sub

        Private _win As PluginSettingsWindow
        Public Function ShowDialog() As Boolean?
            Return Me._win.ShowDialog
        End Function

        Private _provider As PluginProvider
        Public ReadOnly Property Provider() As PluginProvider
            Get
                Return Me._provider
            End Get
        End Property

        Private _configurator As IPluginConfigurator
        Public ReadOnly Property Configurator() As IPluginConfigurator
            Get
                Return Me._configurator
            End Get
        End Property

        Private _settings As ApplicationSettingsBase
        Public ReadOnly Property CurrentSettings() As ApplicationSettingsBase
            Get
                Return Me._settings
            End Get
        End Property

        ''' <summary>
        ''' True while an unsaved close should prompt; Close clears it so its own shutdown neither
        ''' prompts nor closes the window a second time.
        ''' </summary>
        Private _isAskClosing As Boolean

        Private Sub Close(Optional isSkipWindow As Boolean = False)
            'closing from the cancel or reset command must not ask again
            _isAskClosing = False

            ' Handlers are removed before the window closes, so the Close call below does not
            ' raise Window_Closing and prompt again.
            RemoveSettingsChangedHandler()
            UnRegisterWindowsEvent()
            If Not isSkipWindow Then
                _win.Close()
            End If
            ' Runs after the window is closed; with _isAskClosing now False, Dispose only clears
            ' the view and references.
            Dispose()
        End Sub

        Private _isChanged As Boolean
        ''' <summary>Is Settings Changed</summary>
        Public ReadOnly Property IsChanged As Boolean
            Get
                Return Me._isChanged
            End Get
        End Property

        ''' <summary>
        ''' Any property change marks the settings dirty, and the flag is never cleared, even if
        ''' values are set back.
        ''' </summary>
        Private Sub SettingChanged(sender As Object, e As PropertyChangedEventArgs)
            If Not Me._isChanged Then
                Me._isChanged = True
            End If
        End Sub

        Private Sub RemoveSettingsChangedHandler()
            RemoveHandler Me._settings.PropertyChanged, AddressOf SettingChanged
        End Sub

#Region "WindowEvent"

        Private Sub RegisterWindowsEvent()
            AddHandler _win.Closing, AddressOf Window_Closing
        End Sub
        
        Private Sub UnRegisterWindowsEvent()
            RemoveHandler _win.Closing, AddressOf Window_Closing
        End Sub

        Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
            ' Only an explicit No keeps the window open; Yes, or None when no question is asked,
            ' lets it close.
            If Me.IsChanged AndAlso ShowCloseQuestionMessage() = MessageBoxResult.No Then
                e.Cancel = True
            Else
                e.Cancel = False
                ' Discarded edits are dropped as Cancel drops them. The window is already closing,
                ' so the direct Close call is skipped and only the teardown runs.
                Me.CurrentSettings.Reload()
                Close(True)
            End If
        End Sub
        
#End Region

        ''' <summary>
        ''' Each command gets an execute and a can-execute handler bound on the window, so buttons
        ''' inside it route here.
        ''' </summary>
        Private Sub RegisterCommandBindings()
            _win.CommandBindings.Add(New CommandBinding(PluginSettingsCommands.OKCommand, AddressOf OnExecuteOK, AddressOf OnCanExecuteOK))
            _win.CommandBindings.Add(New CommandBinding(PluginSettingsCommands.CancelCommand, AddressOf OnExecuteCancel, AddressOf OnCanExecuteCancel))
            _win.CommandBindings.Add(New CommandBinding(PluginSettingsCommands.ResetCommand, AddressOf OnExecuteReset, AddressOf OnCanExecuteReset))
        End Sub

#Region "ResetCommand"
        ''' <summary>
        ''' Reset, OK and Cancel are always enabled; Handled stops the query from routing further.
        ''' </summary>
        Private Sub OnCanExecuteReset(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub

        Private Sub OnExecuteReset(sender As Object, e As ExecutedRoutedEventArgs)
            Dim m = MessageBox.Show("你确定要恢复插件设置到默认值吗？", "重置", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If m = MessageBoxResult.Yes Then
                ' Settings are reset before the configurator is unloaded, so it receives the
                ' default values.
                Me.CurrentSettings.Reset()
                Me.Configurator.Unload(CurrentSettings)
                Close(False)
            End If
            e.Handled = True
        End Sub
#End Region

#Region "OKCommand"

        Private Sub OnCanExecuteOK(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub

        Private Sub OnExecuteOK(sender As Object, e As ExecutedRoutedEventArgs)
            ' Saving happens before Unload, so the configurator is handed the persisted values.
            Me.CurrentSettings.Save()
            Me.Configurator.Unload(CurrentSettings)
            Close(False)
            e.Handled = True
        End Sub
#End Region

#Region "CancelCommand"

        Private Sub OnCanExecuteCancel(sender As Object, e As CanExecuteRoutedEventArgs)
            e.CanExecute = True
            e.Handled = True
        End Sub

        Private Sub OnExecuteCancel(sender As Object, e As ExecutedRoutedEventArgs)
            ' Reload discards unsaved edits by reading the stored values back before the
            ' configurator is unloaded.
            Me.CurrentSettings.Reload()
            Me.Configurator.Unload(CurrentSettings)
            Close(False)
            e.Handled = True
        End Sub

#End Region

        ''' <summary>
        ''' Asks only while _isAskClosing is True; otherwise returns None without showing a box.
        ''' </summary>
        Private Function ShowCloseQuestionMessage() As MessageBoxResult
            If Me._isAskClosing = True Then
                Return MessageBox.Show("程序检测到插件设置更改，如果继续将会丢失更改。是否要放弃修改？", "设置更改", MessageBoxButton.YesNo, MessageBoxImage.Question)
            Else
                Return MessageBoxResult.None
            End If
        End Function

    End Class
    
End Namespace
