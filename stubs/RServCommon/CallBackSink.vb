' Stand-in for the R server's shared types: the client-side object that the server calls back.
Public Class CallBackSink
  Inherits MarshalByRefObject

  Private _handler As Action(Of RCallResult)

  Public Sub New(ByVal handler As Action(Of RCallResult))
    _handler = handler
  End Sub

  ' Called by the server once, when the command ends.
  Public Sub callBack(ByVal result As RCallResult)
    _handler(result)
  End Sub

  Public Overrides Function InitializeLifetimeService() As Object
    Return Nothing
  End Function
End Class
