' Declares the application's main routed UI commands, grouped by region into conversion, about,
' license and settings, advanced saving, exit, plugin tools, updates and help. Each command is
' built once as a module field from display text, a command name and the owner type. A read-only
' property hands out that same instance, so every binding and every invoker refers to one object.
' WPF routes an execution up the element tree until a CommandBinding for that exact instance
' handles it; when none does, the command reports that it cannot execute, which disables the
' controls bound to it.
Imports System.Windows
Imports System.Windows.Input

Namespace Commands

#Region "命令定义"

    ''' <summary>
    ''' Module members are shared, so these fields are initialized once and live for the whole
    ''' application. Replacing a field would leave existing bindings attached to the old instance.
    ''' </summary>
    Public Module iConverterCommands

#Region "命令属性"

#Region "Files"

#Region "Convert file command"

        ''' <summary>Convert command.
        ''' <para>Title:    Convert</para>
        ''' </summary>
        Private _ConvertCommand As New RoutedUICommand("转换", "Convert", GetType(iConverterCommands))

        ''' <summary>
        ''' Both conversion commands are created without input gestures, so any keyboard shortcut
        ''' has to be added through an InputBinding or the command's InputGestures collection.
        ''' </summary>
        Public ReadOnly Property ConvertCommand As RoutedUICommand
            Get
                Return _ConvertCommand
            End Get
        End Property

#End Region

#Region "BatchConvert file command"

        ''' <summary>BatchConvert command.
        ''' <para>Title:    BatchConvert</para>
        ''' </summary>
        Private _BatchConvertCommand As New RoutedUICommand("批量转换", "BatchConvert", GetType(iConverterCommands))

        Public ReadOnly Property BatchConvertCommand As RoutedUICommand
            Get
                Return _BatchConvertCommand
            End Get
        End Property

#End Region

#Region "Advanced Save SaveAS command"

        ''' <summary>Show version and copyright info command.
        ''' <para>Title:    ShowVersionAndCopyRightInfo</para>
        ''' </summary>
        Private _ShowVersionAndCopyRightInfoCommand As New RoutedUICommand("显示版本及版权信息", "ShowVersionAndCopyRightInfo", GetType(iConverterCommands))

        ''' <summary>
        ''' The about, license and settings commands only signal intent; the handler registered for
        ''' each decides which window opens.
        ''' </summary>
        Public ReadOnly Property ShowVersionAndCopyRightInfoCommand As RoutedUICommand
            Get
                Return _ShowVersionAndCopyRightInfoCommand
            End Get
        End Property

        ''' <summary>Show license info command.
        ''' <para>Title:    ShowLicenseInfo</para>
        ''' </summary>
        Private _ShowLicenseInfoCommand As New RoutedUICommand("显示授权协议信息", "ShowLicenseInfo", GetType(iConverterCommands))

        Public ReadOnly Property ShowLicenseInfoCommand As RoutedUICommand
            Get
                Return _ShowLicenseInfoCommand
            End Get
        End Property


        '设置选项
        ''' <summary>Settings command.
        ''' <para>Title:    Settings</para>
        ''' </summary>
        Private _SettingsCommand As New RoutedUICommand("设置选项", "Settings", GetType(iConverterCommands))

        Public ReadOnly Property SettingsCommand As RoutedUICommand
            Get
                Return _SettingsCommand
            End Get
        End Property


        ''' <summary>Advance Save command.
        ''' <para>Title:    SaveADV</para>
        ''' </summary>
        Private _SaveADVCommand As New RoutedUICommand("高级保存", "SaveADV", GetType(iConverterCommands))

        ''' <summary>
        ''' SaveADV is independent of ApplicationCommands.Save and SaveAs, so a binding for the
        ''' built-in save commands will not respond to this one.
        ''' </summary>
        Public ReadOnly Property SaveADVCommand As RoutedUICommand
            Get
                Return _SaveADVCommand
            End Get
        End Property

#End Region

