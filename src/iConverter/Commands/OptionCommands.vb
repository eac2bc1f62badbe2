' Holds the routed UI commands for the options view: OK, Cancel and Reset, the enable, disable and
' configure actions for a plugin, and four moves for a post-processing entry (top, up, down and
' bottom). Each command is created once in a module field. A read-only property returns that same
' instance every time, because WPF matches a CommandBinding to a routed command by reference. The
' commands carry no logic of their own; executing one does nothing unless an element on the route
' has a CommandBinding for it.
Imports System.Windows.Input

Namespace Commands

    Public Module OptionCommands

        ''' <summary>
        ''' The arguments are the text shown in the UI, the command name and the owner type. This OK
        ''' command is a different object from the OK command in PluginSettingsCommands, so a
        ''' binding for one never handles the other.
        ''' </summary>
        Private _OKCommand As New RoutedUICommand("确定", "OK", GetType(OptionCommands))

        Public ReadOnly Property OKCommand As RoutedUICommand
            Get
                Return _OKCommand
            End Get
        End Property

        Private _CancelCommand As New RoutedUICommand("取消", "Cancel", GetType(OptionCommands))
        Public ReadOnly Property CancelCommand As RoutedUICommand
            Get
                Return _CancelCommand
            End Get
        End Property

        Private _ResetCommand As New RoutedUICommand("重置", "Reset", GetType(OptionCommands))
        Public ReadOnly Property ResetCommand As RoutedUICommand
            Get
                Return _ResetCommand
            End Get
        End Property

        Private _PluginDisableCommand As New RoutedUICommand("禁用 插件", "PluginDisable", GetType(OptionCommands))
        Public ReadOnly Property PluginDisableCommand As RoutedUICommand
            Get
                Return _PluginDisableCommand
            End Get
        End Property

        Private _PluginEnableCommand As New RoutedUICommand("开启", "PluginEnable", GetType(OptionCommands))
        Public ReadOnly Property PluginEnableCommand As RoutedUICommand
            Get
                Return _PluginEnableCommand
            End Get
        End Property

        Private _PluginConfigCommand As New RoutedUICommand("配置", "PluginConfig", GetType(OptionCommands))
        Public ReadOnly Property PluginConfigCommand As RoutedUICommand
            Get
                Return _PluginConfigCommand
            End Get
        End Property

        ''' <summary>
        ''' The four move commands only name the action; the handler that binds them decides which
        ''' entry moves and where.
        ''' </summary>
        Private _MovePostProcessingTopCommand As New RoutedUICommand("移动到最顶", "MovePostProcessingTop", GetType(OptionCommands))
        Public ReadOnly Property MovePostProcessingTopCommand As RoutedUICommand
            Get
                Return _MovePostProcessingTopCommand
            End Get
        End Property

        Private _MovePostProcessingUpCommand As New RoutedUICommand("上移", "MovePostProcessingUp", GetType(OptionCommands))
        Public ReadOnly Property MovePostProcessingUpCommand As RoutedUICommand
            Get
                Return _MovePostProcessingUpCommand
            End Get
        End Property

        Private _MovePostProcessingDownCommand As New RoutedUICommand("下移", "MovePostProcessingDown", GetType(OptionCommands))
        Public ReadOnly Property MovePostProcessingDownCommand As RoutedUICommand
            Get
                Return _MovePostProcessingDownCommand
            End Get
        End Property

        Private _MovePostProcessingBottomCommand As New RoutedUICommand("移动到最下", "MovePostProcessingBottom", GetType(OptionCommands))
        Public ReadOnly Property MovePostProcessingBottomCommand As RoutedUICommand
            Get
                Return _MovePostProcessingBottomCommand
            End Get
        End Property


    End Module

End Namespace
