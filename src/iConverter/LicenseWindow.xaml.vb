Imports System.Windows
Imports System.Windows.Documents

Public Class LicenseWindow

    ''' <summary>
    ''' Shared, so the licence resource is parsed once per process and reused by every window.
    ''' </summary>
    Private Shared LicenseDocument As FlowDocument

    Private Sub btnPrint_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnPrint.Click
        reader.Print()
    End Sub

    Private Sub LicenseWindow_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        If LicenseDocument Is Nothing Then
            Dim doc = TryCast(System.Windows.Markup.XamlReader.Parse(My.Resources.License), FlowDocument)
            ' If the resource's root is not a FlowDocument, an empty document is shown instead.
            LicenseDocument = If(doc Is Nothing, New FlowDocument(), doc)
        End If
        Me.reader.Document = LicenseDocument
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click, MyBase.Closed
        ' A FlowDocument can have only one host. Detaching it on OK, or however the window closes,
        ' lets the next window show the shared document.
        reader.Document = Nothing
    End Sub
End Class
