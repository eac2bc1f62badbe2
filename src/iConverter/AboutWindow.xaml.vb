Imports System.Reflection

''' <summary>
''' Interaction logic for AboutWindow.xaml
''' </summary>
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1001")>
Partial Public Class AboutWindow

    ''' <summary>
    ''' This is shared so the resource is parsed once per process and reused by every AboutWindow.
    ''' </summary>
    Private Shared OtherCopyRightDocument As System.Windows.Documents.FlowDocument

#Region "构造函数"

    ''' <summary>Intializes a new instance of the <see cref="AboutWindow"/> class.</summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

    ''' <summary>
    ''' A FlowDocument can belong to only one viewer at a time. Because the document is shared, it
    ''' has to be detached here, on OK or however the window closes, before another AboutWindow
    ''' binds it.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click, MyBase.Closed
        ' Documents must be removed before a FlowDocumentScrollViewer is finalized.
        ' The FlowDocumentScrollViewer implement IDisposable. But currently no solution to reset it's Disposed state. So...
        Me.ViewerCopyright.Document = Nothing
    End Sub

#Region "属性"

    Public ReadOnly Property ApplicationTitle As String
        Get
            ' If the application has a Title specified, use that.  Otherwise, use
            ' the name of the executable file.
            If My.Application.Info.Title <> "" Then
                Return My.Application.Info.Title
            Else
                Return System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
            End If
        End Get
    End Property

    ''' <summary>Gets name of the product.</summary>
    Public ReadOnly Property ProductName As String
        Get
            Return My.Application.Info.ProductName
        End Get
    End Property

    ''' <summary>Gets version of the product.</summary>
    ''' <remarks>
    ''' Version is in same format as a System.Version object.
    ''' </remarks>
    Public ReadOnly Property Version As String
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property

    ''' <summary>Gets copyright informaion of the product.</summary>
    Public ReadOnly Property Copyright As String
        Get
            Return My.Application.Info.Copyright
        End Get
    End Property

    ''' <summary>Gets company name of the product.</summary>
    Public ReadOnly Property CompanyName As String
        Get
            Return My.Application.Info.CompanyName
        End Get
    End Property

    ''' <summary>Gets description of the product.</summary>
    Public ReadOnly Property Description As String
        Get
            Return My.Application.Info.Description
        End Get
    End Property

    Public ReadOnly Property OtherCopyRight As System.Windows.Documents.FlowDocument
        Get
            If OtherCopyRightDocument Is Nothing Then
                ' XamlReader.Parse throws on malformed markup. If the root is not a FlowDocument,
                ' TryCast gives Nothing.
                OtherCopyRightDocument = TryCast(System.Windows.Markup.XamlReader.Parse(My.Resources.OtherCopyRight), System.Windows.Documents.FlowDocument)
                ' This falls back to an empty document so the viewer binding never receives
                ' Nothing.
                OtherCopyRightDocument = If(OtherCopyRightDocument IsNot Nothing, OtherCopyRightDocument, New System.Windows.Documents.FlowDocument)
            End If
            Return OtherCopyRightDocument
        End Get
    End Property

#End Region

    Private Sub hyperlink_RequestNavigate(ByVal sender As System.Object,
                                          ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        ' Links with no URI text are ignored and left unhandled.
        If e.Uri IsNot Nothing AndAlso Not String.IsNullOrEmpty(e.Uri.OriginalString) Then
            Dim uri = e.Uri.AbsoluteUri
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(uri))
            ' Marking the event handled stops it from reaching handlers further up the tree.
            e.Handled = True
        End If
    End Sub

End Class
