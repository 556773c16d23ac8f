Imports RServCommon

''' <summary>
''' Shared behaviour for analysis icons. Subclasses supply the icon image name, the help context,
''' the ifo get and put handlers, and an icon-data object in _data. The script that object generates
''' drives both the blocking run and the background run.
''' </summary>
Public MustInherit Class BaseVRPIcon

    ''' <summary>
    ''' Host object held as Object, so calls such as setIOInfo_v2, systemRoot, runisOK and
    ''' printMsgToVMS are resolved only at run time.
    ''' </summary>
    Protected _vmsObj As Object
    ''' <summary>
    ''' Created in initSet from the same host object; every script run, R query and host message
    ''' below goes through it, so initSet must be called before any other member.
    ''' </summary>
    Protected _ru As RUtils
    ''' <summary>
    ''' Stays Nothing in this class; a subclass must assign it before reInitSet, run or any query
    ''' that reads vars, or those calls throw NullReferenceException.
    ''' </summary>
    Protected _data As BaseVRPIconData = Nothing
    ''' <summary>
    ''' Set when a background run starts and read by XCheckAsyncResult once the result branch is
    ''' reached; it is cleared there, so the reinit happens once per run.
    ''' </summary>
    Protected _bNeedReinitWhenExecDone As Boolean

    '-------------------
    ' 各アイコン固有の関数
    '-------------------

    '' アイコンイメージファイル名の取得
    Protected MustOverride Function getIconImageName() As String

    '' ヘルプコンテキストの取得
    Protected MustOverride Function getHelpContext() As String

    '----------------
    ' .Net DLL メソッド
    '----------------

    '' ifo から値を得る
    ''  args(1)  Groups
    ''  args(2)  Values
    ''  args(3)  Valid-Groups
    ''  args(4)  Valid-Values
    ''  args(5)  Invalid-Groups
    ''  args(6)  Invalid-Values
    Public MustOverride Function XGetIfoValues(ByRef args() As Object) As Object()

    '' ifo に値を保存
    ''  args(1)  Groups
    ''  args(2)  Values
    ''  args(3)  Valid-Groups
    ''  args(4)  Valid-Values
    ''　戻り値
    ''  '' ifo に保存された値を(アイコン側で上書きしたい場合)取得する
    ''  args(1)  Groups
    ''  args(2)  Values
    '' valid-~ は VRE では不使用なので、VRP では不要
    Public MustOverride Function XPutIfoValues(ByRef args() As Object) As Object()


    Public Sub New()
    End Sub

    ''' <summary>
    ''' The log file is initialised on every initSet call, before the RUtils helper is built from
    ''' the same host object.
    ''' </summary>
    Public Overridable Sub initSet(ByVal vmsObj As Object)
        _vmsObj = vmsObj
        VRPLog.file.init()
        _ru = New RUtils(vmsObj)
    End Sub

    Public Overridable Sub reInitSet()
        ' Data is re-initialised first so the counts, names and changeable flags published to the
        ' host below come from the fresh state.
        _data.init()

        ' getIconImageName, getHelpContext and getHelpPath are called here without parentheses, so
        ' the subclass overrides are evaluated on every reInitSet.
        _vmsObj.setIOInfo_v2(_data.vars.i.count, _data.vars.i.names, _data.vars.i.changable, _
                             _data.vars.o.count, _data.vars.o.names, _data.vars.o.changable, _
                             getIconImageName, getHelpContext, getHelpPath)
    End Sub

    Protected Function getHelpPath() As String
        Try
            '' VMS の systemRoot( help\Visual R Platform に VRPHelp.chm がある )
            Dim helpPath As String = System.IO.Path.Combine(_vmsObj.systemRoot().ToString(), "help\Visual R Platform\VRPHelp.chm")
            '' IE のバグ（？）
            '' 区切り文字が半角の「\」だと、こんなファイルありません、と怒られる。ので、「/」に置換する
            Return helpPath.Replace("\", "/")
        Catch ex As Exception
            ' StackFrame(True) captures this method's own frame so the log line records where the
            ' host call failed; file name and line are only available when debug symbols are
            ' present.
            Dim st As New System.Diagnostics.StackFrame(True)
            VRPLog.file.errLn(String.Format("vmsObj.systemRoot() failed. [{0}:{1}]", st.GetFileName(), st.GetFileLineNumber()))
        End Try
        ' Reached only when the host call threw, so reInitSet still completes, with an empty help
        ' path.
        Return ""
    End Function

    Public Overridable Sub getNewPopupMenu(ByRef nMenuList As Integer, ByRef menuList() As Short, ByRef menuCaptionList() As String, ByRef menuVisibleFG() As Boolean)
        ' The host reads entries 1 to nMenuList; each ReDim below makes indices 0 to 2, and slot 0
        ' is left unset.
        nMenuList = 2

        ReDim menuList(nMenuList)
        menuList(1) = 17
        menuList(2) = 12

        ReDim menuCaptionList(nMenuList)
        menuCaptionList(1) = "Rソースエクスポート"
        ' The second entry has an empty caption and is hidden by its visible flag below.
        menuCaptionList(2) = ""

        ReDim menuVisibleFG(nMenuList)
        menuVisibleFG(1) = True
        menuVisibleFG(2) = False
    End Sub

    Public Overridable Function RunMenu(ByVal Caption As String) As Boolean
        ' The caption must match the text set in getNewPopupMenu exactly, or the export is never
        ' reached.
        If Caption = "Rソースエクスポート" Then
            Dim nwc As New VRPNetwork
            Dim outPath As String = ""
            ' outPath is filled ByRef by the export call; the host message is printed only when
            ' the export reports success.
            If nwc.ExportPrjFlowToRScript(_vmsObj, outPath) Then
                _vmsObj.printMsgToVMS(String.Format("Rスクリプトが({0})にエクスポートされました", outPath))
            End If
        End If

        ' Returns True whether or not the caption matched and whether or not the export succeeded.
        Return True
    End Function

    '' OptionButton_Click の 中(100行目あたり)に実装があったけど、
    '' ボタン押下後の処理を取り替えようとしても、このfunctionにたどり着く前に OptionButton_Click が動いてしまう(報告書通り)
    Public Overridable Function paramFormCancelIsPushed() As Boolean
        ' The base class always reports that cancel was not pushed; a subclass may override it.
        Return False
    End Function

    Public Overridable Function checkLicense(ByVal addonNames As String, ByRef msgWindow As Object) As Integer
        Return VRPLicense.vrpCheckLicense(addonNames, msgWindow)
    End Function


    ''----------------
    '' Private
    ''----------------

    '''' ifo ファイルパスの取得
    Protected Function getIfoPath() As String
        ' /で返ってくる 
        Return _vmsObj.getMyInfoFile().ToString().Replace("\", "/")
    End Function

    Protected Function getSystemUserRootDir() As String
        ' Mirrors getHelpPath: backslashes become forward slashes, and a failing host call is
        ' logged and yields an empty string.
        Try
            Return _vmsObj.systemUserRoot().ToString().Replace("\", "/")
        Catch ex As Exception
            Dim st As New System.Diagnostics.StackFrame(True)
            VRPLog.file.errLn(String.Format("vmsObj.systemUserRoot() failed. [{0}:{1}]", st.GetFileName(), st.GetFileLineNumber()))
        End Try
        Return ""
    End Function

    '' .Net からJavaScriptに渡されたbool値の1要素を読む
    Protected Function getBoolFromJS(ByRef args() As Object, ByRef idx As Integer, ByVal defaultValue As Boolean) As Boolean
        ' All four readers share one contract: on any exception (index past the end, a Nothing
        ' element, unparsable text) they return the default. They always advance idx by one, so a
        ' caller reading a sequence keeps later positions aligned even when one element is bad.
        Dim ret As Boolean
        Try
            ' Boolean.Parse accepts only "True" or "False", case-insensitive and trimmed; text
            ' such as "1" throws and gives the default.
            ret = Boolean.Parse(args(idx).ToString())
        Catch ex As Exception
            ret = defaultValue
        End Try
        idx += 1
        Return ret
    End Function

    '' .Net からJavaScriptに渡されたint値の1要素を読む
    Protected Function getIntFromJS(ByRef args() As Object, ByRef idx As Integer, ByVal defaultValue As Integer) As Integer
        Dim str As String, ret As Integer
        Try
            str = args(idx).ToString()
            ' "Infinity" and "-Infinity" are the text forms of infinite JavaScript numbers; they
            ' are clamped to the Integer bounds, while text such as "2.5" fails Integer.Parse and
            ' gives the default.
            Select Case str
                Case "Infinity" : ret = Integer.MaxValue
                Case "-Infinity" : ret = Integer.MinValue
                Case Else : ret = Integer.Parse(str)
            End Select
        Catch ex As Exception
            ret = defaultValue
        End Try
        idx += 1
        Return ret
    End Function

    '' .Net からJavaScriptに渡されたdouble値の1要素を読む
    '' Javascriptのnumber型と.NetのDouble型の精度は異なるため、環境によっては、読めたと思っても丸め誤差が発生することあり
    Protected Function getDoubleFromJS(ByRef args() As Object, ByRef idx As Integer, ByVal defaultValue As Double) As Double
        Dim ret As Double, str As String
        Try
            str = args(idx).ToString()
            Select Case str
                ' Infinite JavaScript numbers map to the matching Double infinities instead of
                ' failing Double.Parse.
                Case "Infinity" : ret = Double.PositiveInfinity
                Case "-Infinity" : ret = Double.NegativeInfinity
                Case Else : ret = Double.Parse(str)
            End Select
        Catch ex As Exception
            ret = defaultValue
        End Try
        idx += 1
        Return ret
    End Function

    '' .Net からJavaScriptに渡されたstring値の1要素を読む
    Protected Function getStrFromJS(ByRef args() As Object, ByRef idx As Integer, ByVal defaultValue As String) As String
        Dim ret As String
        Try
            ' A Nothing element throws NullReferenceException on ToString and so yields the
            ' default.
            ret = args(idx).ToString()
        Catch ex As Exception
            ret = defaultValue
        End Try
        idx += 1
        Return ret
    End Function

    '' 同期（ブロッキング）打ち
    Public Overridable Function run() As Boolean
        Dim runisOK = True
        Dim retObj As RServCommon.RCallResult

        ' Same sequence as the background path: generate the script, keep a debug copy, then run;
        ' here the call blocks until R returns.
        Dim scr As String = _data.genScript(_ru)
        _ru.writeScriptForDebug(scr)

        retObj = _ru.runScript(scr, _data.vars.RObjName, False)

        ' A Nothing result counts as a failure, like an unsuccessful one.
        If retObj IsNot Nothing AndAlso retObj.Succeeded Then
            ' Output vdt files are written only after R succeeded; if writing them fails, the run
            ' is still reported as failed.
            If _ru.writeVdtForOutVars(_data.vars) = False Then
                _ru.printMsgToVMS(String.Format("vdtファイルの生成に失敗しました"))
                runisOK = False
            End If
        Else
            runisOK = False
        End If
        ' The host flag is set on both success and failure here, unlike XCheckAsyncResult, which
        ' only ever sets it to True.
        _vmsObj.runisOK = runisOK

        Return runisOK
    End Function

    '''' .Net DLL メソッド
    Public Overridable Function callDotNetDLLMethod(ByRef args() As Object) As Object()
        ' args(0) names the operation and the remaining elements are its arguments from index 1;
        ' an empty array or an unknown name falls through to a one-element array holding False.
        Dim nargs As Integer = args.Length
        If nargs >= 1 Then
            ' A Nothing in args(0) throws NullReferenceException out of this method.
            Select Case args(0).ToString()
                '' common
                Case "XGetInputNames" : Return XGetInputNames(args)
                Case "XGetRDfInfo" : Return XGetRDfInfo(args)
                Case "XGetRDfInfoEx" : Return XGetRDfInfoEx(args)

                Case "XGetIfoValues" : Return XGetIfoValues(args)
                Case "XPutIfoValues" : Return XPutIfoValues(args)
                ' "run" is routed to XRun, which wraps run with an optional reinit.
                Case "run" : Return XRun(args)

                '' Async
                Case "runAsync" : Return XRunAsync(args)
                Case "runAsync2" : Return XRunAsync2(args)
                Case "checkAsyncResult" : Return XCheckAsyncResult()
                Case "abortAsyncExec" : Return XAbortAsyncExec(args)

                '' 例外ケースの昔の名残
                Case "GetExtraIfoValuesToWrite" : Return CType(GetExtraIfoValuesToWrite(), Object())

                '' R predict icon
                Case "XRpredCheckOKtoPredict" : Return XRpredCheckOKtoPredict()
                Case "XRpredIsOKtoValidate" : Return XRpredIsOKtoValidate()
                Case "XUserDefVarValidate" : Return XUserDefVarValidate(args)

                ' Every handler returns an Object array whose element 0 is either a result or
                ' False.
                Case "XGetVRPRootDir" : Return XGetVRPRootDir()
            End Select
        End If
        Return New Object() {False}
    End Function

    Protected Function XGetInputNames(ByRef args() As Object) As Object()
        ' Returns a dictionary whose "names" entry is an array, or Nothing when the icon has no
        ' inputs; False means bad arguments or a failed lookup, including when args(1) is missing.
        Dim ret(0) As Object
        Dim bLookParentIcon As Boolean

        Dim i As Integer, nargs As Integer = args.Length
        If nargs >= 2 Then
            Try
                ' args(1) is the flag that picks the labelled form built from the parent icon
                ' names.
                bLookParentIcon = Boolean.Parse(args(1))
            Catch ex As Exception
                VRPLog.file.errLn(ex.Message)
                GoTo ng
            End Try

            Dim tmp As New Dictionary(Of String, Object)
            Dim nIn As Integer = _data.vars.i.count
            If nIn > 0 Then
                Dim names(nIn - 1) As String
                If bLookParentIcon Then
                    '' 親アイコン名と「(出力順番)」を優先表示する
                    Dim parentNames() As String = Nothing
                    Dim ic As Short
                    ' The parent names are filled ByRef, and there must be exactly one per input;
                    ' otherwise the call fails.
                    If _ru.getMyParentIconNames(ic, parentNames) = False Then
                        VRPLog.file.errLn("[XGetInputNames] failed to get parent icon names")
                        GoTo ng
                    End If
                    If parentNames.Length <> nIn Then
                        VRPLog.file.errLn("[XGetInputNames] internal error")
                        GoTo ng
                    End If
                    For i = 0 To nIn - 1
                        ' The number in parentheses is i + 1, the 1-based position of this icon's
                        ' input. For example, parent "Read" with parentOutVarName "df" at input 0
                        ' gives "Read(1).df".
                        names(i) = String.Format("{0}({1}).{2}", parentNames(i), i + 1, _data.vars.i.var(i).parentOutVarName)
                    Next
                Else
                    For i = 0 To nIn - 1
                        names(i) = _data.vars.i.var(i).parentOutVarName
                    Next
                End If
                tmp.Item("names") = names
            Else
                ' Nothing rather than False, so the page can tell "no inputs" apart from a
                ' failure.
                tmp.Item("names") = Nothing
            End If
            ret(0) = tmp
            Return ret
        End If
' Shared failure exit for bad arguments and failed lookups.
ng:
        ret(0) = False
        Return ret
    End Function

    Protected Function XGetRDfInfo(ByRef args() As Object) As Object()
        ' Needs args(1) as the parent output index and args(2) as a Boolean. It returns a
        ' dictionary with nrow, ncol, colNames and colTypes filled ByRef by getRDfInfo, or False.
        Dim ret(0) As Object

        Dim nargs As Integer = args.Length
        If nargs >= 3 Then

            Dim parentOutIdx As Integer, bIgnoreColumn As Boolean
            Try
                ' Parse failures, including a Nothing element, jump to ng after logging.
                parentOutIdx = Integer.Parse(args(1))
                bIgnoreColumn = Boolean.Parse(args(2))
            Catch ex As Exception
                VRPLog.file.errLn(ex.Message)
                GoTo ng
            End Try

            Dim nrow, ncol As Integer
            Dim colNames() As String = Nothing
            Dim colTypes() As Integer = Nothing
            If _ru.getRDfInfo(_data.vars, parentOutIdx, nrow, ncol, colNames, colTypes, True) = False Then
                GoTo ng
            End If

            Dim tmp As New Dictionary(Of String, Object)
            tmp.Item("nrow") = nrow
            tmp.Item("ncol") = ncol
            tmp.Item("colNames") = colNames
            tmp.Item("colTypes") = colTypes

            ret(0) = tmp
            Return ret
        End If
ng:
        ret(0) = False
        Return ret
    End Function

    Protected Function XGetRDfInfoEx(ByRef args() As Object) As Object()
        ' Batch form of XGetRDfInfo: args(1) is the count n and the pairs follow at 2i+2 and 2i+3.
        ' For n = 2 it reads args(2), args(3), args(4) and args(5), so the array needs 2n+2
        ' elements.
        Dim nargs As Integer = args.Length
        If nargs >= 2 Then

            Dim nparent As Integer
            Try
                nparent = Integer.Parse(args(1))
            Catch ex As Exception
                VRPLog.file.errLn(ex.Message)
                GoTo ng
            End Try

            ' A count of zero or less falls through to the failure result.
            If nparent > 0 Then

                ' Unlike XGetRDfInfo, the result array itself holds one dictionary per parent
                ' instead of a single wrapped dictionary.
                Dim ret(nparent - 1) As Object

                For i As Integer = 0 To nparent - 1
                    Dim parentOutIdx As Integer, bIgnoreColumn As Boolean
                    Try
                        ' A missing element throws IndexOutOfRangeException here, which is caught
                        ' and leads to ng.
                        parentOutIdx = Integer.Parse(args(i * 2 + 2))
                        bIgnoreColumn = Boolean.Parse(args(i * 2 + 3))
                    Catch ex As Exception
                        VRPLog.file.errLn(ex.Message)
                        GoTo ng
                    End Try

                    Dim nrow, ncol As Integer
                    Dim colNames() As String = Nothing
                    Dim colTypes() As Integer = Nothing
                    If _ru.getRDfInfo(_data.vars, parentOutIdx, nrow, ncol, colNames, colTypes, True) = False Then
                        ' One failing parent discards the dictionaries already built and returns
                        ' only False.
                        GoTo ng
                    End If

                    Dim tmp As New Dictionary(Of String, Object)
                    tmp.Item("nrow") = nrow
                    tmp.Item("ncol") = ncol
                    tmp.Item("colNames") = colNames
                    tmp.Item("colTypes") = colTypes

                    ret(i) = tmp
                Next

                Return ret

            End If

        End If
ng:
        Return New Object() {False}
    End Function

    '' 同期打ち
    Public Overridable Function XRun(ByRef args() As Object) As Object()
        Dim ret(0) As Object

        Dim bNeedReinitWhenExeDone As Boolean = False
        Dim nargs As Integer = args.Length
        If nargs >= 2 Then
            Try
                Dim j As Integer = 1
                ' getBoolFromJS catches its own parse errors, so a bad flag becomes False rather
                ' than reaching ng1.
                bNeedReinitWhenExeDone = getBoolFromJS(args, j, False)
            Catch ex As Exception
                GoTo ng1
            End Try
        End If

        ' On failure reInitSet is skipped, so the host keeps its previous I/O info.
        If run() = False Then GoTo ng1

        If bNeedReinitWhenExeDone Then
            reInitSet()
        End If

        ret(0) = True
        Return ret
ng1:
        ret(0) = False
        Return ret
    End Function

    '' 非同期打ち
    Public Overridable Function XRunAsync(ByRef args() As Object) As Object()
        Dim ret(0) As Object

        ' Reset before reading args so a flag left from an earlier run cannot carry over.
        _bNeedReinitWhenExecDone = False
        Dim nargs As Integer = args.Length
        If nargs >= 2 Then
            Try
                Dim j As Integer = 1
                ' Kept in a field because the reinit must wait until XCheckAsyncResult sees the
                ' result, not happen here.
                _bNeedReinitWhenExecDone = getBoolFromJS(args, j, False)
            Catch ex As Exception
                GoTo ng1
            End Try
        End If

        Dim scr As String = _data.genScript(_ru)
        _ru.writeScriptForDebug(scr)

        ' Only starts the run; vdt writing, messages and the reinit happen later in
        ' XCheckAsyncResult, so the page must poll checkAsyncResult.
        Dim ar As Integer = _ru.runScriptAsync(scr, _data.vars.RObjName)

        ' The value from runScriptAsync is passed to the page unchanged.
        ret(0) = ar
        Return ret
ng1:
        ret(0) = False
        Return ret
    End Function

    '' 非同期打ち(ifoに書かれている入力変数属性情報を読み直す)
    Public Overridable Function XRunAsync2(ByRef args() As Object) As Object()
        Dim ret(0) As Object

        _bNeedReinitWhenExecDone = False
        Dim nargs As Integer = args.Length
        If nargs >= 2 Then
            Try
                Dim j As Integer = 1
                _bNeedReinitWhenExecDone = getBoolFromJS(args, j, False)
            Catch ex As Exception
                GoTo ng1
            End Try
        End If

        ' The base reloadFromIfo returns True without reading anything, so this reload has an
        ' effect only in overriding data classes; a failure is only reported and the run still
        ' starts.
        If _data.reloadFromIfo(_ru.getIfoPath()) = False Then
            _ru.printMsgToVMS(String.Format("[BaseVRPIcon.XRunAsync2] load ifo failed. ({0})", _ru.getIfoPath()))
        End If

        Dim scr As String = _data.genScript(_ru)
        _ru.writeScriptForDebug(scr)

        Dim ar As Integer = _ru.runScriptAsync(scr, _data.vars.RObjName)

        ret(0) = ar
        Return ret
ng1:
        ret(0) = False
        Return ret
    End Function

    Public Overridable Function XCheckAsyncResult() As Object()
        ' Returns the AsyncStatus value, whether the run succeeded, and the extra R error strings;
        ' the last stays Nothing unless the error branch ran.
        Dim ret(2) As Object

        Dim ar As Integer = _ru.AsyncStatus
        Dim runisDone As Boolean = False
        Dim msgErrStrs() As String = Nothing
        ' Results are processed only when the status equals 2; any other value is returned with
        ' runisDone False.
        If ar = 2 Then
            ' A Nothing result leaves runisDone False and prints nothing, but the reinit below
            ' still runs.
            If _ru.AsyncResult IsNot Nothing Then
                runisDone = _ru.AsyncResult.Succeeded
                If runisDone Then
                    Dim orobjName As String = _data.vars.RObjName
                    If String.IsNullOrEmpty(orobjName) Then
                        _ru.printMsgToVMS(String.Format("成功. "))
                    Else
                        _ru.printMsgToVMS(String.Format("成功. (result={0})", orobjName))
                    End If
                    '
                    If _ru.writeVdtForOutVars(_data.vars) = True Then
                        _vmsObj.runisOK = True
                    Else
                        _ru.printMsgToVMS(String.Format("vdtファイルの生成に失敗しました"))
                    End If
                Else
                    Dim msg As String = "*** ERROR ***"
                    _ru.printMsgToVMS(msg)
                    VRPLog.file.errLn(msg)
                    ' Each error line is sent both to the host and to the log file.
                    For Each s As String In _ru.AsyncResult.Err.ToArray()
                        _ru.printMsgToVMS(s)
                        VRPLog.file.errLn(s)
                    Next
                    '
                    '' エラー詳細の取得(追加情報として)
                    _ru.printTracebackToVMS(True)
                    ' The extra error text comes from calling vrp.getErrMsg() inside the R
                    ' session, after the traceback has been printed; it is also returned in slot
                    ' 2.
                    msgErrStrs = _ru.execRCommandAndGetStringVector("vrp.getErrMsg()")
                    If msgErrStrs IsNot Nothing Then
                        For Each errMsg As String In msgErrStrs
                            _ru.printMsgToVMS(errMsg)
                            VRPLog.file.errLn(errMsg)
                        Next
                    End If
                End If
            End If
            ' The reinit runs whether the run succeeded or failed, and the flag is cleared so it
            ' happens once.
            If _bNeedReinitWhenExecDone Then
                reInitSet()
                _bNeedReinitWhenExecDone = False
            End If
        End If

        ret(0) = ar
        ret(1) = runisDone
        ret(2) = msgErrStrs

        Return ret
    End Function

    '' @param HardStop True/False(省略時は False) JavaScript では省略不可能
    Public Overridable Function XAbortAsyncExec(ByRef args() As Object) As Object()
        Dim ret(0) As Object
        Dim tag As String = "[XAbortAsyncExec] "

        ' Without an R server handle there is nothing to stop, so it returns False.
        If _ru.irsrv Is Nothing Then
            ret(0) = False
            Return ret
        End If

        ' A missing or unreadable flag means a soft stop.
        Dim bHardStop As Boolean = False
        Dim nargs As Integer = args.Length
        If nargs >= 2 Then
            Try
                Dim j As Integer = 1
                bHardStop = getBoolFromJS(args, j, False)
            Catch ex As Exception
                VRPLog.file.debugLn("Exception occurred on getBoolFromJS(). continue as bHardStop=false.")
                bHardStop = False
            End Try
        End If

        ' Only a status of 1 leads to an abort request; any other status reports that nothing is
        ' running and returns True.
        If _ru.AsyncStatus <> 1 Then
            _ru.printMsgToVMS("Nothing is running.")
            ret(0) = True
            Return ret
        End If

        Try
            _ru.printMsgToVMS("Trying to abort ...")

            If bHardStop Then
                VRPLog.file.debugLn("[HardStop] try killing RTerm and restart it.")
                ' Hard stop: the R process is stopped and restarted.
                _ru.irsrv.stopAndRestartRProcess()
            Else
                VRPLog.file.debugLn("[SoftStop] sending CTRL-C to RTerm.")
                ' Soft stop: only an interrupt is sent to the running R process.
                _ru.irsrv.sendCtrlC2RTerm()
            End If
        Catch ex As Exception
            ' The error is shown in a modal message box, so this call waits until the user closes
            ' it.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            ret(0) = False
            Return ret
        End Try

        ' Printed as soon as the stop request returns; AsyncStatus is not checked again here.
        _ru.printMsgToVMS("Aborted.")

        ret(0) = True
        Return ret
    End Function

    '' 例外ケース
    Protected Function GetExtraIfoValuesToWrite() As Object
        ' Builds the extra ifo keys: an empty "input", the input and output table names from vars,
        ' then whatever addInputInfoToIfo2 adds to the same dictionary; the dispatcher casts the
        ' one-element array to Object().
        Dim ret(0) As Object

        Dim tmp As New Dictionary(Of String, Object)

        tmp("input") = ""

        '' 過去のIconを実行した場合、具体的に。他も同様に
        tmp("入力テーブル名") = _data.vars.i.names
        tmp("出力テーブル名") = _data.vars.o.names

        _ru.addInputInfoToIfo2(tmp, _data.vars)

        ret(0) = tmp
        Return ret
    End Function


    Protected Function XRpredCheckOKtoPredict() As Object()
        Dim ret(0) As Object

        Dim errmsg As String = ""
        ' Assigning Nothing to a Boolean gives False.
        Dim status As Boolean = Nothing
        ' False in slot 0 means the check itself could not run; otherwise a dictionary carries its
        ' outcome.
        If _ru.RpredCheckOKtoPredict(_data.vars, status, errmsg) = False Then
            ret(0) = False
            Return ret
        End If

        Dim retValue As New Dictionary(Of String, Object)
        retValue.Item("status") = status
        If status = False Then
            ' errmsg is added only when status is False, so the page must not expect it on
            ' success.
            retValue.Item("errmsg") = errmsg
        End If

        ret(0) = retValue
        Return ret
    End Function

    Protected Function XRpredIsOKtoValidate() As Object()
        Dim ret(0) As Object

        Dim status As Boolean = Nothing
        ' Same pattern as XRpredCheckOKtoPredict, but the dictionary holds only status.
        If _ru.RpredIsOKtoValidate(_data.vars, status) = False Then
            ret(0) = False
            Return ret
        End If

        Dim retValue As New Dictionary(Of String, Object)
        retValue.Item("status") = status

        ret(0) = retValue
        Return ret
    End Function

    '' icon > Ifo_xxx.js > XIfo* > .Net method callDotNetDLLMethod > this
    Protected Function XUserDefVarValidate(ByRef args() As Object) As Object()
        Dim ret(0) As Object

        VRPLog.file.debugLn("[XUserDefVarValidate]")

        Dim nargs As Integer = args.Length
        ' Layout after args(0): response, count, count names, then package. For
        ' {"XUserDefVarValidate","OK","2","a","b","stats"}, idx moves 1→2 (response), 2→3 (count
        ' 2), 3→5 (names a, b), 5→6 (package stats).
        If nargs >= 3 Then

            '' 変数選択ダイアログへの応答を取得
            ''  .Response
            Dim userDefVars As New List(Of String)
            Dim package As String = ""
            Dim response As String
            Try
                Dim idx As Integer = 1

                response = getStrFromJS(args, idx, "")
                VRPLog.file.debugLn(String.Format("Response={0}", response))

                '' ユーザー定義変数
                ''  .count
                ''  [].value
                Dim count As Integer = getIntFromJS(args, idx, 0)
                ' Elements past the end of args read as empty strings, so a short array still
                ' gives count entries.
                For i As Integer = 0 To count - 1
                    Dim varName As String = getStrFromJS(args, idx, "")
                    userDefVars.Add(varName)
                    VRPLog.file.debugLn(String.Format("userDefVars({0})={1}", i, varName))
                Next

                '' パッケージ名
                package = getStrFromJS(args, idx, "")
                VRPLog.file.debugLn(String.Format("package={0}", package))

            Catch ex As Exception
                GoTo ng
            End Try

            '' 検査を実行
            Dim retFlags As List(Of Boolean) = Nothing
            ' retFlags is filled ByRef by UserDefVarValidate and returned to the page as a List(Of
            ' Boolean) under "retFlags".
            If _ru.UserDefVarValidate(_data.vars, response, userDefVars, package, retFlags) = False Then
                GoTo ng
            End If

            '' 結果を返却
            Dim tmp As New Dictionary(Of String, Object)
            tmp.Item("retFlags") = retFlags
            ret(0) = tmp

            Return ret
        End If
ng:
        ret(0) = False
        Return ret
    End Function

    Protected Function XGetVRPRootDir() As Object()
        Dim ret(0) As Object

        Try
            Dim tmp As New Dictionary(Of String, Object)
            ' Any exception from RegInfo.getVRPRootDir falls through to the False result.
            tmp.Item("VRPRootDir") = RegInfo.getVRPRootDir()
            ret(0) = tmp
            Return ret
        Catch ex As Exception
        End Try
        ret(0) = False
        Return ret
    End Function

End Class
