Imports System.Windows
Imports System.Windows.Threading

''' <summary>
''' The Handles clauses bind these methods to events of the class declared in Application.xaml.
''' Leaving e.Handled unset lets an unhandled dispatcher exception still end the application.
''' </summary>
Public Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException

    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit

    End Sub

    Private Sub Application_LoadCompleted(sender As Object, e As System.Windows.Navigation.NavigationEventArgs) Handles Me.LoadCompleted

    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup


    End Sub

End Class
