Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get

#If _MyType = "WindowsForms" Then
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property SelectEncodings() As Global.iConverter.Configuration.EncodingList
            Get
                Return CType(Me("SelectEncodings"), Global.iConverter.Configuration.EncodingList)
            End Get
            Set
                Me("SelectEncodings") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property DisabledPluginProviders() As Global.iConverter.Configuration.PluginProviderIDList
            Get
                Return CType(Me("DisabledPluginProviders"), Global.iConverter.Configuration.PluginProviderIDList)
            End Get
            Set
                Me("DisabledPluginProviders") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Property PluginPostProcessings() As Global.iConverter.Configuration.PluginPostProcessingList
            Get
                Return CType(Me("PluginPostProcessings"), Global.iConverter.Configuration.PluginPostProcessingList)
            End Get
            Set
                Me("PluginPostProcessings") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property isBackupSaveDocument() As Boolean
            Get
                Return CType(Me("isBackupSaveDocument"), Boolean)
            End Get
            Set
                Me("isBackupSaveDocument") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property isUseAdvancedDestinationEncoding() As Boolean
            Get
                Return CType(Me("isUseAdvancedDestinationEncoding"), Boolean)
            End Get
            Set
                Me("isUseAdvancedDestinationEncoding") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")> _
        Public Property isSkipUnicodeConversion() As Boolean
            Get
                Return CType(Me("isSkipUnicodeConversion"), Boolean)
            End Get
            Set
                Me("isSkipUnicodeConversion") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property isBatchConvertAfterAutoClose() As Boolean
            Get
                Return CType(Me("isBatchConvertAfterAutoClose"), Boolean)
            End Get
            Set
                Me("isBatchConvertAfterAutoClose") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property isAutoUsePostProcessings() As Boolean
            Get
                Return CType(Me("isAutoUsePostProcessings"), Boolean)
            End Get
            Set
                Me("isAutoUsePostProcessings") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute(".txt,.log,.ini,.xml,.htm,.html,.css,.js,.csv,.vb,.cs")> _
        Public Property FileExtensions() As String
            Get
                Return CType(Me("FileExtensions"), String)
            End Get
            Set
                Me("FileExtensions") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.Configuration.DefaultSettingValueAttribute(".exe,.dll,.com,.zip,.7z")> _
        Public Property NotbeOpendFileExtensions() As String
            Get
                Return CType(Me("NotbeOpendFileExtensions"), String)
            End Get
            Set
                Me("NotbeOpendFileExtensions") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.iConverter.My.MySettings
            Get
                Return Global.iConverter.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
