' Starts, locates and connects to a separate RServer process over .NET Remoting IPC, and forwards
' R commands to it. connectRServerAlways is the entry point: it either connects to a known channel
' number or launches RServer.exe, then waits for a temporary check file to vanish as the ready
' signal and connects through connectRSserver. When RServer chooses its own channel, it writes
' that number to a temp file, which is read back with waitAndReadTextAndDeleteFile. The instance
' fields hold the registered channel, the remote proxy and the connected flag, which
' disconnectRServer and closeRServer reset together.
Imports RServCommon
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters


Public Class RServConnector
    ''' <summary>
    ''' Client channel registered with ChannelServices; it is created at most once while non-Nothing
    ''' and must be unregistered before a fresh one can take its place.
    ''' </summary>
    Private _channelObj As Channels.Ipc.IpcChannel = Nothing
    ''' <summary>
    ''' Remote proxy cached by connectRSserver; while it is set, connectRSserver returns it without
    ''' contacting the server.
    ''' </summary>
    Private _irsrv As IRServ = Nothing
    ''' <summary>
    ''' Set only at the end of a successful connectRServerAlways; a later failed reconnect uses it
    ''' to tell a crashed server apart from one never started.
    ''' </summary>
    Private _bConnectedToRServ As Boolean = False
    ''' <summary>
    ''' Per-instance counter appended to check-file names so two files made within the same clock
    ''' tick still get distinct paths.
    ''' </summary>
    Private _tempFileCount As Integer

    ''' <summary>
    ''' Calls rsrv.init once per connector, before any method logs through rsrv.printLn or
    ''' rsrv.errLn.
    ''' </summary>
    Public Sub New()
        rsrv.init()
    End Sub

    Public ReadOnly Property irsrv() As IRServ
        Get
            Return _irsrv
        End Get
    End Property

    ''' <summary>
    ''' Declared without a type, so callers receive the flag boxed as Object.
    ''' </summary>
    Public ReadOnly Property bConnectedToServ()
        Get
            Return _bConnectedToRServ
        End Get
    End Property

    '******************************************************************
    '[RServ] RServerへの接続
    '******************************************************************
    Public Function connectRSserver(ByVal RSrvCh As Integer) As IRServ
        'すでにコネクションを張っていればOK
        If _irsrv IsNot Nothing Then
            Return _irsrv
        End If

        'クライアント側のIPC設定
        'コールバックの受信には既定(Low)の型フィルタで足ります
        Dim IpcAddress As String = String.Format("ipc://RServ{0}/App", RSrvCh)
        ' A fresh GUID in the port and channel names lets several connectors in one process each
        ' register their own IPC channel without a name clash.
        Dim pid As Guid = Guid.NewGuid()
        Dim portName As String = String.Format("RClient_{0}", pid.ToString)
        Dim prvProperty As New Dictionary(Of String, String)
        prvProperty.Add("portName", portName)
        'チャネル名もポートごとに分ける(1プロセスで複数のコネクタが登録できるように)
        prvProperty.Add("name", portName)

        'クライアントチャネル作成
        'コールバックのためにサーバーチャネルも登録する
        Dim bsf As New BinaryServerFormatterSinkProvider()
        ' The server sink lets RServer call back into this process, for example through the
        ' CallBackSink passed to execRCommandAsyncExt.
        bsf.TypeFilterLevel = Runtime.Serialization.Formatters.TypeFilterLevel.Low
        Try
            If _channelObj Is Nothing Then
                _channelObj = New IpcChannel(prvProperty, Nothing, bsf)
                ' Passes True for secure registration whenever the channel implements
                ' ISecurableChannel, which IpcChannel does.
                ChannelServices.RegisterChannel(_channelObj, TypeOf _channelObj Is ISecurableChannel)
            End If
        Catch e As System.Exception
            Dim msg = String.Format("[RServConnector.connectRServer] IpcChannelが開けません(portName={0})", portName) & vbNewLine
            msg &= e.ToString()
            rsrv.errLn(msg)
            ' Unregisters only when the failed channel is actually in the registered list, because
            ' UnregisterChannel on an unregistered channel would throw inside this handler.
            If Array.IndexOf(ChannelServices.RegisteredChannels, _channelObj) >= 0 Then ChannelServices.UnregisterChannel(_channelObj)
            _channelObj = Nothing
            _irsrv = Nothing
            Return Nothing
        End Try

        'リモートオブジェクトへの参照を返す
        Dim irsrv As IRServ = TryCast(Activator.GetObject(GetType(IRServ), IpcAddress), IRServ)
        Try
            irsrv.isAlive()
        Catch e As System.Exception
            ' Drops the channel on failure so the next call builds a new channel with a new port
            ' name.
            ChannelServices.UnregisterChannel(_channelObj)
            _channelObj = Nothing
            _irsrv = Nothing
            Return Nothing
        End Try
        _irsrv = irsrv
        Return irsrv

    End Function

    '******************************************************************
    '[RServ] RServの場所を調べて，RServerが存在しているなら，起動して
    '        RServに接続する
    '******************************************************************
    Public Function connectRServerAlways(ByRef RSrvCh As Integer, _
                                         Optional userRoot As String = "") As Boolean
        rsrv.printLn(String.Format("[RServConnector.connectRServerAlways] RSrvCh={0}", RSrvCh))

        'R_HOMEをチェック
        If Not FileUtils.checkIsRProperlyInstalled(True) Then
            Return False
        End If

        ' Both paths come from registry-derived directories; RlibPath is passed to RServer as its
        ' startup script.
        Dim RServer As String = getRServerPath()
        Dim RlibPath As String = getVRPlibPath()

        'チャネルが指定された
        If RSrvCh >= 0 Then
            _irsrv = connectRSserver(RSrvCh)

            '接続できなかった
            If _irsrv Is Nothing Then
                ' A channel that worked before but now fails is reported as a crashed server, and
                ' no new RServer is started for it.
                If _bConnectedToRServ Then

                    'RServerが落ちた
                    rsrv.errLn("[RServConnector.connectRServerAlways] RServerが落ちています")
                    Return False

                End If

                'RServを起動して，1分間起動を待つ
                Dim checkFile As String = makeRServCheckFile()

                Try
                    ' Example: for channel 3 the arguments begin with VRP_RSRV_CH=3, followed by
                    ' the quoted script path and the check-file path that RServer removes when
                    ' ready.
                    Dim appArg As String = String.Format("VRP_RSRV_CH={0} VRP_STARTUP_SCRIPT=""{1}"" VRP_RSRV_CONNECT_READY=""{2}""", RSrvCh, RlibPath, checkFile)
                    If Not String.IsNullOrEmpty(userRoot) Then
                        ' Embedded double quotes are stripped so the user root cannot close the
                        ' quoted argument early.
                        appArg &= String.Format(" VRP_USER_ROOT=""{0}""", userRoot.Replace("""", ""))
                    End If

                    'RServer.exeを起動
                    rsrv.printLn(String.Format("[RServConnector.connectRServerAlways] RServerを起動します. appPath=({0}), appArg=({1})", RServer, appArg))
                    ' Only the Process handle is disposed; the started RServer keeps running.
                    Process.Start(RServer, appArg).Dispose()

                    'RServerの起動が確認されるまで待つ
                    If Not checkReadyToConnect(checkFile) Then
                        Dim msg As String = "タイムアウトしました．RServerに接続できません"
                        rsrv.errLn(String.Format("[RServConnector.connectRServerAlways] {0}", msg))
                        Return False
                    End If

                Finally

                    ' Runs on both success and timeout so no check file is left in the temp
                    ' folder.
                    If System.IO.File.Exists(checkFile) Then
                        Try
                            System.IO.File.Delete(checkFile)
                            rsrv.printLn(String.Format("{0} ... deleted.", checkFile))
                        Catch e As System.Exception
                            '何もしない
                        End Try
                    End If

                End Try

                '再度接続を試みる
                _irsrv = connectRSserver(RSrvCh)

                If _irsrv Is Nothing Then
                    rsrv.errLn("[RServConnector.connectRServerAlways] RServer.exeに接続できません")
                    Return False
                End If
            End If
        Else
            'チャネルが指定されていない == サーバを起動する場合には，
            'この部分を通る
            'サーバ起動時にチャネルを取得し，RServerオブジェクトに記録しておく
            Dim chFile As String = System.IO.Path.GetTempFileName()
            ' If this returns Nothing, checkReadyToConnect treats it as already ready and skips
            ' the wait.
            Dim checkFile As String = makeRServCheckFile()

            Try
                ' VRP_RSRV_CH=-1 asks RServer to pick a channel itself and write its number into
                ' chFile.
                Dim appArg As String = String.Format("VRP_RSRV_CH=-1 VRP_RSRV_CH_OUT_FILE=""{0}"" VRP_STARTUP_SCRIPT=""{1}"" VRP_RSRV_CONNECT_READY=""{2}""", chFile, RlibPath, checkFile)
                If Not String.IsNullOrEmpty(userRoot) Then
                    appArg &= String.Format(" VRP_USER_ROOT=""{0}""", userRoot.Replace("""", ""))
                End If

                'RServer.exeを起動
                rsrv.printLn(String.Format("[RServConnector.connectRServerAlways] RServerを起動します. appPath=({0}), appArg=({1})", RServer, appArg))
                Process.Start(RServer, appArg).Dispose()

                'RServerの起動が確認されるまで待つ
                If Not checkReadyToConnect(checkFile) Then
                    Dim msg As String = "タイムアウトしました．RServerに接続できません"
                    rsrv.errLn(String.Format("[RServConnector.connectRServerAlways] {0}", msg))
                    Return False
                End If

            Finally

                If System.IO.File.Exists(checkFile) Then
                    Try
                        System.IO.File.Delete(checkFile)
                        rsrv.printLn(String.Format("{0} ... deleted.", checkFile))
                    Catch e As System.Exception
                        '何もしない
                    End Try
                End If

            End Try

            'RServerが吐き出したチャネル情報を読み込み，接続に利用する
            'ファイルがない場合でも，RServerは起動完了している
            'チャネル設定ファイルを読み込む
            Dim RSrvCh_s As String = ""
            ' Read only after the ready wait, so chFile should already hold RServer's channel
            ' number; a nonzero result means the file could not be opened within about ten
            ' attempts.
            If waitAndReadTextAndDeleteFile(chFile, RSrvCh_s) <> 0 Then
                Return False
            End If

            'チャネル情報をパース
            Dim newRSrvCh As Integer
            Try
                ' A blank or non-numeric first line makes Parse throw, and the method then returns
                ' False without connecting.
                newRSrvCh = Integer.Parse(RSrvCh_s)
            Catch e As System.Exception
                Return False
            End Try

            '再度接続を試みる
            _irsrv = connectRSserver(newRSrvCh)
            ' On success the parsed channel is copied back through the ByRef RSrvCh, so the caller
            ' can reconnect to the same server later.
            If _irsrv Is Nothing Then
                rsrv.errLn("[RServConnector.connectRServerAlways] RServer.exeに接続できません")
                Return False
            End If

            '受け取ったチャネル情報を返す
            RSrvCh = newRSrvCh 'パースしたRSrvChをコピー
        End If

        rsrv.printLn(String.Format("[RServConnector.connectRServerAlways] RServ{0}に接続中", RSrvCh))

        ' Reached on both paths only after connectRSserver has returned a live proxy.
        _bConnectedToRServ = True
        Return _bConnectedToRServ
    End Function

    Public Function getRServerPath() As String
        Dim pdir As String = RegInfo.getVAPDataViewerDir()

        Return System.IO.Path.Combine(pdir, "RServer.exe")
    End Function

    Public Function getVRPlibPath() As String
        Dim libpath As String = VRPCore.RegInfo.getVRPLibDir()

        Return System.IO.Path.Combine(libpath, "VRPlib.R")
    End Function

    '**********************************************************
    'パス（テンポラリファイル）ができるまで待ち，それを読み込み
    'その後，削除する
    '
    '戻り値：正常ならば0が返る
    '**********************************************************
    Public Function waitAndReadTextAndDeleteFile(ByVal path As String, ByRef line As String) As Integer
        ' Ten open attempts with a one-second sleep after each failure give the file about ten
        ' seconds to appear.
        Dim fileCount As Integer = 10
        Dim sr As System.IO.StreamReader = Nothing

        Try
            For i As Integer = 0 To fileCount - 1
                '10秒待つ
                Try
                    ' A New StreamReader is never Nothing, so the loop stops at the first open
                    ' that does not throw.
                    sr = New System.IO.StreamReader(path)
                    If sr IsNot Nothing Then
                        Exit For
                    End If
                Catch
                    Threading.Thread.Sleep(1000)
                End Try
            Next
            If sr IsNot Nothing Then
                ' Only the first line is returned; any further lines are ignored.
                line = sr.ReadLine()
                sr.Close()
                Return 0
            End If
            Return 1  'エラー

        Finally

            ' The file is deleted whether or not it was read, so every chFile is consumed exactly
            ' once.
            If System.IO.File.Exists(path) Then
                Try
                    System.IO.File.Delete(path)
                    rsrv.printLn(String.Format("[RServConnector.waitAndReadTextAndDeleteFile] {0} ... deleted.", path))
                Catch e As System.Exception
                    '何もしない
                End Try
            End If

        End Try
    End Function

    '******************************************************************
    'ロックをかけることを確認するためのファイルを作成する
    '******************************************************************
    Public Function makeRServCheckFile() As String
        ' Example: at tick value T with counter 2 the file is named VRP_srvck_T_2 in the user's
        ' temp folder.
        Dim checkFilePath As String = _
            System.IO.Path.Combine(System.IO.Path.GetTempPath(), _
                                   String.Format("VRP_srvck_{0}_{1}", System.DateTime.Now.Ticks.ToString(), _tempFileCount))
        _tempFileCount += 1

        Dim sw As System.IO.StreamWriter = Nothing
        Try
            sw = New System.IO.StreamWriter(checkFilePath, False)
            ' Content is irrelevant; only the file's existence is used as the not-ready signal.
            sw.WriteLine(0)
        Catch e As System.Exception
            Return Nothing
        Finally
            If sw IsNot Nothing Then
                sw.Close()
            End If
        End Try

        Return checkFilePath
    End Function

    '******************************************************************
    'RServが起動され，master.R, VRPlib.Rを読み込まれ，操作が可能に
    'なるまで待つ．
    'タイムアウト時間に達しても，操作可能にならない場合には，FALSEが
    '返される．
    '******************************************************************
    Public Function checkReadyToConnect(ByVal checkFile As String) As Boolean
        ' An empty path, such as Nothing from a failed makeRServCheckFile, is treated as ready
        ' immediately.
        If String.IsNullOrEmpty(checkFile) Then
            Return True
        End If

        Dim TIMEOUT As Integer = 60

        ' 600 polls of 100 ms give the 60-second limit; the logged seconds are CInt((100 + (i + 1)
        ' * 100) / 1000), so at i = 9 it shows CInt(1.1) = 1.
        For i As Integer = 0 To (TIMEOUT * 10) - 1

            'チェックを試みる
            If Not System.IO.File.Exists(checkFile) Then
                Return True
            End If

            '一応100[ms]は待つ
            System.Threading.Thread.Sleep(100)

            'メッセージ
            rsrv.printLn(String.Format("[{0}/{1}] waiting for ready to connect ... ({2} sec passed)", _
                                       i + 1, TIMEOUT * 10, CInt((100 + (i + 1) * 100) / 1000)))
        Next

        'メッセージ
        rsrv.printLn(String.Format("[RServConnector.checkReadyToConnect] タイムアウトしました．{0}秒待ちましたが、RServerが接続可能になりませんでした", TIMEOUT))

        '必要ならば，テンポラリファイルを削除する
        If System.IO.File.Exists(checkFile) Then
            ' Removes the file left after a timeout so the temp folder does not fill with stale
            ' check files.
            Try
                System.IO.File.Delete(checkFile)
            Catch e As System.Exception
            End Try
        End If

        Return False
    End Function

    '******************************************************************
    '[RServ] RServerとの接続を解除する
    '******************************************************************
    Public Sub disconnectRServer()
        ' Safe to call repeatedly; with no channel it leaves all state untouched.
        If _channelObj IsNot Nothing Then
            ChannelServices.UnregisterChannel(_channelObj)
            _channelObj = Nothing
            _irsrv = Nothing
            _bConnectedToRServ = False
        End If
    End Sub

    '******************************************************************
    '[RServ] RServerを終了させる
    '******************************************************************
    Public Function closeRServer(ByVal bKillAlways As Boolean) As Boolean
        ' Returns True only when the follow-up isAlive fails, taken as proof that RServer has
        ' exited; if RServer still answers, the connection is kept and False is returned.
        If _irsrv IsNot Nothing Then
            Try
                If bKillAlways Then
                    _irsrv.killAlways("")
                Else
                    _irsrv.kill("")
                End If
                ' Probes the server after the kill request; a still-running server answers and
                ' skips the cleanup.
                _irsrv.isAlive()
            Catch e As System.Exception
                ChannelServices.UnregisterChannel(_channelObj)
                _channelObj = Nothing
                _irsrv = Nothing
                _bConnectedToRServ = False
                ' Logged through VRPLog.file rather than rsrv, unlike the other messages here.
                VRPLog.file.printLn(String.Format("[closeRServer] RServerを終了させました (bKillAlways={0})", bKillAlways))
                Return True
            End Try
        End If

        Return False
    End Function

    '******************************************************************
    '[RServ] RServerを用いてRのコマンドを非同期実行する
    '
    'cmd: 実行するRコマンド
    'cbSink: コールバック関数
    '
    '戻り値: 接続していなければ -10, 実行エラーの場合は -99 が返される.
    '        それ以外はRServerからの戻り値が返される.
    '******************************************************************
    Public Function execRCommandAsyncExt(ByVal cmd As String, ByVal cbSink As CallBackSink) As Integer
        ' Does not reconnect; callers must have connected through connectRServerAlways first.
        If _irsrv Is Nothing Then
            Return -10
        End If
        Dim ret As Integer = 0
        Try
            ' A remoting failure here returns -99 but leaves _irsrv and the connected flag as they
            ' were, so later calls still reach the same proxy.
            ret = _irsrv.execRCommandAsyncExt(cmd, cbSink)
        Catch e As System.Exception
            Dim msg = "[RServConnector.execRCommandAsyncExt] 実行エラー" & vbNewLine
            msg &= String.Format("cmd=({0})", cmd) & vbNewLine
            msg &= e.ToString()
            rsrv.errLn(msg)
            Return -99
        End Try

        Return ret
    End Function
End Class
