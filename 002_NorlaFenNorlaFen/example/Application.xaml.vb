Class Application
End Class
