Imports System.IO
Imports System.Diagnostics
''' <summary>
''' VRPNet_iconlist.txtを読み込んで，JavaVRPのアイコン情報を格納する
''' </summary>
Public Class VRPNetIcon
    ''' <summary>
    ''' Icon key read from the icon list file. GetIconOf and the link list identify icons by this
    ''' value.
    ''' </summary>
    Private _key As Integer
    Private _name As String

    ''' <summary>
    ''' Port names in the order the ifo file lists them. GenScriptDef turns _inputs into the R
    ''' function's parameter list and _outputs into the names of the returned list, so this order
    ''' becomes the argument order.
    ''' </summary>
    Private _inputs As New List(Of String)
    Private _outputs As New List(Of String)

    Private _ifoPath As String
    Private _rdataPath As String
    ''' <summary>
    ''' Display name of the icon's RData file, built from the icon name and key. For example, name
    ''' "data" with key 5 gives "data_5.RData". Only loadIfo assigns it, and only for
    ''' "VRPProcIconRData" icons.
    ''' </summary>
    Private _dispRDataFile As String

    ''' <summary>
    ''' Both _dllName and _className come from the last part of the ifo "function" value in loadIfo.
    ''' They stay empty when that value is missing or has no colon or no dot. _dllName alone decides
    ''' the icon kind.
    ''' </summary>
    Private _dllName As String
    Private _className As String
    ''' <summary>
    ''' Icon kind flags. loadIfo resets all four before its Select Case, so they always describe the
    ''' most recently loaded ifo. _bVarInputIcon is only set together with _bProcIcon.
    ''' </summary>
    Private _bProcIcon As Boolean
    Private _bRScriptIcon As Boolean
    Private _bRDataIcon As Boolean
    Private _bVarInputIcon As Boolean

    Private _ifo As New IFOFile
    Private _funcName As String
    Private _funcParamDescs As New List(Of String)

    ''' <summary>
    ''' Lines from the ifo "定義" entries. They form the body of the user R script, which GenScriptDef
    ''' wraps in a function.
    ''' </summary>
    Private _scriptBody As New List(Of String)
    Public Sub New(ByVal key As Integer, ByVal name As String)
        _key = key
        _name = name
        _bProcIcon = False
        _bRScriptIcon = False
        _bRDataIcon = False
        _bVarInputIcon = False
    End Sub
    Public Property Key() As Integer
        Get
            Return _key
        End Get
        Set(ByVal value As Integer)
            _key = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Sub AddInput(ByVal inName As String)
        _inputs.Add(inName)
    End Sub
    Public Function CountInputs() As Integer
        Return _inputs.Count
    End Function
    ''' <summary>
    ''' An index outside 0 to Count-1 returns Nothing instead of throwing, which GetOutput also
    ''' does.
    ''' </summary>
    Public Function GetInput(ByVal i As Integer) As String
        Dim nof As Integer = CountInputs()
        If i < 0 Or i >= nof Then
            Return Nothing
        Else
            Return _inputs(i)
        End If
    End Function
    Public Function GetInputs() As String()
        Dim nof As Integer = CountInputs()
        ' With no inputs, nof - 1 is -1, so the array is empty and the loop does not run. Callers
        ' get a new array, so changing it leaves _inputs untouched.
        Dim buf(nof - 1) As String
        For j As Integer = 0 To nof - 1
            buf(j) = _inputs(j)
        Next
        Return buf
    End Function
    Public Sub AddOutput(ByVal outName As String)
        _outputs.Add(outName)
    End Sub
    Public Function CountOutputs() As Integer
        Return _outputs.Count
    End Function
    Public Function GetOutput(ByVal i As Integer) As String
        Dim nof As Integer = CountOutputs()
        If i < 0 Or i >= nof Then
            Return Nothing
        Else
            Return _outputs(i)
        End If
    End Function
    Public Function GetOutputs() As String()
        Dim nof As Integer = CountOutputs()
        Dim buf(nof - 1) As String
        For j As Integer = 0 To nof - 1
            buf(j) = _outputs(j)
        Next
        Return buf
    End Function
    Public Property IfoPath() As String
        Get
            Return _ifoPath
        End Get
        Set(ByVal value As String)
            _ifoPath = value
        End Set
    End Property
    Public Property RDataPath() As String
        Get
            Return _rdataPath
        End Get
        Set(ByVal value As String)
            _rdataPath = value
        End Set
    End Property
    Public ReadOnly Property DispRDataFile() As String
        Get
            Return _dispRDataFile
        End Get
    End Property
    Public ReadOnly Property DLLName() As String
        Get
            Return _dllName
        End Get
    End Property
    Public ReadOnly Property ClassName() As String
        Get
            Return _className
        End Get
    End Property

    Public ReadOnly Property FuncName() As String
        Get
            Return _funcName
        End Get
    End Property

    ''' <summary>
    ''' Returns the icon's own list, not a copy. A later loadIfo clears and refills it.
    ''' </summary>
    Public ReadOnly Property FuncParamDescs() As List(Of String)
        Get
            Return _funcParamDescs
        End Get
    End Property
    ''' <summary>
    ''' Empty until GenScriptDef runs. Each call clears it first, so repeated calls never append
    ''' twice.
    ''' </summary>
    Private _scriptDef As New List(Of String)
    ''' <summary>
    ''' The function name uses the key argument, not _key. For example, key 3 with inputs x and y
    ''' and output z gives "vrp.RScript3 = function(x, y) {", then the tab-indented user lines,
    ''' "output=list()", output[["z"]] = z, "output" and "}".
    ''' </summary>
    Public Sub GenScriptDef(ByVal key As Short)
        _scriptDef.Clear()
        Dim funcname As String = String.Format("vrp.RScript{0}", key)
        Dim args As String = String.Join(", ", _inputs.ToArray)
        _scriptDef.Add(String.Format("{0} = function({1}) ", funcname, args) + "{")
        _scriptDef.Add(vbTab & "# **** user script start ****")
        For Each line As String In _scriptBody
            _scriptDef.Add(vbTab & line)
        Next
        _scriptDef.Add(vbTab & "# **** user script end ****")
        ' Each output port name must be an R variable assigned by the user script, because the
        ' next loop reads the variable of the same name into the list.
        _scriptDef.Add(vbTab & "output=list()")
        For i As Integer = 0 To _outputs.Count - 1
            _scriptDef.Add(vbTab & String.Format("output[[""{0}""]] = {0}", _outputs(i)))
        Next
        _scriptDef.Add(vbTab & "output")
        _scriptDef.Add("}") 'func
    End Sub
    Public ReadOnly Property ScriptDef() As List(Of String)
        Get
            Return _scriptDef
        End Get
    End Property

    ''' <summary>
    ''' True for process, RData and R script icons. Variable-input icons are already included,
    ''' because they are always process icons as well.
    ''' </summary>
    Public ReadOnly Property isVRPSrcExportIcon() As Boolean
        Get
            Return (_bProcIcon Or _bRDataIcon Or _bRScriptIcon)
        End Get
    End Property
    Public Property isProcIcon() As Boolean
        Get
            Return _bProcIcon
        End Get
        Set(ByVal value As Boolean)
            _bProcIcon = value
        End Set
    End Property
    Public Property isRScriptIcon() As Boolean
        Get
            Return _bRScriptIcon
        End Get
        Set(ByVal value As Boolean)
            _bRScriptIcon = value
        End Set
    End Property
    Public Property isRDataIcon() As Boolean
        Get
            Return _bRDataIcon
        End Get
        Set(ByVal value As Boolean)
            _bRDataIcon = value
        End Set
    End Property
    Public Property isVarInputIcon() As Boolean
        Get
            Return _bVarInputIcon
        End Get
        Set(ByVal value As Boolean)
            _bVarInputIcon = value
        End Set
    End Property

    ''' <summary>
    ''' ifoファイルを読み込む
    ''' </summary>
    ''' <param name="ifoPath">ifoパス</param>
    ''' <returns>
    ''' 成功したらtrue,失敗したらfalseを返す
    ''' </returns>
    Public Function loadIfo(ByVal ifoPath As String) As Boolean
        ' On failure this returns before any field is changed, so the icon keeps the paths, ports
        ' and flags it had before.
        If _ifo.load(ifoPath) = False Then
            VRPLog.file.errLn(String.Format("[VRPNetIcon.loadIfo] Failed to load ifo file ({0})", ifoPath))
            Return False '<-------
        End If
        _ifoPath = ifoPath
        _dllName = ""
        _className = ""
        '関数名＝"DLL名.Class:アセンブリ"
        Dim values As IFOValues = Nothing

        values = _ifo.getValues("function", False)

        If values IsNot Nothing AndAlso values.count > 0 Then
            ' Only the part after the last colon counts, split on dots. For example,
            ' "x:y:VRPProcIconSort.Main" gives tokens2 = {"VRPProcIconSort", "Main"}, so the DLL
            ' name is VRPProcIconSort and the class is Main. Any further dotted parts are ignored.
            Dim tokens() As String = values(0, False).Split(New Char() {":"c})
            Dim count As Integer = tokens.Length
            If count >= 2 Then
                Dim tokens2() As String = tokens(count - 1).Split(New Char() {"."c})
                If tokens2.Length >= 2 Then
                    _dllName = tokens2(0)
                    _className = tokens2(1)
                End If
            End If
        End If

        If VRPLog.file.debugOn Then
            VRPLog.file.printLn(String.Format("[VRPNetIcon.loadIfo] DLLName={0}, ClassName={1}", _
                _dllName, _className))
        End If

        '入力テーブル名
        _inputs.Clear()
        ' Each list is cleared before it is filled, so reloading an icon replaces its ports
        ' instead of adding to them.
        values = _ifo.getValues("入力テーブル名", False)
        If values IsNot Nothing Then
            For i As Integer = 0 To values.count - 1
                AddInput(values(i, False))
            Next
        End If

        '出力テーブル名
        _outputs.Clear()
        values = _ifo.getValues("出力テーブル名", False)
        If values IsNot Nothing Then
            For i As Integer = 0 To values.count - 1
                AddOutput(values(i, False))
            Next
        End If

        '関数名
        values = _ifo.getValues("関数名", False)
        If values Is Nothing Then
            _funcName = ""
        Else
            ' Only the first "関数名" entry is used.
            _funcName = values(0, False)
        End If

        '引数説明のために追加されたパラメータの説明
        _funcParamDescs.Clear()
        values = _ifo.getValues("VRPParamDescription", False)
        If values IsNot Nothing Then
            For i As Integer = 0 To values.count - 1
                _funcParamDescs.Add(values(i, False))
            Next
        End If

        '定義
        _scriptBody.Clear()
        values = _ifo.getValues("定義", False)
        If values IsNot Nothing Then
            For i As Integer = 0 To values.count - 1
                _scriptBody.Add(values(i, False))
            Next
        End If

        'Icon種別
        _rdataPath = ""
        ' The flags and _rdataPath are reset here, so an icon reloaded with a different ifo keeps
        ' no kind from its previous one.
        Me.isProcIcon = False
        Me.isRScriptIcon = False
        Me.isRDataIcon = False
        Me.isVarInputIcon = False
        Select Case _dllName
            Case "VRPProcIconRData"
                Me.isRDataIcon = True
                ' The RData path is derived from the ifo path by FileUtils.ChangeFileExt, so the
                ' data file is expected next to its ifo file.
                _rdataPath = FileUtils.ChangeFileExt(ifoPath, "ifo", "RData")
                _dispRDataFile = String.Format("{0}_{1}.RData", _name, _key)
            Case "VRPScript"
                Me.isRScriptIcon = True
            ' The empty branch leaves "VRPProcIconR2VAP" with no kind flag at all. Without it, the
            ' prefix test under Case Else would mark it as a process icon.
            Case "VRPProcIconR2VAP"
            Case Else
                'if the icon is vrp process icon, set true
                'later than "VRPProcIcon??" should be extracted by characters.
                If Me.DLLName.Length >= "VRPProcIcon".Length Then
                    If Me.DLLName.Substring(0, "VRPProcIcon".Length) = "VRPProcIcon" Then
                        Me.isProcIcon = True
                        ' This DLL is the only one that also gets the variable-input flag.
                        If Me.DLLName = "VRPProcIconXRRCBind" Then
                            Me.isVarInputIcon = True
                        End If
                    End If
                End If
        End Select

        Return True
    End Function
End Class 'VRPNetIcon

''' <summary>
''' VRPNet_iconlist.txtを読み込んで，JavaVRPのアイコン情報を格納する
''' </summary>
Public Class VRPNetIcons
    Private _iconInfos As New List(Of VRPNetIcon)
    Public Sub New()
    End Sub
    Public Sub Clear()
        _iconInfos.Clear()
    End Sub
    Public Sub Add(ByVal iconInfo As VRPNetIcon)
        _iconInfos.Add(iconInfo)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return _iconInfos.Count
        End Get
    End Property
    ''' <summary>
    ''' Index outside 0 to Count-1 returns Nothing.
    ''' </summary>
    Public Function GetIconInfo(ByVal i As Integer) As VRPNetIcon
        If i < 0 Or i >= Count Then Return Nothing
        Return _iconInfos(i)
    End Function
    ''' <summary>
    ''' Linear search that returns the first icon with this key, so a duplicated key hides the later
    ''' icons. Returns Nothing when no icon has the key.
    ''' </summary>
    Public Function GetIconOf(ByVal key As Integer) As VRPNetIcon
        For i As Integer = 0 To _iconInfos.Count - 1
            Dim icon As VRPNetIcon = _iconInfos(i)
            If icon.Key = key Then
                Return icon
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' 指定されたアイコンキー配列に含まれるRScriptDefアイコンのアイコンキーを返す
    ''' </summary>
    ''' <param name="keys">アイコンキー配列</param>
    ''' <returns>RScriptDefアイコンのアイコンキー配列</returns>
    ''' <remarks>引数を与えない呼び出しの場合，定義されてる全てのアイコンを対象にする</remarks>
    Public Function GetDefIconKeys(Optional ByVal keys As List(Of Integer) = Nothing) As List(Of Integer)
        ' With keys given, the result follows their order, keeps duplicates and silently drops
        ' keys with no icon.
        Dim dest As New List(Of Integer)
        If keys Is Nothing Then
            For i As Integer = 0 To _iconInfos.Count - 1
                Dim icon As VRPNetIcon = _iconInfos(i)
                If icon.isRScriptIcon Then dest.Add(icon.Key)
            Next
        Else
            For Each iconKey As Integer In keys
                Dim icon As VRPNetIcon = GetIconOf(iconKey)
                If icon IsNot Nothing AndAlso icon.isRScriptIcon Then dest.Add(icon.Key)
            Next
        End If
        Return dest
    End Function
    ''' <summary>
    ''' VRPNet_iconlist.txt
    ''' </summary>
    Public Function LoadIconInfoFile(ByVal iconListPath As String, ByVal sysProcSpecPath As String, ByVal ifoBaseDir As String) As Boolean
        ' Each record is read with commas as delimiters. Spaces inside fields are kept because
        ' TrimWhiteSpace is off.
        Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(iconListPath, System.Text.Encoding.GetEncoding(932))
            With parser
                .SetDelimiters(New String() {","})
                .TrimWhiteSpace = False
                Dim icon As VRPNetIcon
                Dim fields() As String
                Dim key, name, dataPath, ifoPath, ext As String
                Dim lineNo As Integer = 0
                Do While Not (.EndOfData)
                    Try
                        fields = .ReadFields()
                        lineNo += 1
                        ' The first record is a header and is skipped. Only records with exactly
                        ' three fields (name, key, data path) are used; others are ignored without
                        ' error.
                        If lineNo > 1 AndAlso fields.Length = 3 Then
                            name = fields(0)
                            key = fields(1)
                            dataPath = fields(2)
                            ext = Path.GetExtension(dataPath)

                            VRPLog.file.printLn(String.Format("[LoadIconInfoFile] dataPath=({0}), ext=({1})", _
                                dataPath, ext))

                            '行末尾がifoならば，読み込んで追加する
                            If ext = ".ifo" Then
                                ' Only data paths ending in ".ifo", compared case-sensitively,
                                ' create an icon; other records are logged and skipped.
                                ' Path.Combine returns dataPath unchanged when it is already
                                ' rooted.
                                ifoPath = Path.Combine(ifoBaseDir, dataPath)
                                icon = New VRPNetIcon(CInt(key), name)
                                VRPLog.file.printLn(String.Format("loading {0}", _
                                    ifoPath))
                                ' The first ifo that fails to load stops the whole load with
                                ' False. Icons added before it stay in _iconInfos.
                                If icon.loadIfo(ifoPath) = False Then
                                    VRPLog.file.errLn(String.Format("ifo load error ({0})", _
                                        ifoPath))
                                    Return False
                                Else
                                    _iconInfos.Add(icon)
                                End If
                            End If
                        End If
                    Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                        ' A line the parser cannot split ends the load with False, again keeping
                        ' icons already added.
                        Return False '<-- an error
                    End Try
                Loop
            End With
        End Using
        Return True
    End Function

    Public Sub Print()
        Dim nof As Integer = _iconInfos.Count
        For i As Integer = 0 To nof - 1
            Dim icon As VRPNetIcon = _iconInfos(i)
            VRPLog.file.printLn(String.Format("{0}", _
                icon.Name))
            VRPLog.file.printLn(String.Format("{0}IconKey={1}", _
                vbTab, icon.Key))

            VRPLog.file.print(String.Format("{0}Inputs=( ", _
                vbTab))
            For j As Integer = 0 To icon.CountInputs - 1
                Dim s As String = icon.GetInput(j)
                VRPLog.file.print(s & " ")
            Next
            VRPLog.file.printLn(")")

            VRPLog.file.print(String.Format("{0}Outputs=( ", _
                vbTab))
            For j As Integer = 0 To icon.CountOutputs - 1
                Dim s As String = icon.GetOutput(j)
                VRPLog.file.print(s & " ")
            Next
            VRPLog.file.printLn(")")

            VRPLog.file.printLn(String.Format("{0}ifoFile=({1}) ", _
                vbTab, icon.IfoPath))
            VRPLog.file.printLn(String.Format("{0}dataFile=({1}) ", _
                vbTab, icon.RDataPath))
        Next
    End Sub        '!Print
End Class       'VRPNetIcons