#Region "Exit  command"

        ''' <summary>Exit command.
        ''' <para>Title:    Exit</para>
        ''' </summary>
        Private _ExitCommand As New RoutedUICommand("退出", "Exit", GetType(iConverterCommands))

        ''' <summary>
        ''' Exit is separate from any built-in close command, so it closes anything only where a
        ''' handler for this instance is bound.
        ''' </summary>
        Public ReadOnly Property ExitCommand As RoutedUICommand
            Get
                Return _ExitCommand
            End Get
        End Property

#End Region

#End Region

#Region "Tools"

        ''' <summary>Send command.
        ''' <para>Title:    Send</para>
        ''' </summary>
        Private _SendCommand As New RoutedUICommand("发送", "Send", GetType(iConverterCommands))

        ''' <summary>
        ''' Send and Process form the tools group. The command objects carry no target, so a handler
        ''' must take it from the command parameter or from its own state.
        ''' </summary>
        Public ReadOnly Property SendCommand As RoutedUICommand
            Get
                Return _SendCommand
            End Get
        End Property

        ''' <summary>Process command.
        ''' <para>Title:    Process</para>
        ''' </summary>
        Private _ProcessCommand As New RoutedUICommand("执行插件", "Process", GetType(iConverterCommands))

        Public ReadOnly Property ProcessCommand As RoutedUICommand
            Get
                Return _ProcessCommand
            End Get
        End Property

#End Region

#Region "Update"

        ''' <summary>StartUse command.
        ''' <para>Title:    Start Use</para>
        ''' </summary>
        Private _StartUseCommand As New RoutedUICommand("开始使用", "StartUse", GetType(iConverterCommands))

        ''' <summary>
        ''' StartUse and CheckUpdate are grouped under Update; nothing here performs any check,
        ''' which is left to their handlers.
        ''' </summary>
        Public ReadOnly Property StartUseCommand As RoutedUICommand
            Get
                Return _StartUseCommand
            End Get
        End Property

        ''' <summary>CheckUpdate command.
        ''' <para>Title:    Check Update</para>
        ''' </summary>
        Private _CheckUpdateCommand As New RoutedUICommand("检查更新", "CheckUpdate", GetType(iConverterCommands))

        Public ReadOnly Property CheckUpdateCommand As RoutedUICommand
            Get
                Return _CheckUpdateCommand
            End Get
        End Property


#End Region

#Region "Help"

        ''' <summary>WebSite command.
        ''' <para>Title:    WebSite</para>
        ''' </summary>
        Private _WebSiteCommand As New RoutedUICommand("访问网站", "WebSite", GetType(iConverterCommands))

        ''' <summary>
        ''' The help commands for the website, asking for help, feedback and contact differ only in
        ''' name and text; anything they open must come from their handlers.
        ''' </summary>
        Public ReadOnly Property WebSiteCommand As RoutedUICommand
            Get
                Return _WebSiteCommand
            End Get
        End Property

        ''' <summary>PendingRequest command.
        ''' <para>Title:    Pending Request</para>
        ''' </summary>
        Private _PendingRequestCommand As New RoutedUICommand("寻求帮助", "PendingRequest", GetType(iConverterCommands))

        Public ReadOnly Property PendingRequestCommand As RoutedUICommand
            Get
                Return _PendingRequestCommand
            End Get
        End Property

        ''' <summary>Feedback command.
        ''' <para>Title:    Feedback</para>
        ''' </summary>
        Private _FeedbackCommand As New RoutedUICommand("问题反馈", "Feedback", GetType(iConverterCommands))

        Public ReadOnly Property FeedbackCommand As RoutedUICommand
            Get
                Return _FeedbackCommand
            End Get
        End Property

        ''' <summary>Contact us command.
        ''' <para>Title:    Contact us</para>
        ''' </summary>
        Private _ContactusCommand As New RoutedUICommand("与我联系", "Contactus", GetType(iConverterCommands))

        Public ReadOnly Property ContactusCommand As RoutedUICommand
            Get
                Return _ContactusCommand
            End Get
        End Property

#End Region

#End Region

    End Module

#End Region

End Namespace
