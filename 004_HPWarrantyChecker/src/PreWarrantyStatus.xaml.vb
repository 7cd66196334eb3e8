Partial Public Class PreWarrantyStatus
End Class
