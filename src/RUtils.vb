' Builds the R lines that wrap an icon's script and runs them on the flow's R server through
' RServConnector. loadInVarInfos reads the vdt file the host names for each input to get the
' parent's RID, output name and server channel, and it emits one assignment per bound input.
' writeVdtForOutVars writes the same kind of file for each output, so that child icons can do the
' same. runScript waits for the server's callback, while runScriptAsync returns at once and leaves
' AsyncStatus and AsyncResult to be polled. The query helpers wrap an R expression in
' writeLines(as.character(...)) and parse the printed lines.
Imports RServCommon

''' <summary>
''' Joins an icon to its host object and to the R server of its flow. Each icon's result lives in
''' the server's session as vrp&lt;RID&gt;; the inputs name their parents' results through the
''' VRP parameter tables (vdt) that the host hands over, and so the whole flow shares one server.
''' </summary>
Public Class RUtils
    Private Const NL As String = vbCrLf

    ''' <summary>
    ''' Declared as Object, so every host call is late-bound and resolved at run time; a host that
    ''' lacks a called method fails only when that call is reached.
    ''' </summary>
    Private _vmsObj As Object
    Private _rsc As New RServConnector()
    ' R サーバのチャネル(未定なら -1)
    Private _RSrvCh As Integer = -1

    ''' <summary>
    ''' Both are written by the server's callback thread in runScriptAsync; AsyncResult means
    ''' something only once the status is 2.
    ''' </summary>
    Private _asyncStatus As Integer = 0
    Private _asyncResult As RCallResult = Nothing

    Public Sub New(ByVal vmsObj As Object)
        _vmsObj = vmsObj
    End Sub

    Public ReadOnly Property irsrv() As IRServ
        Get
            Return _rsc.irsrv
        End Get
    End Property

    '' 0: 未実行, 1: 実行中, 2: 終了
    Public ReadOnly Property AsyncStatus() As Integer
        Get
            Return _asyncStatus
        End Get
    End Property

    Public ReadOnly Property AsyncResult() As RCallResult
        Get
            Return _asyncResult
        End Get
    End Property

    Public Function getIfoPath() As String
        ' Backslashes become forward slashes, so C:\w\a.ifo gives C:/w/a.ifo.
        Return _vmsObj.getMyInfoFile().ToString().Replace("\", "/")
    End Function

    Public Sub printMsgToVMS(ByVal msg As String)
        _vmsObj.printMsgToVMS(msg)
    End Sub

    Public Sub writeScriptForDebug(ByVal scr As String)
        VRPLog.file.debugLn(scr)
    End Sub

    '' 入力変数の親情報を、ホストから渡された vdt ファイルから読み、入力を結ぶ行を返す
    Private Function loadInVarInfos(ByVal vars As IconVars) As String
        vars.RID = CInt(_vmsObj.getMyIconKey())
        Dim ic As Short
        Dim inputFiles() As String = Nothing
        _vmsObj.getMyInputFiles(ic, inputFiles)

        Dim scr As String = ""
        ' Only the first Math.Min(host count, declared count) inputs are bound. An input whose vdt
        ' is missing, unreadable or lacks RID or OutVarName keeps its previous parent fields and
        ' gets no assignment line.
        For i As Integer = 0 To Math.Min(ic, vars.i.count) - 1
            Dim vdt As New VDTFile
            Dim rid As Integer, outVarName As String = ""
            If vdt.readVdt(inputFiles(i), True) AndAlso vdt.getRID(rid) AndAlso vdt.getOutVarName(outVarName) Then
                Dim v As VarInfo = vars.i.var(i)
                v.vdtPath = inputFiles(i)
                v.parentRID = rid
                v.parentOutVarName = outVarName
                ' Each readable parent vdt is handed _RSrvCh, so with several parents the value
                ' from the last one read is the one connectRServer uses.
                vdt.getRSrvCh(_RSrvCh)
                scr &= String.Format("{0} <- {1}", v.name, v.parentRObjOutVarName) & NL
            End If
        Next
        Return scr
    End Function

    Public Function genInVarWrapScript(ByVal vars As IconVars) As String
        Return loadInVarInfos(vars)
    End Function

    Public Function genOutVarWrapScript(ByVal vars As IconVars) As String
        ' local({ ... }) の中なので大域代入する
        Dim scr As String = String.Format("{0} <<- list()", vars.RObjName) & NL
        For i As Integer = 0 To vars.o.count - 1
            scr &= String.Format("{0} <<- {1}", vars.RObjOutVarName(i), vars.o.var(i).name) & NL
        Next
        Return scr
    End Function

    Private Function connectRServer() As Boolean
        Dim userRoot As String = _vmsObj.systemUserRoot().ToString()
        ' Uses whatever _RSrvCh holds now, so loadInVarInfos (through genInVarWrapScript or the
        ' query helpers) must run first for a parent's recorded channel to count.
        Return _rsc.connectRServerAlways(_RSrvCh, userRoot)
    End Function

    '' 同期実行
    Public Function runScript(ByVal scr As String, ByVal rObjName As String, ByVal bSilent As Boolean) As RCallResult
        If Not connectRServer() Then Return Nothing

        Dim ret As RCallResult = Nothing
        Dim done As New Threading.ManualResetEvent(False)
        Dim sink As New CallBackSink(Sub(r)
                                         ret = r
                                         done.Set()
                                     End Sub)
        ' A negative code means the command was never queued and the sink will not be called, so
        ' returning here avoids waiting forever on done.
        If _rsc.execRCommandAsyncExt(scr, sink) < 0 Then Return Nothing
        done.WaitOne()

        ' Silent callers, such as the query helpers below, get the result with no message sent to
        ' the host.
        If Not bSilent AndAlso ret IsNot Nothing Then
            If ret.Succeeded Then
                If String.IsNullOrEmpty(rObjName) Then
                    printMsgToVMS("成功. ")
                Else
                    printMsgToVMS(String.Format("成功. (result={0})", rObjName))
                End If
            Else
                printMsgToVMS("*** ERROR ***")
                VRPLog.file.errLn("*** ERROR ***")
                For Each s As String In ret.Err
                    printMsgToVMS(s)
                    VRPLog.file.errLn(s)
                Next
            End If
        End If
        Return ret
    End Function

    '' 非同期実行: 1 (実行中) か、RServConnector の負のエラーコードを返す
    Public Function runScriptAsync(ByVal scr As String, ByVal rObjName As String) As Integer
        ' 接続できなければ irsrv が Nothing のままで、execRCommandAsyncExt が -10 を返す
        connectRServer()
        _asyncResult = Nothing
        ' Status goes to 1 before queueing because the callback may run on another thread before
        ' execRCommandAsyncExt returns; setting it afterwards could overwrite the 2 it wrote.
        _asyncStatus = 1
        Dim ret As Integer = _rsc.execRCommandAsyncExt(scr, New CallBackSink(Sub(r)
                                                                                 _asyncResult = r
                                                                                 _asyncStatus = 2
                                                                             End Sub))
        If ret < 0 Then
            _asyncStatus = 0
            Return ret
        End If
        Return 1
    End Function

    '' writeLines(as.character(cmd)) の出力行。失敗したら Nothing
    Public Function execRCommandAndGetStringVector(ByVal cmd As String) As String()
        ' Each element of the R value prints as one line: for cmd 1:3 the result is 1, 2, 3. An
        ' element that holds a newline prints as several lines.
        Dim ret As RCallResult = runScript(String.Format("writeLines(as.character({0}))", cmd), "", True)
        If ret Is Nothing OrElse Not ret.Succeeded Then Return Nothing
        Return ret.Output.ToArray()
    End Function

    Public Sub printTracebackToVMS(ByVal bLog As Boolean)
        ' .traceback() may give a call as several deparsed lines; pasting them with a space keeps
        ' one printed line per call.
        Dim lines() As String = execRCommandAndGetStringVector("sapply(.traceback(), paste, collapse = "" "")")
        If lines Is Nothing Then Return
        For Each s As String In lines
            printMsgToVMS(s)
            If bLog Then VRPLog.file.errLn(s)
        Next
    End Sub

    '' 出力変数ごとに VRP パラメータテーブル(vdt)を書く
    Public Function writeVdtForOutVars(ByVal vars As IconVars) As Boolean
        Dim workDir As String = IO.Path.GetDirectoryName(getIfoPath())
        Dim key As Short = CShort(_vmsObj.getMyIconKey())
        For i As Integer = 0 To vars.o.count - 1
            Dim v As VarInfo = vars.o.var(i)
            v.GenFilePathFromOutVarName(workDir, key)

            Dim vdt As New VDTFile
            vdt.setColTypes(New Integer() {VDTFile.TYPE_STR, VDTFile.TYPE_STR})
            vdt.colNames = New String() {"vrpparameter", "vrpvalue"}
            ' A child icon's loadInVarInfos reads these rows back through getRID, getOutVarName
            ' and getRSrvCh, which binds this output and passes on the channel.
            Dim params(,) As String = {{"RSrvCh", _RSrvCh.ToString()}, {"REnvID", vars.REnvID.ToString()}, _
                                       {"RID", vars.RID.ToString()}, {"OutVarName", v.name}}
            For j As Integer = 0 To params.GetLength(0) - 1
                Dim row As VdtRow = vdt.addNewRow()
                row.setStr(0, params(j, 0))
                row.setStr(1, params(j, 1))
            Next
            ' Stops at the first failed write; files already written for earlier outputs stay.
            If Not vdt.writeVdt(v.vdtPath) Then Return False
        Next
        Return True
    End Function

    Public Function getMyParentIconNames(ByRef ic As Short, ByRef parentNames() As String) As Boolean
        Try
            _vmsObj.getMyParentIconNames(ic, parentNames)
        Catch ex As Exception
            VRPLog.file.errLn(String.Format("vmsObj.getMyParentIconNames() failed. ({0})", ex.Message))
            Return False
        End Try
        Return True
    End Function

    '' 入力 idx のデータフレームの行数、列数、列名、列の型(VDTFile.TYPE_*)
    Public Function getRDfInfo(ByVal vars As IconVars, ByVal idx As Integer, ByRef nrow As Integer, ByRef ncol As Integer, _
                               ByRef colNames() As String, ByRef colTypes() As Integer, ByVal bLoadInVarInfos As Boolean) As Boolean
        If bLoadInVarInfos Then loadInVarInfos(vars)
        Dim v As VarInfo = vars.i.var(idx)
        If v Is Nothing Then Return False

        ' The doubled braces are String.Format escapes for R's braces. c() turns everything into
        ' character, so a 10-row frame with integer column a and character column b prints 10, 2,
        ' a, b, INT, STR. The loop then reads names from lines(2) and lines(3) and types from
        ' lines(4) and lines(5). Input that is not a data frame trips stopifnot, and the method
        ' returns False.
        Dim cmd As String = String.Format("local({{ d <- {0}; stopifnot(is.data.frame(d)); " & _
            "c(nrow(d), ncol(d), names(d), sapply(d, function(x) if (is.integer(x)) ""INT"" else if (is.numeric(x)) ""DBL"" else ""STR"")) }})", _
            v.parentRObjOutVarName)
        Dim lines() As String = execRCommandAndGetStringVector(cmd)
        If lines Is Nothing Then Return False

        nrow = Integer.Parse(lines(0))
        ncol = Integer.Parse(lines(1))
        ReDim colNames(ncol - 1)
        ReDim colTypes(ncol - 1)
        For j As Integer = 0 To ncol - 1
            colNames(j) = lines(2 + j)
            colTypes(j) = VDTFile.TypeStr2Int(lines(2 + ncol + j))
        Next
        Return True
    End Function

    '' 入力がどこから来たかを ifo に記録する
    Public Sub addInputInfoToIfo2(ByVal dict As Dictionary(Of String, Object), ByVal vars As IconVars)
        loadInVarInfos(vars)
        Dim inputs(vars.i.count - 1) As String
        For i As Integer = 0 To vars.i.count - 1
            inputs(i) = vars.i.var(i).parentRObjOutVarName
        Next
        dict("input") = inputs
    End Sub

    '' 入力 0: モデル, 入力 1: 新しいデータ
    Public Function RpredCheckOKtoPredict(ByVal vars As IconVars, ByRef status As Boolean, ByRef errmsg As String) As Boolean
        loadInVarInfos(vars)
        ' With fewer than two inputs nothing runs and status and errmsg are left untouched; True
        ' means only that the check ran.
        If vars.i.count < 2 Then Return False
        ' The value of predict is discarded. For printed lines NG and object 'x' not found, status
        ' becomes False and errmsg is object 'x' not found.
        Dim lines() As String = execRCommandAndGetStringVector(String.Format( _
            "tryCatch({{ predict({0}, newdata = {1}); ""OK"" }}, error = function(e) c(""NG"", conditionMessage(e)))", _
            vars.i.var(0).parentRObjOutVarName, vars.i.var(1).parentRObjOutVarName))
        If lines Is Nothing OrElse lines.Length = 0 Then Return False

        status = (lines(0) = "OK")
        If Not status Then errmsg = String.Join(NL, lines, 1, lines.Length - 1)
        Return True
    End Function

    '' 新しいデータにモデルの目的変数があるか
    Public Function RpredIsOKtoValidate(ByVal vars As IconVars, ByRef status As Boolean) As Boolean
        loadInVarInfos(vars)
        If vars.i.count < 2 Then Return False
        ' Takes the first variable in the model's formula, y for y ~ x1 + x2. A formula with no
        ' variables gives NA, which %in% reports as FALSE.
        Dim lines() As String = execRCommandAndGetStringVector(String.Format( _
            "all.vars(formula({0}))[1] %in% names({1})", vars.i.var(0).parentRObjOutVarName, vars.i.var(1).parentRObjOutVarName))
        If lines Is Nothing OrElse lines.Length = 0 Then Return False

        status = (lines(0) = "TRUE")
        Return True
    End Function

    '' ユーザー定義変数ごとに、入力 0 のデータで response ~ 変数 のモデルフレームが作れるか
    Public Function UserDefVarValidate(ByVal vars As IconVars, ByVal response As String, ByVal userDefVars As List(Of String), _
                                       ByVal package As String, ByRef retFlags As List(Of Boolean)) As Boolean
        loadInVarInfos(vars)
        If vars.i.count < 1 Then Return False
        If Not String.IsNullOrEmpty(package) Then
            Dim r As RCallResult = runScript(String.Format("library({0})", StrUtils.Quote(package)), "", True)
            If r Is Nothing OrElse Not r.Succeeded Then Return False
        End If

        Dim quoted As New List(Of String)
        For Each s As String In userDefVars
            quoted.Add(StrUtils.Quote(s))
        Next
        ' Each name is tried as response ~ name on input 0's parent data, printing one TRUE or
        ' FALSE per name. An empty list prints nothing, so the count check passes and retFlags
        ' comes back empty.
        Dim lines() As String = execRCommandAndGetStringVector(String.Format( _
            "sapply(c({0}), function(v) tryCatch({{ model.frame(as.formula(paste({1}, ""~"", v)), data = {2}); TRUE }}, error = function(e) FALSE))", _
            String.Join(", ", quoted.ToArray()), StrUtils.Quote(response), vars.i.var(0).parentRObjOutVarName))
        ' A count mismatch is treated as failure so that retFlags(i) lines up with userDefVars(i).
        If lines Is Nothing OrElse lines.Length <> userDefVars.Count Then Return False

        retFlags = New List(Of Boolean)
        For Each s As String In lines
            retFlags.Add(s = "TRUE")
        Next
        Return True
    End Function

End Class
