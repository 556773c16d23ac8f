''' <summary>
''' Checks message box titles: ERR and WARNING give "エラー" and "警告", the unknown type 99 gives "情報",
''' and a passed title replaces the default. Boxes raised by IconVars and by a failed RServConnector
''' connect are checked too, with R_HOME pointed at the temp folder during the calls.
''' </summary>
Public Class MessageTests

  <Fact>
  Public Sub MessageBoxesPickTheirTitles()
    Dim shown As New List(Of String)
    Dim vars As New IconVars()
    vars.setDefaultVaules()
    Dim rHome As String = Environment.GetEnvironmentVariable("R_HOME")
    Environment.SetEnvironmentVariable("R_HOME", Path.GetTempPath())
    Try
      Flow.answerDialogs("", shown, Sub()
                                      Msg.Show("e", Msg.ERR)
                                      Msg.Show("w", Msg.WARNING)
                                      Msg.Show("i", 99)
                                      Msg.Show("t", Msg.INFO, "題")
                                      vars.i.checkRDataExists()
                                      vars.show("vars")
                                      Assert.False(New RServConnector().connectRServerAlways(-1))
                                    End Sub)
    Finally
      Environment.SetEnvironmentVariable("R_HOME", rHome)
    End Try
    Assert.Equal({"エラー", "警告", "情報", "題", "VRPCore", "vars", "エラー"}, shown)
  End Sub

End Class
