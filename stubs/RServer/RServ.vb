' Stand-in for the R server: one R session (R_HOME's bin/R reading a pipe) that runs the queued
' commands one at a time and calls each command's sink back.
Imports System.Collections.Concurrent
Imports RServCommon

Public Class RServ
  Inherits MarshalByRefObject
  Implements IRServ

  Private Const ERR_TAG As String = "@@VRPERR@@"
  Private Const END_TAG As String = "@@VRPEND@@"
  ' sent after each command: R's error lines if it raised an error, then the end line
  Private Const END_CMD As String = "{ if (isTRUE(getOption(""vrp.srv.err""))) cat(paste0(""" & ERR_TAG & """, strsplit(geterrmessage(), ""\n"")[[1]]), sep = ""\n""); " & _
                                    "cat(""" & END_TAG & """, !isTRUE(getOption(""vrp.srv.err"")), ""\n"") }"

  Private _startupScript As String
  Private _userRoot As String
  Private _queue As New BlockingCollection(Of Tuple(Of String, CallBackSink))

  Private _procLock As New Object
  Private _proc As Process
  Private _reader As Threading.Thread

  ' the running command
  Private _lock As New Object
  Private _cur As RCallResult
  Private _interrupted As Boolean
  Private _done As Threading.ManualResetEvent

  Public Sub New(ByVal startupScript As String, ByVal userRoot As String)
    _startupScript = startupScript
    _userRoot = userRoot
    Dim worker As New Threading.Thread(AddressOf runQueue)
    worker.IsBackground = True
    worker.Start()
  End Sub

  Public Overrides Function InitializeLifetimeService() As Object
    Return Nothing
  End Function

  ' Starts R and sources the start-up script. The error handler keeps R going after an error, as
  ' a terminal session does, and lets END_CMD tell of it; errors are shown as a terminal shows them.
  Public Sub startR()
    SyncLock _procLock
      Dim rPath As String = IO.Path.Combine(Environment.GetEnvironmentVariable("R_HOME"), "bin", "R")
      Dim psi As New ProcessStartInfo("/bin/sh", String.Format("-c ""exec '{0}' --no-save --no-restore --quiet --no-echo 2>&1""", rPath))
      psi.UseShellExecute = False
      psi.RedirectStandardInput = True
      psi.RedirectStandardOutput = True
      If Not String.IsNullOrEmpty(_userRoot) Then psi.WorkingDirectory = _userRoot
      _proc = Process.Start(psi)
      _proc.StandardInput.AutoFlush = True
      Dim p As Process = _proc
      _reader = New Threading.Thread(Sub() readOutput(p))
      _reader.IsBackground = True
      _reader.Start()

      runCommand("options(error = quote(options(vrp.srv.err = TRUE)), showErrorCalls = FALSE)")
      If IO.File.Exists(_startupScript) Then
        runCommand(String.Format("source(""{0}"")", _startupScript.Replace("\", "/")))
      End If
    End SyncLock
  End Sub

  Private Sub runQueue()
    For Each item As Tuple(Of String, CallBackSink) In _queue.GetConsumingEnumerable()
      Dim r As RCallResult = runCommand(item.Item1)
      Try
        item.Item2.callBack(r)
      Catch ex As Exception
        ' the client has gone
      End Try
    Next
  End Sub

  Private Function runCommand(ByVal cmd As String) As RCallResult
    Dim r As New RCallResult
    Dim done As New Threading.ManualResetEvent(False)
    SyncLock _procLock
      SyncLock _lock
        _cur = r
        _done = done
        _interrupted = False
      End SyncLock
      Try
        _proc.StandardInput.Write("options(vrp.srv.err = FALSE)" & vbLf & cmd.Replace(vbCrLf, vbLf) & vbLf & END_CMD & vbLf)
      Catch ex As Exception
        endCommand(False)
      End Try
    End SyncLock
    done.WaitOne()
    Return r
  End Function

  Private Sub endCommand(ByVal ok As Boolean)
    SyncLock _lock
      If _cur IsNot Nothing Then
        _cur.Succeeded = ok AndAlso Not _interrupted
        _cur = Nothing
        _done.Set()
      End If
    End SyncLock
  End Sub

  Private Sub readOutput(ByVal p As Process)
    Dim line As String = p.StandardOutput.ReadLine()
    Do While line IsNot Nothing
      ' output that did not end its line comes before the tag
      Dim idx As Integer = line.IndexOf("@@VRP")
      Dim tag As String = If(idx < 0, "", line.Substring(idx))
      SyncLock _lock
        If _cur IsNot Nothing Then
          If idx <> 0 Then _cur.Output.Add(If(idx < 0, line, line.Substring(0, idx)))
          If tag.StartsWith(ERR_TAG) Then _cur.Err.Add(tag.Substring(ERR_TAG.Length))
        End If
      End SyncLock
      If tag.StartsWith(END_TAG) Then endCommand(tag.Contains("TRUE"))
      line = p.StandardOutput.ReadLine()
    Loop
    ' R ended: the running command fails
    endCommand(False)
  End Sub

  Public Function isAlive() As Boolean Implements IRServ.isAlive
    Return True
  End Function

  ' Ends the server when no command runs.
  Public Sub kill(ByVal reason As String) Implements IRServ.kill
    If _cur Is Nothing AndAlso _queue.Count = 0 Then killAlways(reason)
  End Sub

  Public Sub killAlways(ByVal reason As String) Implements IRServ.killAlways
    Try
      _proc.Kill()
    Catch ex As Exception
    End Try
    Environment.Exit(0)
  End Sub

  Public Function execRCommandAsyncExt(ByVal cmd As String, ByVal sink As CallBackSink) As Integer Implements IRServ.execRCommandAsyncExt
    _queue.Add(Tuple.Create(cmd, sink))
    Return _queue.Count
  End Function

  ' Ends R and starts a fresh one; a command running then fails.
  Public Sub stopAndRestartRProcess() Implements IRServ.stopAndRestartRProcess
    SyncLock _procLock
      _proc.Kill()
      _proc.WaitForExit()
      _reader.Join()
      startR()
    End SyncLock
  End Sub

  ' SIGINT to R interrupts the running command, which then fails.
  Public Sub sendCtrlC2RTerm() Implements IRServ.sendCtrlC2RTerm
    SyncLock _lock
      If _cur Is Nothing Then Return
      _interrupted = True
    End SyncLock
    Process.Start("kill", "-INT " & _proc.Id).WaitForExit()
  End Sub

End Class
