' Stand-in for the R server's shared types: the remote interface that RServer publishes at "App".
Public Interface IRServ
  Function isAlive() As Boolean
  Sub kill(ByVal reason As String)
  Sub killAlways(ByVal reason As String)
  ' Queues cmd and returns at once (0 or more); sink is called once when the command ends.
  Function execRCommandAsyncExt(ByVal cmd As String, ByVal sink As CallBackSink) As Integer
  Sub stopAndRestartRProcess()
  Sub sendCtrlC2RTerm()
End Interface
