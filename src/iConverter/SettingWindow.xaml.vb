''' <summary>
''' The settings window; its OptionViewModel becomes its DataContext and handles its commands.
''' </summary>
Public Class SettingWindow

    Public Sub New()
        InitializeComponent()
        Dim vm = New ViewModels.OptionViewModel(Me)
    End Sub

End Class
