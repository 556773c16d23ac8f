' Checks that an icon flow exports to an R script: the export dialog's defaults and remembered
' values, the script text built from a flow folder, and refusal of flows that cannot be exported.
' Each test instance gets its own temp folder, which Dispose deletes. writeSampleFlow lays out the
' folder; VRPNetwork loads it, GenScript builds the script for a goal key, and WriteSctiptToFile
' and CopyDataFilesToExportDir write it out. Flow.answerDialogs answers the dialogs a call opens
' and records message box titles.
Imports System.Windows.Forms

Public Class ExportTests
  Implements IDisposable

  Private _dir As String = FileUtils.GetOneTempDir("vrpflow")

  Public Sub Dispose() Implements IDisposable.Dispose
    Directory.Delete(_dir, True)
  End Sub

  <Fact>
  Public Sub DialogFillsDefaultsThenSavedValues()
    ' Init reads saved values from this file; while the file does not exist yet, the form shows
    ' its defaults.
    Dim pref As String = Path.Combine(_dir, VRPNetwork.VRP_USER_PREF)
    Dim form As New RSrcExportForm()
    form.Init(pref)
    Assert.Equal("out.R", form.ExportFileName)
    Assert.StartsWith("VrpExp", Path.GetFileName(form.ExportDir))

    ' Pressing Export with this folder and "flow.R" stores them, which is why a second form
    ' reading the same file shows them.
    Flow.answerDialogs(_dir, New List(Of String), Sub() Assert.Equal(DialogResult.OK, form.ShowDialog()))
    Dim again As New RSrcExportForm()
    again.Init(pref)
    Assert.Equal(_dir, again.ExportDir)
    Assert.Equal("flow.R", again.ExportFileName)
  End Sub

  ''' <summary>
  ''' Icons are d (key 1), sort (2), script s (3), the given extra icon and a non-ifo note (5);
  ''' links feed d's data to sort's x and s's b, sort's result to s's a, and key 4's result to s's
  ''' c.
  ''' </summary>
  Private Sub writeSampleFlow(ByVal extraIcon As String)
    Flow.icon("p:VRPProcIconRData.Main", "", "data").save(Path.Combine(_dir, "d.ifo"))
    File.WriteAllText(Path.Combine(_dir, "d.RData"), "data")
    Dim sort As IFOFile = Flow.icon("p:VRPProcIconSort.Main", "x", "result")
    sort.addEntry("関数名", "Sort")
    sort.addEntry("VRPParamDescription", "TRUE")
    sort.save(Path.Combine(_dir, "sort.ifo"))
    Flow.icon("p:VRPScript.Main", "a,b", "out", "out <- rbind(a, b)").save(Path.Combine(_dir, "s.ifo"))
    Flow.write(_dir, {"d,1,d.ifo", "sort,2,sort.ifo", "s,3,s.ifo", extraIcon, "note,5,note.txt"},
               {"1,data,2,x", "2,result,3,a", "1,data,3,b", "4,result,3,c"})
  End Sub

  <Fact>
  Public Sub GenScriptDefinesAndRunsTheFlowInOrder()
    Dim bind As IFOFile = Flow.icon("p:VRPProcIconXRRCBind.Main", "in", "result")
    bind.addEntry("関数名", "RCBind")
    bind.save(Path.Combine(_dir, "bind.ifo"))
    writeSampleFlow("bind,4,bind.ifo")
    Dim nw As New VRPNetwork()
    Assert.True(nw.LoadVAPNetworkInfo(_dir))
    Assert.True(nw.GenScript(Nothing, _dir, 3))
    Dim links As New VRPNetLinks()
    Assert.True(links.LoadLinkInfoFile(Path.Combine(_dir, "ListOfIconLinkInfo.txt")))
    ' From key 1 the links reach 2 and 3, and 2 leads on to 3, so 3 is the only end.
    Assert.Equal({3}, links.SearchGoalKeys(1))
    Dim outPath As String = Path.Combine(_dir, "out", "flow.R")
    Directory.CreateDirectory(Path.GetDirectoryName(outPath))
    Assert.True(nw.WriteSctiptToFile(outPath))
    Assert.True(nw.CopyDataFilesToExportDir(Path.GetDirectoryName(outPath)))
    ' The data file is copied as name_key, the same name the script's rdataFile argument uses.
    Assert.Equal("data", File.ReadAllText(Path.Combine(_dir, "out", "d_1.RData")))

    ' Code page 932 matches the Japanese comments in the script; blank and "# *" banner lines are
    ' dropped, while the tab-indented user script markers stay.
    Dim lines() As String = File.ReadAllLines(outPath, Text.Encoding.GetEncoding(932)).Where(Function(l) l <> "" AndAlso Not l.StartsWith("# *")).ToArray()
    ' Only the script icon gets a function; calls run d, sort, bind, then s, and s's arguments
    ' follow link order a, b, c even though s declares only a and b.
    Assert.Equal({"#  VRP専用スクリプトロード", "library(VRP)", "#  関数定義部",
                  "# ---------------------------------", "#  RScript (s)", "# ---------------------------------",
                  "vrp.RScript3 = function(a, b) {", vbTab & "# **** user script start ****", vbTab & "out <- rbind(a, b)",
                  vbTab & "# **** user script end ****", vbTab & "output=list()", vbTab & "output[[""out""]] = out", vbTab & "output", "}",
                  "#  実行部",
                  "# d", "vrp1 = vrp.RData(rdataFile=""d_1.RData"")",
                  "# sort", "vrp2 = vrp.Sort(x=vrp1[[""data""]], TRUE)",
                  "# bind", "vrp4 = vrp.RCBind(list())",
                  "# s", "vrp3 = vrp.RScript3(vrp2[[""result""]], vrp1[[""data""]], vrp4[[""result""]])",
                  "print(""result is stored in vrp3"")"}, lines)
  End Sub

  <Fact>
  Public Sub GenScriptRejectsUnsetAndNonExportableIcons()
    writeSampleFlow("view,6,view.ifo")
    Flow.icon("p:VRPProcIconR2VAP.Main", "in", "").save(Path.Combine(_dir, "view.ifo"))
    Dim shown As New List(Of String)
    Dim nw As New VRPNetwork()
    Assert.True(nw.LoadVAPNetworkInfo(_dir))
    ' Here the link from key 4 names no listed icon; GenScript fails and shows exactly one error
    ' box.
    Flow.answerDialogs(_dir, shown, Sub() Assert.False(nw.GenScript(Nothing, _dir, 3)))
    Assert.Equal("エラー", shown.Single())

    ' Now the R2VAP icon file is listed as key 4, feeding s's c, and a link from the no longer
    ' listed key 6 is added; GenScript again fails with one error box.
    File.AppendAllText(Path.Combine(_dir, "ListOfIconLinkInfo.txt"), "6,result,3,d" & vbCrLf)
    File.WriteAllText(Path.Combine(_dir, "iconNameListFile.txt"), File.ReadAllText(Path.Combine(_dir, "iconNameListFile.txt")).Replace("view,6,view.ifo", "bind,4,view.ifo"))
    nw = New VRPNetwork()
    Assert.True(nw.LoadVAPNetworkInfo(_dir))
    shown.Clear()
    Flow.answerDialogs(_dir, shown, Sub() Assert.False(nw.GenScript(Nothing, _dir, 3)))
    Assert.Equal("エラー", shown.Single())
  End Sub

End Class
