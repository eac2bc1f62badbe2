Namespace My
    ''' <summary>
    ''' The project's My extension for the WPF model (MyType Custom): My.Application is the running
    ''' WPF Application, My.Computer and My.Log come from Visual Basic's run-time library.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        Private ReadOnly _computer As New Global.System.Lazy(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private ReadOnly _log As New Global.System.Lazy(Of Global.Microsoft.VisualBasic.Logging.Log)

        Friend ReadOnly Property Application As Global.iConverter.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.iConverter.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return _computer.Value
            End Get
        End Property

        Friend ReadOnly Property Log As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return _log.Value
            End Get
        End Property
    End Module
End Namespace

Partial Class Application
    Private _info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo

    ''' <summary>
    ''' Title, product, version, copyright, company, description and folder of this program.
    ''' </summary>
    ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            If _info Is Nothing Then _info = New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(Application).Assembly)
            Return _info
        End Get
    End Property
End Class
