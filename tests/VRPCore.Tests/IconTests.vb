' Drives ScriptIcon through Host objects over a flow folder of seven R-script icons: data (1)
' feeds model (2), which feeds pred (3) together with data; bad (4) stops with an error, slow (5)
' sleeps a minute, other (6) builds a frame without x, and pred2 (7) takes model and other's
' frame. The constructor writes the flow and sends console output to _out, where tests look for
' icon messages. open gives a key a new Host and runs initSet then reInitSet on a new ScriptIcon.
' Commands go by name through callDotNetDLLMethod, and waitAsync polls the async ones. Dispose
' restores the console and closes the R server whose channel node 1's output table records.
Imports Example

''' <summary>
''' The icon jobs, run as the host runs them: the example's host object over a flow folder and the
''' sample R-script icon, with the R server stand-in.
''' </summary>
<Collection("install")>
Public Class IconTests
  Implements IDisposable

  Private _install As Install
  Private _dir As String = FileUtils.GetOneTempDir("vrpicons")
  Private _out As New StringWriter()
  Private _stdout As TextWriter = Console.Out
  ''' <summary>
  ''' open replaces the entry for a key, so checks such as runisOK read the Host of the latest open.
  ''' </summary>
  Private _hosts As New Dictionary(Of Short, Host)

  Public Sub New(ByVal install As Install)
    _install = install
    Dim icons() As String = {"data,1,data.ifo", "model,2,model.ifo", "pred,3,pred.ifo", "bad,4,bad.ifo", "slow,5,slow.ifo", "other,6,other.ifo", "pred2,7,pred2.ifo"}
    Flow.icon("x:VRPScript.Main", "", "result", "result <- data.frame(x = 1:5, y = c(2.1, 3.9, 6.2, 7.8, 10.1), g = letters[1:5])").save(Path.Combine(_dir, "data.ifo"))
    Flow.icon("x:VRPScript.Main", "input", "result", "result <- lm(y ~ x, data = input)").save(Path.Combine(_dir, "model.ifo"))
    Flow.icon("x:VRPScript.Main", "model,data", "result", "result <- predict(model, newdata = data)").save(Path.Combine(_dir, "pred.ifo"))
    Flow.icon("x:VRPScript.Main", "input", "result", "f <- function(d) stop(""bad input: "", nrow(d))", "result <- f(input)").save(Path.Combine(_dir, "bad.ifo"))
    Flow.icon("x:VRPScript.Main", "input", "result", "Sys.sleep(60)", "result <- input").save(Path.Combine(_dir, "slow.ifo"))
    Flow.icon("x:VRPScript.Main", "input", "result", "result <- data.frame(g = 1:3)").save(Path.Combine(_dir, "other.ifo"))
    Flow.icon("x:VRPScript.Main", "model,data", "result", "result <- 0").save(Path.Combine(_dir, "pred2.ifo"))
    ' Links read fromKey,fromName,toKey,toName: data feeds model, bad, slow, other and pred's
    ' data; model feeds pred and pred2; other feeds pred2's data.
    Flow.write(_dir, icons, {"1,result,2,input", "2,result,3,model", "1,result,3,data", "1,result,4,input", "1,result,5,input",
                             "1,result,6,input", "2,result,7,model", "6,result,7,data"})
    Console.SetOut(_out)
  End Sub

  ' ends the flow's R server
  Public Sub Dispose() Implements IDisposable.Dispose
    Console.SetOut(_stdout)
    Dim vdt As New VDTFile, ch As Integer
    ' Node 1's output table exists only if a test ran icon 1, and it records the server channel to
    ' close.
    If vdt.readVdt(Path.Combine(_dir, "vdmNode1.result.vdt"), True) AndAlso vdt.getRSrvCh(ch) Then
      Dim c As New RServConnector()
      If c.connectRSserver(ch) IsNot Nothing Then c.closeRServer(True)
    End If
    Directory.Delete(_dir, True)
  End Sub

  Private Function open(ByVal key As Short) As ScriptIcon
    _hosts(key) = New Host(_dir, key)
    Dim icon As New ScriptIcon()
    icon.initSet(_hosts(key))
    icon.reInitSet()
    Return icon
  End Function

  Private Shared Function callIcon(ByVal icon As ScriptIcon, ParamArray words() As Object) As Object()
    Return icon.callDotNetDLLMethod(words)
  End Function

  ''' <summary>
  ''' Up to 600 polls 100 ms apart, about 60 seconds. Status 2 in element 0 marks a finished run;
  ''' element 1 holds success and element 2 the error lines.
  ''' </summary>
  Private Shared Function waitAsync(ByVal icon As ScriptIcon) As Object()
    For i As Integer = 1 To 600
      Dim ret() As Object = callIcon(icon, "checkAsyncResult")
      If CInt(ret(0)) = 2 Then Return ret
      Threading.Thread.Sleep(100)
    Next
    Throw New TimeoutException()
  End Function

  ' runs icons 1 and 2 (data and its lm model)
  Private Sub runDataAndModel()
    Assert.Equal({True}, callIcon(open(1), "run"))
    Assert.Equal({True}, callIcon(open(2), "run"))
  End Sub

  <Fact>
  Public Sub LicenceCheckRefuses()
    Dim icon As ScriptIcon = open(1)
    ' Nothing gives 999; a list without the required product gives 101 with a usage message; a
    ' list with it gives 201 when licence information cannot be read.
    Assert.Equal(999, icon.checkLicense(Nothing, _hosts(1)))
    Assert.Equal(101, icon.checkLicense("Other", _hosts(1)))
    Assert.Contains("実行するには Visual R Platform の利用設定が必要です。", _out.ToString())
    Assert.Equal(201, icon.checkLicense("Other,Visual R Platform", _hosts(1)))
    Assert.Contains("ライセンス情報が取得できませんでした。", _out.ToString())
  End Sub

  <Fact>
  Public Sub ReInitSetPublishesInputsOutputsAndHelp()
    open(3)
    ' The help path is rooted at the folder the Host was given.
    Assert.Contains(String.Format("in=(model,data) out=(result) image=VRPScript.png help=VRPScript {0}/help/Visual R Platform/VRPHelp.chm", _dir), _out.ToString())
  End Sub

  <Fact>
  Public Sub RunComputesFromTheParentsOutputFile()
    runDataAndModel()
    Assert.True(_hosts(2).runisOK)
    Assert.Contains("成功. (result=vrp2)", _out.ToString())
    Dim vdt As New VDTFile, ch, rid As Integer
    Assert.True(vdt.readVdt(Path.Combine(_dir, "vdmNode2.result.vdt"), True) AndAlso vdt.getRSrvCh(ch) AndAlso vdt.getRID(rid))
    Assert.Equal(2, rid)
    Dim c As New RServConnector()
    Assert.NotNull(c.connectRSserver(ch))
    ' For x = 1..5 and y = 2.1, 3.9, 6.2, 7.8, 10.1 the slope is 19.9 / 10 = 1.99, which rounds to
    ' 2.
    Assert.Equal("2", RServConnectorTests.exec(c, "cat(round(coef(vrp2[[""result""]])[[""x""]]), ""\n"")").Output(0).Trim())
    c.disconnectRServer()

    ' A failed run leaves runisOK false, prints the error banner and writes no output table.
    Assert.Equal({False}, callIcon(open(4), "run"))
    Assert.False(_hosts(4).runisOK)
    Assert.Contains("*** ERROR ***", _out.ToString())
    Assert.False(File.Exists(Path.Combine(_dir, "vdmNode4.result.vdt")))
  End Sub

  <Fact>
  Public Sub ScriptBindsLinkedInputsAndStoresOutputs()
    ' Node 2's table gives RID 2 and node 6's is not a table; of icon 7's inputs only model gets a
    ' binding line, and outputs go into the global vrp7 list with <<-.
    FileFormatTests.vrpTable({{"RSrvCh", "-1"}, {"REnvID", "0"}, {"RID", "2"}, {"OutVarName", "result"}}).writeVdt(Path.Combine(_dir, "vdmNode2.result.vdt"))
    File.WriteAllText(Path.Combine(_dir, "vdmNode6.result.vdt"), "not a table")
    Dim vars As New IconVars()
    vars.i.addVar("model")
    vars.i.addVar("data")
    vars.o.addVar("result")
    Dim ru As New RUtils(New Host(_dir, 7))
    Assert.Equal("model <- vrp2[[""result""]]" & vbCrLf, ru.genInVarWrapScript(vars))
    Assert.Equal("vrp7 <<- list()" & vbCrLf & "vrp7[[""result""]] <<- result" & vbCrLf, ru.genOutVarWrapScript(vars))
  End Sub

  <Fact>
  Public Sub AsyncRunReportsSuccessAndErrors()
    Assert.Equal({True}, callIcon(open(1), "run"))
    Dim icon As ScriptIcon = open(2)
    Assert.Equal({1}, callIcon(icon, "runAsync", "True"))
    Dim ret() As Object = waitAsync(icon)
    Assert.True(CBool(ret(1)))
    Assert.True(_hosts(2).runisOK)
    Assert.True(File.Exists(Path.Combine(_dir, "vdmNode2.result.vdt")))
    ' Icon 2 is opened once, so the second match is printed during the async run.
    Assert.Equal(2, Text.RegularExpressions.Regex.Matches(_out.ToString(), "in=\(input\)").Count)

    icon = open(4)
    Assert.Equal({1}, callIcon(icon, "runAsync2"))
    ret = waitAsync(icon)
    Assert.False(CBool(ret(1)))
    Assert.Equal({"Error in f(input) : bad input: 5"}, ret(2))
    Dim msgs As String = _out.ToString()
    ' Line endings are normalised: a bare LF becomes CRLF, and CR followed by CRLF collapses to
    ' one CRLF.
    Assert.Contains("*** ERROR ***" & vbCrLf & "Error in f(input) : bad input: 5", msgs.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
    Assert.Contains("stop(""bad input: "", nrow(d))", msgs)
  End Sub

  <Fact>
  Public Sub AbortStopsALongRunSoftAndHard()
    Assert.Equal({True}, callIcon(open(1), "run"))
    Dim icon As ScriptIcon = open(5)
    ' With nothing running and no mode argument, abort returns False.
    Assert.Equal({False}, callIcon(icon, "abortAsyncExec"))
    For Each hard As String In {"False", "True"}
      Assert.Equal({1}, callIcon(icon, "runAsync"))
      Threading.Thread.Sleep(1000)
      ' Soft stop first, then hard; each ends the sleeping run as failed with "Aborted.".
      Assert.Equal({True}, callIcon(icon, "abortAsyncExec", hard))
      Dim ret() As Object = waitAsync(icon)
      Assert.False(CBool(ret(1)))
      Assert.Contains("Aborted.", _out.ToString())
    Next
    ' Once idle again, a hard abort returns True and reports that nothing is running.
    Assert.Equal({True}, callIcon(icon, "abortAsyncExec", "True"))
    Assert.Contains("Nothing is running.", _out.ToString())
    ' the hard stop gave a fresh R: the data is gone
    Assert.Equal({False}, callIcon(open(2), "run"))
  End Sub

  <Fact>
  Public Sub QueriesForThePage()
    runDataAndModel()
    Dim icon As ScriptIcon = open(3)
    ' With "1" the result describes node 1's data frame: 5 rows, x integer, y double, g string;
    ' "0" and "2" give {False}.
    Dim info As Dictionary(Of String, Object) = callIcon(icon, "XGetRDfInfo", "1", "True")(0)
    Assert.Equal({5, 3}, {info("nrow"), info("ncol")})
    Assert.Equal({"x", "y", "g"}, info("colNames"))
    Assert.Equal({VDTFile.TYPE_INT, VDTFile.TYPE_DOUBLE, VDTFile.TYPE_STR}, info("colTypes"))
    Assert.Equal({False}, callIcon(icon, "XGetRDfInfo", "0", "True"))
    Assert.Equal({False}, callIcon(icon, "XGetRDfInfo", "2", "True"))
    ' Two id/flag pairs follow the count 2, giving one dictionary each; with only one pair for a
    ' count of 2 the call yields {False}.
    Dim infos() As Object = callIcon(icon, "XGetRDfInfoEx", "2", "1", "True", "1", "False")
    Assert.Equal(2, infos.Length)
    Assert.Equal(3, infos(1)("ncol"))
    Assert.Equal({False}, callIcon(icon, "XGetRDfInfoEx", "2", "1", "True"))

    ' True adds position and output name to each input; icon 1 has no inputs, so its names are
    ' Nothing.
    Assert.Equal({"model(1).result", "data(2).result"}, callIcon(icon, "XGetInputNames", "True")(0)("names"))
    Assert.Equal({"result", "result"}, callIcon(icon, "XGetInputNames", "False")(0)("names"))
    Assert.Null(callIcon(open(1), "XGetInputNames", "True")(0)("names"))
    Assert.Equal(_install.Root, callIcon(icon, "XGetVRPRootDir")(0)("VRPRootDir"))
    Dim extra As Dictionary(Of String, Object) = callIcon(icon, "GetExtraIfoValuesToWrite")(0)
    ' Inputs keep the icon's own order: model from vrp2, then data from vrp1.
    Assert.Equal({"vrp2[[""result""]]", "vrp1[[""result""]]"}, extra("input"))
    Assert.Equal({"model", "data"}, extra("入力テーブル名"))
  End Sub

  <Fact>
  Public Sub PredictionChecks()
    runDataAndModel()
    ' Icon 6's frame has only column g, so pred2, which reads it as data, cannot predict, and the
    ' message names 'x'.
    Assert.Equal({True}, callIcon(open(6), "run"))
    Dim ok As ScriptIcon = open(3), lacking As ScriptIcon = open(7)
    Assert.Equal(True, callIcon(ok, "XRpredCheckOKtoPredict")(0)("status"))
    Assert.Equal(True, callIcon(ok, "XRpredIsOKtoValidate")(0)("status"))
    Dim ret As Dictionary(Of String, Object) = callIcon(lacking, "XRpredCheckOKtoPredict")(0)
    Assert.False(ret("status"))
    Assert.Contains("'x'", ret("errmsg"))
    Assert.Equal(False, callIcon(lacking, "XRpredIsOKtoValidate")(0)("status"))

    Dim model As ScriptIcon = open(2)
    ' The two flags line up with x and nope; with an unknown package the whole call returns
    ' {False}.
    Assert.Equal({True, False}, callIcon(model, "XUserDefVarValidate", "y", "2", "x", "nope", "stats")(0)("retFlags"))
    Assert.Equal({False}, callIcon(model, "XUserDefVarValidate", "y", "1", "x", "noSuchPackage"))
  End Sub

  <Fact>
  Public Sub RunMenuExportsTheFlowThroughTheDialog()
    Dim exportDir As String = Directory.CreateDirectory(Path.Combine(_dir, "export")).FullName
    Dim icon As ScriptIcon = open(3)
    Flow.answerDialogs(exportDir, New List(Of String), Sub() Assert.True(icon.RunMenu("Rソースエクスポート")))
    Dim script As String = Path.Combine(exportDir, "flow.R")
    Assert.Contains(String.Format("Rスクリプトが({0})にエクスポートされました", script), _out.ToString())
    Dim lines() As String = File.ReadAllLines(script, Text.Encoding.GetEncoding(932)).Where(Function(l) l.StartsWith("vrp")).ToArray()
    ' Only icons upstream of 3 are exported: three functions, then calls in key order 1, 2, 3.
    Assert.Equal({"vrp.RScript1 = function() {", "vrp.RScript2 = function(input) {", "vrp.RScript3 = function(model, data) {", "vrp1 = vrp.RScript1()",
                  "vrp2 = vrp.RScript2(vrp1[[""result""]])", "vrp3 = vrp.RScript3(vrp2[[""result""]], vrp1[[""result""]])"}, lines)
  End Sub

End Class
