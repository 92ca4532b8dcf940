' Exception type with the three usual constructors, each passing its arguments on to Exception.
Namespace Core
  Friend Class OnlineException : Inherits Exception
    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String)
      MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
      MyBase.New(message, innerException)
    End Sub
  End Class
End Namespace
