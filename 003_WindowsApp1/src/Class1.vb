''' <summary>
''' Declares two empty public classes with no members, fields or behavior.
''' </summary>
Public Class setUserID
End Class
Public Class getTransactionResult
End Class
