Imports System.IO.File

''' <summary>
''' Describes one variable of an analysis icon: its name, the data files holding its value, and,
''' for an input, the parent icon and output it comes from.
''' </summary>
Public Class VarInfo
  ' 変数名
  Private _name As String

  ' 変数値ファイル(vdt)パス
  Private _vdtPath As String
  ' 変数値ファイル(rdata)パス
  Private _rdataPath As String

  ' 親コネクタキー
  Private _parentKey As Short
  ' 親VRPオブジェクトID
  Private _parentRID As Integer
  ' 親RオブジェクトOutVarName
  Private _parentOutVarName As String

  'コンストラクタ３種
  Public Sub New()
  End Sub
  Public Sub New(ByVal name As String)
    _name = name
  End Sub
  ''' <summary>
  ''' Copies only the name and the two paths, leaving parent key, ID and output name at their
  ''' defaults. A Nothing source gives empty strings rather than Nothing.
  ''' </summary>
  Public Sub New(ByRef o As VarInfo)
    If o IsNot Nothing Then
      _name = o._name
      _vdtPath = o._vdtPath
      _rdataPath = o._rdataPath
    Else
      _name = ""
      _vdtPath = ""
      _rdataPath = ""
    End If
  End Sub

  ' 変数名
  Public Property name() As String
    Get
      Return _name
    End Get
    Set(ByVal value As String)
      _name = value
    End Set
  End Property

  ' 変数値ファイル(vdt)パス
  Public Property vdtPath() As String
    Get
      Return _vdtPath
    End Get
    Set(ByVal value As String)
      ' Every set also recomputes _rdataPath from the new path through FileUtils.ChangeFileExt,
      ' so a custom rdata path must be set after vdtPath or it is overwritten.
      _vdtPath = value
      ' rdataファイルパスを同時に設定する
      _rdataPath = FileUtils.ChangeFileExt(_vdtPath, "vdt", "rdata")
    End Set
  End Property

  ' 変数値ファイル(rdata)パス
  Public Property rdataPath() As String
    Get
      Return _rdataPath
    End Get
    Set(ByVal value As String)
      _rdataPath = value
    End Set
  End Property

  ' 親コネクタキー
  Public Property parentKey() As Integer
    Get
      Return _parentKey
    End Get
    Set(ByVal value As Integer)
      ' The backing field is a Short, so assigning a value outside -32768 to 32767 raises an
      ' OverflowException.
      _parentKey = value
    End Set
  End Property

  ' 親VRPオブジェクトID
  Public Property parentRID() As Integer
    Get
      Return _parentRID
    End Get
    Set(ByVal value As Integer)
      _parentRID = value
    End Set
  End Property

  ' 親VRPオブジェクト名
  Public ReadOnly Property parentRObjName() As String
    Get
      ' For example, parentRID 5 gives vrp5. This follows the same pattern as IconVars.RObjName,
      ' so the two must stay in step.
      Return String.Format("vrp{0}", _parentRID)
    End Get
  End Property

  ' 親RオブジェクトOutVarName
  Public Property parentOutVarName() As String
    Get
      Return _parentOutVarName
    End Get
    Set(ByVal value As String)
      _parentOutVarName = value
    End Set
  End Property

  ' 親VRPオブジェクト名オブジェクトOutVarName
  Public ReadOnly Property parentRObjOutVarName() As String
    Get
      ' Builds R's list-element syntax: parentRID 5 with parentOutVarName result gives
      ' vrp5[["result"]].
      Return String.Format("{0}[[""{1}""]]", parentRObjName, _parentOutVarName)
    End Get
  End Property

  Public ReadOnly Property rdataExists() As Boolean
    Get
      ' File.Exists returns False for a Nothing or empty path, so this is False until a path is
      ' set.
      Return Exists(_rdataPath)
    End Get
  End Property

  ''' <summary>
  ''' Sets both fields directly, bypassing the vdtPath setter. Key 3 and name result give
  ''' vdmNode3.result.vdt and vdmNode3.result.RData, joined to workDir by FileUtils.CombinePath.
  ''' </summary>
  Public Sub GenFilePathFromOutVarName(ByVal workDir As String, ByVal key As Short)
    Dim localName As String = String.Format("vdmNode{0}.{1}", key, _name)
    _vdtPath = FileUtils.CombinePath(workDir, String.Format("{0}.vdt", localName))
    _rdataPath = FileUtils.CombinePath(workDir, String.Format("{0}.RData", localName))
  End Sub

