Class MainWindow
End Class
