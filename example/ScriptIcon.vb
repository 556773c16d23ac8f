''' <summary>
''' Sample icon: an R-script icon. Its ifo holds function=...:VRPScript.Main, the input and output
''' table names and its R lines under 定義.
''' </summary>
Public Class ScriptIcon
  Inherits BaseVRPIcon

  ''' <summary>
  ''' The base call comes first because getIfoPath() is used right after; the data object only
  ''' records the path here and reads the file in its init.
  ''' </summary>
  Public Overrides Sub initSet(ByVal vmsObj As Object)
    MyBase.initSet(vmsObj)
    _data = New ScriptIconData(getIfoPath())
  End Sub

  Protected Overrides Function getIconImageName() As String
    Return "VRPScript.png"
  End Function

  Protected Overrides Function getHelpContext() As String
    Return "VRPScript"
  End Function

  '' 戻り値 (0) キー, (1) 値
  Public Overrides Function XGetIfoValues(ByRef args() As Object) As Object()
    ' The ifo is read again on each call, so the values returned follow the file as it is now.
    Dim data As ScriptIconData = CType(_data, ScriptIconData)
    data.loadFromIfo(getIfoPath())
    Return New Object() {ScriptIconData.KEYS, data.getValues()}
  End Function

  '' args(1) キー, args(2) 値
  Public Overrides Function XPutIfoValues(ByRef args() As Object) As Object()
    Dim data As ScriptIconData = CType(_data, ScriptIconData)
    ' The new values are saved straight to the ifo, and the answer is built from memory in the
    ' same shape as XGetIfoValues gives.
    data.putValues(CType(args(1), String()), CType(args(2), String()))
    data.saveToIfo(getIfoPath(), _ru)
    Return New Object() {ScriptIconData.KEYS, data.getValues()}
  End Function
End Class

Public Class ScriptIconData
  Inherits BaseVRPIconData

  ''' <summary>
  ''' getValues returns its three strings in this order: the inputs and outputs comma-joined, and
  ''' the script joined with line feeds.
  ''' </summary>
  Public Shared ReadOnly KEYS() As String = {"入力テーブル名", "出力テーブル名", "定義"}

  Private _ifoPath As String
  Private _function As String = "VRPScript.dll:VRPScript.Main"
  Private _inNames As New List(Of String)
  Private _outNames As New List(Of String)
  Private _script As New List(Of String)

  Public Sub New(ByVal ifoPath As String)
    _ifoPath = ifoPath
  End Sub

  Public Overrides Sub init()
    setDefaultValues()
    ' If the ifo is missing or unreadable, loadFromIfo returns False. That return value is
    ' ignored, so the defaults stay: input input, output result, script result <- input.
    loadFromIfo(_ifoPath)
    _vars = New IconVars()
    ' 「入力テーブル名=」は空の名前ひとつとして読まれる
    For Each n As String In _inNames
      If n <> "" Then _vars.i.addVar(n)
    Next
    For Each n As String In _outNames
      If n <> "" Then _vars.o.addVar(n)
    Next
  End Sub

  ''' <summary>
  ''' _function is not reset here and keeps whatever value it already holds.
  ''' </summary>
  Public Overrides Sub setDefaultValues()
    _inNames = New List(Of String)({"input"})
    _outNames = New List(Of String)({"result"})
    _script = New List(Of String)({"result <- input"})
  End Sub

  Public Overrides Function loadFromIfo(ByVal ifoPath As String) As Boolean
    Dim ifo As New IFOFile
    If Not ifo.load(ifoPath) Then Return False
    setStrValue(_function, ifo.getValues("function"))
    setStrValues(_inNames, ifo.getValues(KEYS(0)))
    setStrValues(_outNames, ifo.getValues(KEYS(1)))
    setStrValues(_script, ifo.getValues(KEYS(2)))
    Return True
  End Function

  Public Overrides Function saveToIfo(ByVal ifoPath As String, ByVal ru As RUtils) As Boolean
    Dim ifo As New IFOFile
    ifo.addEntry("function", _function)
    ifo.addEntry(KEYS(0), _inNames.ToArray())
    ifo.addEntry(KEYS(1), _outNames.ToArray())
    ifo.addEntry(KEYS(2), _script.ToArray(), True)
    Return ifo.save(ifoPath, "VRPScript")
  End Function

  Public Overrides Function genFuncCallScript() As String
    ' The trailing NL ends the last script line, so appended text starts on a new line.
    Return String.Join(NL, _script) & NL
  End Function

  Public Function getValues() As String()
    ' Inputs a and b give a,b; two script lines are joined by one line feed.
    Return {String.Join(",", _inNames), String.Join(",", _outNames), String.Join(vbLf, _script)}
  End Function

  Public Sub putValues(ByVal keys() As String, ByVal values() As String)
    ' values(i) is read for each keys(i), so values must be at least as long as keys.
    For i As Integer = 0 To keys.Length - 1
      Select Case keys(i)
        Case KEYS(0) : _inNames = New List(Of String)(values(i).Split(","c))
        Case KEYS(1) : _outNames = New List(Of String)(values(i).Split(","c))
        Case KEYS(2) : _script = New List(Of String)(values(i).Split(ControlChars.Lf))
      End Select
    Next
  End Sub
End Class