End Class

''' <summary>
''' Holds the ordered variables on one side of an icon, plus a flag telling callers whether
''' entries may be added or removed.
''' </summary>
Public Class VarInfos
  '変数リスト
  Private _varInfos As List(Of VarInfo) = New List(Of VarInfo)
  '追加／削除 可／否
  Private _changable As Boolean = False


  Public Sub New()
  End Sub

  ''' <summary>
  ''' Each VarInfo is copied through its copy constructor, so parent fields are not carried over.
  ''' A Nothing source leaves an empty list with changable False.
  ''' </summary>
  Public Sub New(ByRef o As VarInfos)
    If o IsNot Nothing Then
      Dim i As Integer
      For i = 0 To o._varInfos.Count - 1
        _varInfos.Add(New VarInfo(o._varInfos(i)))
      Next
      _changable = o._changable
    End If
  End Sub

  'すべてクリア
  Public Sub clear()
    _varInfos.Clear()
  End Sub

  ' 追加／削除 可／否
  Public Property changable() As Boolean
    Get
      ' The flag is only stored; addVar and clear don't consult it.
      Return Me._changable
    End Get
    Set(ByVal value As Boolean)
      Me._changable = value
    End Set
  End Property

  Public Sub addVar(ByVal v As VarInfo)
    _varInfos.Add(v)
  End Sub

  Public Sub addVar(ByVal name As String)
    _varInfos.Add(New VarInfo(name))
  End Sub

  Public ReadOnly Property count() As Integer
    Get
      Return _varInfos.Count
    End Get
  End Property

  Public Function var(ByVal i As Integer) As VarInfo
    ' An out-of-range index returns Nothing rather than throwing.
    If i < 0 Or i >= _varInfos.Count Then
      Return Nothing
    Else
      Return _varInfos.Item(i)
    End If
  End Function

  Public ReadOnly Property names() As String()
    Get
      ' With no variables the upper bound is -1, which yields an empty array, not Nothing.
      Dim nameArray(Me.count - 1) As String
      Dim i As Integer
      For i = 0 To Me.count - 1
        nameArray(i) = _varInfos.Item(i).name
      Next

      Return nameArray
    End Get
  End Property

  Public ReadOnly Property vdtPaths() As String()
    Get
      ' Paths come back in list order, and the same empty-list rule as names applies.
      Dim pathArray(Me.count - 1) As String
      Dim i As Integer
      For i = 0 To Me.count - 1
        pathArray(i) = _varInfos.Item(i).vdtPath
      Next

      Return pathArray
    End Get
  End Property

  ''' <summary>
  ''' Shows one modal box per variable, with both paths and whether the rdata file exists.
  ''' </summary>
  Public Sub checkRDataExists()
    Dim v As VarInfo
    For Each v In _varInfos
      MsgBox(String.Format("vdt=({0}){3}rdata=({1}){3}bool:{2}", v.vdtPath, v.rdataPath, v.rdataExists, vbCrLf), MsgBoxStyle.OkOnly)
    Next
  End Sub

End Class

'=========================================================================================
'    IconVars 
'=========================================================================================
Public Class IconVars
  '--------------------------------------------------------------------
  'データメンバ
  '--------------------------------------------------------------------
  'OnLineEditorテーブルのID
  Private _REnvID As Long
  ' VRPオブジェクトのID
  Private _RID As Integer

  ' このアイコンの入力変数（親オブジェクト出力変数）リスト
  Private _inVars As VarInfos
  ' このアイコンの出力変数リスト
  Private _outVars As VarInfos

  ''' <summary>
  ''' Both lists start empty; setDefaultVaules fills them.
  ''' </summary>
  Public Sub New()
    _inVars = New VarInfos
    _outVars = New VarInfos
  End Sub

  ''' <summary>
  ''' Copies the input and output lists but not REnvID or RID, which stay 0. o must not be
  ''' Nothing, since its lists are read directly.
  ''' </summary>
  Public Sub New(ByRef o As IconVars)
    _inVars = New VarInfos(o.i)
    _outVars = New VarInfos(o.o)
  End Sub

  Public Property REnvID() As Long
    Get
      Return _REnvID
    End Get
    Set(ByVal value As Long)
      _REnvID = value
    End Set
  End Property

  Public Property RID() As Integer
    Get
      Return _RID
    End Get
    Set(ByVal value As Integer)
      _RID = value
    End Set
  End Property

  Public ReadOnly Property RObjName() As String
    Get
      ' For example, RID 7 gives vrp7, the same pattern VarInfo.parentRObjName uses for a parent
      ' ID.
      Return String.Format("vrp{0}", _RID)
    End Get
  End Property

  Default Public ReadOnly Property RObjOutVarName(ByVal i As Integer) As String
    Get
      ' Indexes the output list, rebuilding the names array on every call. With RID 7 and first
      ' output result, item 0 gives vrp7[["result"]]; an out-of-range index gives "".
      If i >= 0 AndAlso i < o.count Then
        Return String.Format("{0}[[""{1}""]]", RObjName, o.names(i))
      End If
      Return ""
    End Get
  End Property

  ''' <summary>
  ''' i and o hand out the live lists, so changes made through them alter this object.
  ''' </summary>
  Public ReadOnly Property i() As VarInfos
    Get
      Return _inVars
    End Get
  End Property

  Public ReadOnly Property o() As VarInfos
    Get
      Return _outVars
    End Get
  End Property

  ''' <summary>
  ''' Resets to one input named input and one output named result, both locked against adding or
  ''' removing.
  ''' </summary>
  Public Sub setDefaultVaules()
    _inVars.clear()
    _inVars.addVar("input")
    _inVars.changable = False

    _outVars.clear()
    _outVars.addVar("result")
    _outVars.changable = False
  End Sub

  ' 人に読みやすい情報を提供する関数
  Public Overrides Function ToString() As String
    ' Only inputs show whether their rdata file exists, as ○ or ×, which checks the disk for
    ' each one; parent fields are listed for inputs only.
    Dim s As String = ""

    ' 入力変数名
    s += String.Format("i.count={0}", i.count) & vbCrLf
    Dim k As Integer
    For k = 0 To i.count - 1
      s += String.Format("   [{0}] ({1})", k, i.var(k).name) & vbCrLf

      s += String.Format("      vdt   ({0})", i.var(k).vdtPath) & vbCrLf
      s += String.Format("      rdata ({0}) [{1}]", i.var(k).rdataPath, If(i.var(k).rdataExists, "○", "×")) & vbCrLf

      s += String.Format("      parentRID       ({0})", i.var(k).parentRID) & vbCrLf
      s += String.Format("      parentOutVarName ({0})", i.var(k).parentOutVarName) & vbCrLf
    Next

    ' 出力変数名
    s += String.Format("o.count={0}", o.count) & vbCrLf
    For k = 0 To o.count - 1
      s += String.Format("   [{0}] ({1})", k, o.var(k).name) & vbCrLf
      s += String.Format("      vdt   ({0})", o.var(k).vdtPath) & vbCrLf
      s += String.Format("      rdata ({0})", o.var(k).rdataPath) & vbCrLf
    Next k

    Return s
  End Function

  Public Sub print(Optional ByVal title As String = "")
    Dim s As String = Me.ToString()
    ' A Nothing title is skipped, but the default empty title still prints an empty line.
    If title IsNot Nothing Then
      Console.WriteLine(title)
    End If
    Console.WriteLine(s)
  End Sub

  Public Sub show(Optional ByVal title As String = "")
    Dim s As String = Me.ToString()
    ' Unlike Msg.Show, this box is not system modal.
    MsgBox(s, MsgBoxStyle.Information, title)
  End Sub

End Class
