' Runs RServConnector against the server the install fixture copies: one connector starts a server
' and gets its channel, a second joins the same R session, and closing stops calls on both. exec
' blocks on the async call's callback for up to 60 seconds.
Imports RServCommon

<Collection("install")>
Public Class RServConnectorTests

  ''' <summary>
  ''' Taking the fixture makes the install root exist before any test here runs.
  ''' </summary>
  Public Sub New(ByVal install As Install)
  End Sub

  Public Shared Function exec(ByVal c As RServConnector, ByVal cmd As String) As RCallResult
    Dim done As New Threading.ManualResetEvent(False)
    Dim ret As RCallResult = Nothing
    Assert.True(c.execRCommandAsyncExt(cmd, New CallBackSink(Sub(r)
                                                               ret = r
                                                               done.Set()
                                                             End Sub)) >= 0)
    Assert.True(done.WaitOne(60000))
    Return ret
  End Function

  <Fact>
  Public Sub StartsJoinsRunsAndCloses()
    Dim c1 As New RServConnector(), c2 As New RServConnector()
    Dim ch As Integer = -1
    Assert.True(c1.connectRServerAlways(ch))
    Try
      Assert.True(ch >= 0)
      Assert.True(c2.connectRServerAlways(ch))
      Assert.True(exec(c1, "x <- 6 * 7").Succeeded)
      Dim r As RCallResult = exec(c2, "cat(x, ""\n"")")
      Assert.True(r.Succeeded)
      Assert.Equal("42 ", r.Output(0))

      r = exec(c2, "stop(""boom"")")
      Assert.False(r.Succeeded)
      Assert.Contains("boom", r.Err(0))
    Finally
      Assert.True(c1.closeRServer(True))
    End Try
    ' After close, a command returns -10 and the joined connector's remote object throws.
    Assert.Equal(-10, c1.execRCommandAsyncExt("1", Nothing))
    Assert.Throws(Of Runtime.Remoting.RemotingException)(Sub() c2.irsrv.isAlive())
    c2.disconnectRServer()
  End Sub

End Class
