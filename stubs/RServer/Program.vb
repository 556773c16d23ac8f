' Stand-in for the R server: RServer.exe VRP_RSRV_CH=<n> [VRP_RSRV_CH_OUT_FILE="f"]
'   VRP_STARTUP_SCRIPT="s" VRP_RSRV_CONNECT_READY="c" [VRP_USER_ROOT="u"]
' publishes an IRServ at ipc://RServ<n>/App, starts R, then deletes c.
Imports System.Collections
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports RServCommon

Module Program

  Sub Main(ByVal args() As String)
    Dim opts As New Generic.Dictionary(Of String, String)
    For Each a As String In args
      Dim kv() As String = a.Split(New Char() {"="c}, 2)
      If kv.Length = 2 Then opts(kv(0)) = kv(1)
    Next
    Dim ch As Integer = Integer.Parse(opts("VRP_RSRV_CH"))

    ' -1: pick a free channel, starting from this process's id
    Dim channel As IpcChannel = Nothing
    If ch >= 0 Then
      channel = openChannel(ch)
    Else
      ch = Process.GetCurrentProcess().Id
      Do While channel Is Nothing
        Try
          channel = openChannel(ch)
        Catch ex As Exception
          ch += 1
        End Try
      Loop
    End If
    ChannelServices.RegisterChannel(channel, False)

    Dim userRoot As String = Nothing
    opts.TryGetValue("VRP_USER_ROOT", userRoot)
    Dim srv As New RServ(opts("VRP_STARTUP_SCRIPT"), userRoot)
    RemotingServices.Marshal(srv, "App", GetType(IRServ))
    srv.startR()

    If opts.ContainsKey("VRP_RSRV_CH_OUT_FILE") Then
      IO.File.WriteAllText(opts("VRP_RSRV_CH_OUT_FILE"), ch & vbLf)
    End If
    IO.File.Delete(opts("VRP_RSRV_CONNECT_READY"))

    Threading.Thread.Sleep(Threading.Timeout.Infinite)
  End Sub

  Private Function openChannel(ByVal ch As Integer) As IpcChannel
    Dim props As New Hashtable()
    props("portName") = "RServ" & ch
    Dim bsf As New BinaryServerFormatterSinkProvider()
    bsf.TypeFilterLevel = Runtime.Serialization.Formatters.TypeFilterLevel.Full
    Return New IpcChannel(props, New BinaryClientFormatterSinkProvider(), bsf)
  End Function

End Module
