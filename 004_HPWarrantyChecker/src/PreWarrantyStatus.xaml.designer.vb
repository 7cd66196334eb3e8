Option Strict On
Option Explicit On

Imports System

Partial Public Class PreWarrantyStatus
    Inherits System.Windows.Window
    
End Class
