Public Class Msg
  Public Const INFO As Integer = 0
  Public Const ERR As Integer = 1
  Public Const WARNING As Integer = 2

  ''' <summary>
  ''' showType picks the icon and the default Japanese title. Any value other than ERR or WARNING,
  ''' including unknown ones, is shown as information. SystemModal makes the box modal across
  ''' applications.
  ''' </summary>
  Public Shared Sub Show(ByVal msg As String, Optional ByVal showType As Integer = INFO, Optional ByVal title As String = Nothing)
    Select Case showType
      Case ERR
        If title Is Nothing Then title = "エラー"
        MsgBox(msg, MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal, title)
      Case WARNING
        If title Is Nothing Then title = "警告"
        MsgBox(msg, MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.SystemModal, title)
      Case Else
        If title Is Nothing Then title = "情報"
        MsgBox(msg, MsgBoxStyle.Information Or MsgBoxStyle.SystemModal, title)
    End Select
  End Sub
End Class
