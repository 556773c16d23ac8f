' Stand-in for the R server's shared types: what one R command gave.
<Serializable()> _
Public Class RCallResult
  Public Succeeded As Boolean
  ' R's error lines
  Public Err As New List(Of String)
  ' the command's output lines
  Public Output As New List(Of String)
End Class
