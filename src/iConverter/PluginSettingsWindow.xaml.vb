' Declares a class with no members, so it adds no behavior of its own.
Imports System.Windows

Public Class PluginSettingsWindow
End Class
