''' <summary>
''' Declares the DataAccess class, which has no members, fields or methods.
''' </summary>
Public Class DataAccess
End Class
