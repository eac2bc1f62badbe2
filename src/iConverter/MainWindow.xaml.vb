Public Partial Class MainWindow

End Class
