' Defines Reset, OK and Cancel routed commands for the plugin settings view, each a single shared
' instance returned by a read-only property. They are separate objects from the same-named
' commands in OptionCommands.
Imports System.Windows.Input

Namespace Commands
Public Module PluginSettingsCommands

    Private _ResetCommand As New RoutedUICommand("重置", "Reset", GetType(PluginSettingsCommands))
    Public ReadOnly Property ResetCommand As RoutedUICommand
        Get
            Return _ResetCommand
        End Get
    End Property

    Private _OKCommand As New RoutedUICommand("确定", "OK", GetType(PluginSettingsCommands))
    Public ReadOnly Property OKCommand As RoutedUICommand
        Get
            Return _OKCommand
        End Get
    End Property

    Private _CancelCommand As New RoutedUICommand("取消", "Cancel", GetType(PluginSettingsCommands))
    Public ReadOnly Property CancelCommand As RoutedUICommand
        Get
            Return _CancelCommand
        End Get
    End Property

End Module
End Namespace
