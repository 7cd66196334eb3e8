''' <summary>
''' Declares an empty class with no members of its own here.
''' </summary>
Public Class dummy
End Class
