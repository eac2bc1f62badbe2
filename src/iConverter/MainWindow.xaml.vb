' Ribbon main window whose constructor builds its XAML content and then creates an
' iConverterViewModel, passing it this window.
Imports Fluent

Public Partial Class MainWindow
    Inherits Fluent.RibbonWindow

    Public Sub New()
        MyBase.New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Dim vm = New ViewModels.iConverterViewModel(Me)
    End Sub

    Private Sub MainWindow_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        
    End Sub
End Class
