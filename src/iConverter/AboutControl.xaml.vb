' Exposes the application's assembly version and company name as read-only properties of the about
' control.
Imports System.ComponentModel

''' <summary>
''' AboutControl.xaml 的交互逻辑
''' </summary>
Public Class AboutControl

ReadOnly Property Version As String
    Get
        Return My.Application.Info.Version.ToString
    End Get
End Property

ReadOnly Property CompanyName As String
    Get
        Return My.Application.Info.CompanyName
    End Get
End Property

End Class
