Public Class SysUtils

  Public Shared Function getUserName() As String
    ' Returns the logon name of the user running the process.
    Return System.Environment.UserName
  End Function

End Class
