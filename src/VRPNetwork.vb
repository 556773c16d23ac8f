Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Keeps the loaded icon and link tables, the generated script lines and the data-file list in
''' fields, so the public methods must run in order: ExportPrjFlow, then LoadVAPNetworkInfo,
''' then GenScript, then WriteSctiptToFile and CopyDataFilesToExportDir. GenScript appends to
''' _script without clearing it, so an instance holds the lines of every GenScript call made on
''' it.
''' </summary>
Public Class VRPNetwork
    ''' <summary>
    ''' R library file name; within this class it is read only by CopyVRPlibToExportDir, which
    ''' copies it from the registry-given library folder.
    ''' </summary>
    Public Const VRP_LIB_FILE As String = "VRPlib.R"
    ''' <summary>
    ''' Joined to the host's user root by GetUserPrefPath to give the preference path handed to
    ''' the export dialog.
    ''' </summary>
    Public Const VRP_USER_PREF As String = "vrpPref.txt"

    ''' <summary>
    ''' These three paths are set by LoadVAPNetworkInfo from the exported flow folder and stay
    ''' set afterwards.
    ''' </summary>
    Private _iconListPath As String = ""
    Private _LinkInfoPath As String = ""
    Private _sysProcCallSpecPath As String = ""

    ''' <summary>
    ''' Filled by LoadIconInfoFile; GenScript looks icons up here by key, and a key with no
    ''' entry counts as an icon whose parameters were never set.
    ''' </summary>
    Private _iconInfos As New VRPNetIcons()
    ''' <summary>
    ''' Filled by LoadLinkInfoFile; supplies both the level ordering (CalcFlow) and the wiring
    ''' of each icon's inputs to other icons' outputs.
    ''' </summary>
    Private _linkInfos As New VRPNetLinks()

    ''' <summary>
    ''' Lines of the R script in output order, built by GenScript and written unchanged by
    ''' WriteSctiptToFile.
    ''' </summary>
    Private _script As New List(Of String)
    ''' <summary>
    ''' Data files referenced by RData icons, collected while the execution section is generated
    ''' and copied next to the script afterwards.
    ''' </summary>
    Private _rdataPairs As New List(Of RDataPair)

    ''' <summary>
    ''' Runs the whole export in a fixed order: dialog, folder check, overwrite prompt, flow
    ''' export to a temp folder, loading, generation, writing, data copy, temp cleanup.
    ''' exportedRScriptPath is assigned only after the script file has been written. vmsObj is
    ''' late bound, so its methods are resolved at run time.
    ''' </summary>
    Public Function ExportPrjFlowToRScript(ByVal vmsObj As Object, ByRef exportedRScriptPath As String) As Boolean
        Dim dirSelectForm As RSrcExportForm = Nothing
        Dim exportedPrjFlowDir As String = ""
        Try
            dirSelectForm = New RSrcExportForm()
            ' The preference path is an empty string when the host's user root cannot be read.
            dirSelectForm.Init(GetUserPrefPath(vmsObj))

            ' Any result other than OK ends the export before anything is created or written
            ' on disk.
            If dirSelectForm.ShowDialog() <> DialogResult.OK Then Return False

            '***** Create directory if dosen't exist *****
            Dim exportDir As String = dirSelectForm.ExportDir
            ' The folder is created only after the user agrees; Cancel returns False with
            ' nothing changed.
            If Not System.IO.Directory.Exists(exportDir) Then
                'Create after confirming
                Dim dlgResult As DialogResult = MessageBox.Show(String.Format("フォルダ{0}が存在しません．作成しますか？", exportDir), "確認", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
                If dlgResult = DialogResult.Cancel Then Return False
                ' CreateDirectory also creates missing parent folders; the Exists test after
                ' it decides success.
                System.IO.Directory.CreateDirectory(exportDir)
                If Not System.IO.Directory.Exists(exportDir) Then
                    MessageBox.Show("フォルダが作成できませんでした", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                End If
            End If

            '***** Confirm overwrite (if file exists) *****
            Dim rscriptPath As String = System.IO.Path.Combine(exportDir, dirSelectForm.ExportFileName)
            ' This only asks; the existing file is actually replaced later, when
            ' WriteSctiptToFile opens it without append.
            If System.IO.File.Exists(rscriptPath) Then
                Dim dlgResult As DialogResult = MessageBox.Show(String.Format("出力先ファイル({0})はすでに存在します．上書きしますか？", dirSelectForm.ExportFileName), "確認", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
                If dlgResult = DialogResult.Cancel Then Return False
            End If

            '***** ProjectFlow export *****
            Dim goalIconKey As Integer = CInt(vmsObj.getMyIconKey())
            ' The key read just above is the goal icon: GenScript orders the flow back from it
            ' and the script's last line names its variable.
            ' Asks the host to dump the current flow into a new temp folder, whose path comes
            ' back through the ByRef argument.
            If Not ExportPrjFlow(vmsObj, exportedPrjFlowDir) Then
                vmsObj.printMsgToVMS("プロジェクトフローのエクスポートに失敗しました")
                Dim curSF As New StackFrame(True)
                VRPLog.file.errLn(String.Format("Failed to export prjFlow [{0}:{1}]", curSF.GetFileName(), curSF.GetFileLineNumber()))
                Return False
            End If

            '***** ProjectFlow load for generating script *****
            If Not LoadVAPNetworkInfo(exportedPrjFlowDir) Then
                ' Loading reads the list files written by the export just above; failure here
                ' means they were missing or unreadable.
                vmsObj.printMsgToVMS("プロジェクトフローのロードに失敗しました")
                Dim curSF As New StackFrame(True)
                VRPLog.file.errLn(String.Format("Failed to load Network info from exported prjFlow [{0}:{1}]", curSF.GetFileName(), curSF.GetFileLineNumber()))
                Return False
            End If

            ' GenScript shows its own message box when it rejects the flow, so the message
            ' below only adds a host-side note.
            If GenScript(vmsObj, exportedPrjFlowDir, goalIconKey) Then
                ' The script is written before data files are copied, so a write failure
                ' leaves the export folder without newly copied data.
                If Not WriteSctiptToFile(rscriptPath) Then
                    vmsObj.printMsgToVMS(String.Format("Rスクリプトを{0}に書き込めませんでした", rscriptPath))
                    Dim curSF As New StackFrame(True)
                    VRPLog.file.errLn(String.Format("Failed to write generated RScript to ({2}) [{0}:{1}]", curSF.GetFileName(), curSF.GetFileLineNumber(), rscriptPath))
                    Return False
                End If

                exportedRScriptPath = rscriptPath
                VRPLog.file.printLn(String.Format("Genereting RScript succeeded. ({0})", rscriptPath))

                ' Copies each RData file under the name the script uses, so the bare
                ' rdataFile= names resolve when the script runs from the export folder.
                If Not CopyDataFilesToExportDir(exportDir) Then
                    vmsObj.printMsgToVMS(String.Format("データファイルを{0}にコピーできませんでした", exportDir))
                    Return False
                End If

                Return True
            Else
                vmsObj.printMsgToVMS("Rスクリプトを生成できませんでした")
                Dim curSF As New StackFrame(True)
                VRPLog.file.errLn(String.Format("Failed to generate RScript [{0}:{1}]", curSF.GetFileName(), curSF.GetFileLineNumber()))
                Return False
            End If

        Catch ex As Exception
            ' Any unexpected exception is shown in full in a message box.
            MsgBox(ex.ToString())
        Finally
            If dirSelectForm IsNot Nothing Then dirSelectForm.Dispose()
            ' The temp folder is deleted recursively, together with all exported list
            ' files, whether the export succeeded or not.
            If exportedPrjFlowDir <> "" AndAlso Not VRPLog.file.debugOn Then
                '*** If debug mode is turned on, the exported prj_xxxx directory
                '*** is kept for debugging use. (Add it into the
                '*** zip file for problem analysis.)
                System.IO.Directory.Delete(exportedPrjFlowDir, True)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Has the host's project-flow form for the current icon export its icons into a fresh temp
    ''' folder named with the "rsxp" prefix. exportedDir is assigned only on success.
    ''' </summary>
    Public Function ExportPrjFlow(ByVal vmsObj As Object, ByRef exportedDir As String) As Boolean
        Try
            ' Without a host object there is no flow to export, so this logs and fails at
            ' once.
            If vmsObj Is Nothing Then
                Dim curSF As New StackFrame(True)
                VRPLog.file.errLn(String.Format("vmsObj is NULL. [{0}:{1}]", curSF.GetFileName(), curSF.GetFileLineNumber()))
                Return False
            End If

            '*** The following procedure is only for the newly developed version.
            '*** (1.3 or later)

            Dim outputDir As String = FileUtils.GetOneTempDir("rsxp")
            ' getVmsPrjFlow takes a Short key; CShort throws OverflowException for keys above
            ' 32767, which the Catch turns into False.
            Dim iconKey As Short = CShort(vmsObj.getMyIconKey())
            ' Nothing here means no flow form exists for the key, which ends at the final
            ' Return False.
            Dim prjFlowForm As Object = vmsObj.getVmsPrjFlow(iconKey)

            If prjFlowForm IsNot Nothing Then
                ' Late-bound call on the host form; it writes the list files that
                ' LoadVAPNetworkInfo reads.
                prjFlowForm.mnuPrjFlowExportIcon(outputDir)
                VRPLog.file.printLn(String.Format("prjFlow was exported to {0}", outputDir))
                exportedDir = outputDir
                Return True
            End If
        Catch ex As Exception
            Dim curSF As New StackFrame(True)
            VRPLog.file.errLn(String.Format("exportPrjFlow() failed. [{0}:{1}]", curSF.GetFileName(), curSF.GetFileLineNumber()))
            Return False
        End Try

        ' Reached only when no flow form was found.
        Return False
    End Function

    ''' <summary>
    ''' Builds the three fixed file names under baseDir by appending a backslash and name, then
    ''' loads icons before links and stops at the first failure.
    ''' </summary>
    Public Function LoadVAPNetworkInfo(ByVal baseDir As String) As Boolean
        _iconListPath = baseDir + "\iconNameListFile.txt"
        _LinkInfoPath = baseDir + "\ListOfIconLinkInfo.txt"
        _sysProcCallSpecPath = baseDir + "\sysProcCallSpec.txt"

        ' The icon loader gets the call-spec file and baseDir as well as the icon list.
        If Not _iconInfos.LoadIconInfoFile(_iconListPath, _sysProcCallSpecPath, baseDir) Then
            Return False
        End If

        If Not _linkInfos.LoadLinkInfoFile(_LinkInfoPath) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Dumps both loaded tables to the console for inspection.
    ''' </summary>
    Public Sub Print()
        Console.WriteLine("**** icon infos ****")
        _iconInfos.Print()

        Console.WriteLine("**** link infos ****")
        _linkInfos.Print()
    End Sub

    ''' <summary>
    ''' Emits a library header, orders icons by flow level, rejects the flow if any icon is
    ''' unconfigured or not exportable, then writes function definitions and one assignment per
    ''' icon. It returns False only from the two checks, each after its own message box.
    ''' </summary>
    Public Function GenScript(ByVal vmsObj As Object, ByVal baseDir As String, ByVal goalIconKey As Integer) As Boolean
        VRPLog.file.printLn(String.Format("baseDir={0}, goalIconKey={1}", baseDir, goalIconKey))
        _script.Add("# ****************************************")
        _script.Add("#  VRP専用スクリプトロード")
        _script.Add("# ****************************************")
        _script.Add("library(VRP)")
        _script.Add("")

        ' CalcFlow gives each icon reachable from the goal a level. The script runs only if
        ' every icon's inputs sit at higher levels than the icon itself.
        Dim flowData As FlowData = _linkInfos.CalcFlow(goalIconKey)
        Dim i As Integer, j As Integer, k As Integer

        Dim iconKeyOrder As New List(Of Integer)()
        Dim defIconKeyList As List(Of Integer)
        Dim undefIconKeyList As New List(Of Integer)()
        Dim keyList As List(Of Integer)
        Dim nonVRPSrcExportIcons As List(Of String)
        Dim maxLevel As Integer = flowData.GetMaxLevel()

        Dim depth As Integer = 0
        Dim cmt As String = ""

        '******************************************************
        '*** build iconKeyOrder
        '******************************************************
        Dim iconKey As Integer
        ' Highest level first, so with levels 2:{5}, 1:{3,4}, 0:{7} the order is 5, 3, 4, 7
        ' and each vrpN is assigned before later lines read it.
        For depth = maxLevel To 0 Step -1
            keyList = flowData.GetKeysByLevel(depth)
            For Each key As Integer In keyList
                iconKeyOrder.Add(key)
            Next
        Next

        '******************************************************
        '*** パラメータの設定されていないアイコンがないかを確認
        '******************************************************
        Dim icon As VRPNetIcon
        ' All unconfigured icons are collected before reporting, though the message does not
        ' list them.
        For i = 0 To iconKeyOrder.Count - 1
            iconKey = iconKeyOrder(i)
            icon = _iconInfos.GetIconOf(iconKey)

            If icon Is Nothing Then
                undefIconKeyList.Add(iconKey)
            End If
        Next

        If undefIconKeyList.Count > 0 Then
            MessageBox.Show("フロー中にパラメータの設定されていないアイコンがあります．処理フローを一度実行してから再度エクスポートしてください", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        '******************************************************
        '*** Rソースにエクスポート出来ないアイコンがないかを確認
        '******************************************************
        nonVRPSrcExportIcons = New List(Of String)()
        ' Every key here has an icon, because the previous check returned on any missing one;
        ' all non-exportable names are joined with ", " into one message.
        For i = 0 To iconKeyOrder.Count - 1
            Dim vrpSrcExportIconKey As Integer = iconKeyOrder(i)
            Dim vrpSrcExportIcon As VRPNetIcon = _iconInfos.GetIconOf(vrpSrcExportIconKey)
            If Not vrpSrcExportIcon.isVRPSrcExportIcon Then
                nonVRPSrcExportIcons.Add(vrpSrcExportIcon.Name)
            End If
        Next
        If nonVRPSrcExportIcons.Count > 0 Then
            Dim message As String = "フロー中にRソースエクスポートに対応していないアイコンがあります" + vbCrLf
            message += String.Format("({0})", String.Join(", ", nonVRPSrcExportIcons.ToArray()))
            MessageBox.Show(message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        ' GetDefIconKeys picks keys from the ordered list; only RScript icons among them
        ' produce definition lines below.
        defIconKeyList = _iconInfos.GetDefIconKeys(iconKeyOrder)
        '******************************************************
        '*** scriptDef
        '******************************************************
        If defIconKeyList.Count > 0 Then
            _script.Add("# ****************************************")
            _script.Add("#  関数定義部")
            _script.Add("# ****************************************")

            For Each defIconKey As Integer In defIconKeyList
                Dim defIcon As VRPNetIcon = _iconInfos.GetIconOf(defIconKey)
                If defIcon IsNot Nothing Then
                    VRPLog.file.printLn(String.Format("key={0}, funcName={1}, proc={2}, script={3}, data={4}", defIconKey, defIcon.FuncName,
                                   defIcon.isProcIcon, defIcon.isRScriptIcon, defIcon.isRDataIcon))
                    If defIcon.isRScriptIcon Then

                        _script.Add("# ---------------------------------")
                        _script.Add(String.Format("#  RScript ({0})", defIcon.Name))
                        _script.Add("# ---------------------------------")
                        ' Generates the body of vrp.RScript<key>, the function name the
                        ' execution section calls for this icon.
                        defIcon.GenScriptDef(CShort(defIconKey))
                        For Each defLine As String In defIcon.ScriptDef
                            _script.Add(defLine)
                        Next
                        _script.Add("")
                    End If
                End If
            Next
        End If

        '******************************************************
        '*** execute/calculate
        '******************************************************
        _script.Add("# ****************************************")
        _script.Add("#  実行部")
        _script.Add("# ****************************************")
        ' Cleared so the data-file list matches only this generation.
        _rdataPairs.Clear()
        k = iconKeyOrder.Count
        For i = 0 To k - 1
            Dim targetIconKey As Integer = iconKeyOrder(i)
            Dim targetIcon As VRPNetIcon = _iconInfos.GetIconOf(targetIconKey)
            If targetIcon IsNot Nothing Then
                _script.Add(String.Format("# {0}", targetIcon.Name))
                ' Each icon's result goes into an R variable vrp<key>; key 12 with FuncName
                ' "Filter" starts "vrp12 = vrp.Filter(".
                cmt = String.Format("vrp{0} = ", targetIconKey)
                If targetIcon.isProcIcon Then
                    cmt += String.Format("vrp.{0}", targetIcon.FuncName)
                ElseIf targetIcon.isRScriptIcon Then
                    cmt += String.Format("vrp.RScript{0}", targetIconKey)
                ElseIf targetIcon.isRDataIcon Then
                    cmt += String.Format("vrp.RData")
                End If
                cmt += "("

                ' RData icons take no inputs: the call names only the display file, and the
                ' real source path is kept for copying.
                If targetIcon.isRDataIcon Then
                    cmt += String.Format("rdataFile=""{0}""", targetIcon.DispRDataFile)

                    '*** 実行ディレクトリにコピーしておくデータファイルのリストを作成
                    _rdataPairs.Add(New RDataPair(targetIcon.RDataPath, targetIcon.DispRDataFile))

                Else
                    ' Variable-input icons receive all their inputs as one positional
                    ' list(...).
                    If targetIcon.isVarInputIcon Then
                        cmt += "list("
                    End If

                    ' For each input name, GetFromOf finds the linked source key and output
                    ' name; inputs without a link are left out.
                    Dim toNames As List(Of String) = _linkInfos.GetToNamesByToKey(targetIconKey)

                    For j = 0 To toNames.Count - 1
                        Dim fromKey As Integer = 0
                        Dim fromName As String = ""
                        If _linkInfos.GetFromOf(targetIconKey, toNames(j), fromKey, fromName) Then ' return that is related fromKey and output
                            ' Inputs x from key 3 output "data" and y from key 4 output
                            ' "model" give positional vrp3[["data"]], vrp4[["model"]] for
                            ' RScript or list icons, and x=vrp3[["data"]], y=vrp4[["model"]]
                            ' for the rest.
                            If targetIcon.isRScriptIcon OrElse targetIcon.isVarInputIcon Then
                                cmt += String.Format("vrp{0}[[""{1}""]]", fromKey, fromName)
                            Else
                                cmt += String.Format("{0}=vrp{1}[[""{2}""]]", toNames(j), fromKey, fromName)
                            End If
                            If j <> toNames.Count - 1 Then
                                cmt += ", "
                            End If
                        End If
                    Next

                    If targetIcon.isVarInputIcon Then
                        cmt += ")"
                    End If

                    ' Only process icons append fixed parameters, taken as ready-made strings
                    ' after the inputs.
                    If targetIcon.isProcIcon Then
                        If targetIcon.FuncParamDescs.Count > 0 Then
                            If Not cmt.EndsWith("(") Then cmt += ", "
                            cmt += String.Join(", ", targetIcon.FuncParamDescs.ToArray())
                        End If
                    End If

                End If

                cmt += ")"
                _script.Add(cmt)

                ' ClassName picks a plotting call for known model classes; it is emitted
                ' commented out beneath a hint line, and other classes get none because cmt is
                ' emptied.
                Dim uname As String = targetIcon.ClassName
                Select Case uname
                    Case ("RHClust")
                        cmt = String.Format("vrp.plotModel(vrp{0}$resultHclust, ""hclust"")", targetIconKey)
                    Case ("RPrcomp")
                        cmt = String.Format("vrp.plotModel(vrp{0}$resultPrcomp, ""prcomp"")", targetIconKey)
                    Case ("RCorresp")
                        cmt = String.Format("vrp.plotModel(vrp{0}$resultCorresp, ""Corresp"")", targetIconKey)
                    Case ("RDecisionTree")
                        cmt = String.Format("vrp.plotModel(vrp{0}$resultModel, ""rpart"", type=1, extra=104)", targetIconKey)
                    Case ("RLinearModel")
                        cmt = String.Format("vrp.plotModel(vrp{0}$resultModel, ""linear"")", targetIconKey)
                    Case ("RMultinomialLogistic")
                        cmt = String.Format("vrp.plotModel(vrp{0}$resultModel, ""MultinomialLogistic"")", targetIconKey)
                    Case ("XRElasticNet")
                        cmt = String.Format("vrp.plotModel(vrp{0}$resultModel, ""glmnet"")", targetIconKey)
                    Case ("XRPls")
                        cmt = String.Format("vrp.plotModel(vrp{0}$resultModel, ""pls"")", targetIconKey)
                    Case ("XRSurvNpFit")
                        cmt = String.Format("vrp.plotModel(vrp{0}$resultModel, ""survfit"")", targetIconKey)
                    Case Else
                        cmt = ""
                End Select

                If Not String.IsNullOrEmpty(cmt) Then
                    _script.Add("# グラフのプロットが必要な場合は下の行のコメントを外してください")
                    _script.Add("#" + cmt)
                End If

            End If
        Next

        _script.Add("")
        ' The script ends by naming the goal icon's variable, which holds the final result.
        _script.Add(String.Format("print(""result is stored in vrp{0}"")", goalIconKey))

        Return True
    End Function

    Public Function WriteSctiptToFile(ByVal outScriptPath As String) As Boolean
        ' An empty line list counts as success, and no file is created or replaced.
        If _script Is Nothing Or _script.Count = 0 Then Return True

        Try
            ' Append False truncates an existing file; the fixed code page passed to
            ' GetEncoding replaces StreamWriter's default UTF-8 for the Japanese comments.
            Using writer = New IO.StreamWriter(outScriptPath, False, System.Text.Encoding.GetEncoding(932))
                Dim lineCnt As Integer = _script.Count
                For i As Integer = 0 To lineCnt - 1
                    writer.WriteLine(_script(i))
                Next

                writer.Close()
            End Using

        Catch ex As Exception
            VRPLog.file.errLn(ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Overwrites existing files and stops at the first failing copy, keeping files already
    ''' copied. Two RData icons with the same display name end with the later one's file in
    ''' place.
    ''' </summary>
    Public Function CopyDataFilesToExportDir(ByVal exportDir As String) As Boolean
        For Each rdataPair As RDataPair In _rdataPairs
            Dim srcPath As String = rdataPair.RDataPath
            Dim dstPath As String = System.IO.Path.Combine(exportDir, rdataPair.DispRDataFile)
            Try
                System.IO.File.Copy(srcPath, dstPath, True)
            Catch ex As Exception
                VRPLog.file.errLn(ex.Message)
                Return False
            End Try
        Next

        Return True
    End Function

    Public Function CopyVRPlibToExportDir(ByVal exportDir As String) As Boolean
        Dim srcPath As String = System.IO.Path.Combine(RegInfo.getVRPLibDir(), VRP_LIB_FILE)
        Dim dstPath As String = System.IO.Path.Combine(exportDir, VRP_LIB_FILE)
        Try
            System.IO.File.Copy(srcPath, dstPath, True)
        Catch ex As Exception
            VRPLog.file.errLn(ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Gives the preference file path under the host's user root, e.g. D:\vmsuser becomes
    ''' D:\vmsuser\vrpPref.txt, or an empty string if the late-bound systemUserRoot call throws.
    ''' </summary>
    Private Function GetUserPrefPath(ByVal vmsObj As Object) As String
        Dim userPrefPath As String
        Dim vmsUserDir As String

        Try
            vmsUserDir = vmsObj.systemUserRoot().ToString()
        Catch ex As Exception
            Return ""
        End Try

        userPrefPath = System.IO.Path.Combine(vmsUserDir, VRP_USER_PREF)
        Return userPrefPath
    End Function

End Class

''' <summary>
''' Pairs an RData icon's source file with the name the generated script uses for it; the copy
''' writes the first to the second inside the export folder.
''' </summary>
Friend Class RDataPair
    Public RDataPath As String
    Public DispRDataFile As String

    Public Sub New(ByVal _rdataPath As String, ByVal _dispRDataFile As String)
        RDataPath = _rdataPath
        DispRDataFile = _dispRDataFile
    End Sub
End Class
