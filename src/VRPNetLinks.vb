Imports System.IO
''' <summary>
''' One directed edge, from output port FromName of icon FromKey to input port ToName of icon ToKey.
''' Every query in VRPNetLinks matches on these four values.
''' </summary>
Public Class VRPNetLink
    Private _fromKey As Integer
    Private _fromName As String
    Private _toKey As Integer
    Private _toName As String
    Public Sub New(ByVal fromKey As Integer, ByVal fromName As String, ByVal toKey As Integer, ByVal toName As String)
        _fromKey = fromKey
        _fromName = fromName
        _toKey = toKey
        _toName = toName
    End Sub
    Public Property FromKey() As Integer
        Get
            Return _fromKey
        End Get
        Set(ByVal value As Integer)
            _fromKey = value
        End Set
    End Property
    Public Property FromName() As String
        Get
            Return _fromName
        End Get
        Set(ByVal value As String)
            _fromName = value
        End Set
    End Property
    Public Property ToKey() As Integer
        Get
            Return _toKey
        End Get
        Set(ByVal value As Integer)
            _toKey = value
        End Set
    End Property
    Public Property ToName() As String
        Get
            Return _toName
        End Get
        Set(ByVal value As String)
            _toName = value
        End Set
    End Property
End Class
''' <summary>
''' VRPNet_linklist.txtを読み込んで，JavaVRPのリンク情報を格納する
''' </summary>
Public Class VRPNetLinks
    Private _linkInfos As New List(Of VRPNetLink)
    Public Sub New()
    End Sub
    Public Sub Clear()
        _linkInfos.Clear()
    End Sub
    Public Sub Add(ByVal linkInfo As VRPNetLink)
        _linkInfos.Add(linkInfo)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return _linkInfos.Count
        End Get
    End Property
    Public Function GetLinkInfo(ByVal i As Integer) As VRPNetLink
        If i < 0 Or i >= Count Then Return Nothing
        Return _linkInfos(i)
    End Function
    ''' <summary>
    ''' 出力先のアイコンキーと入力テーブル名を指定し，対応する元のアイコンキーとポート名を探す
    ''' </summary>
    ''' <param name="toKey">出力先のアイコンキー</param>
    ''' <param name="toName">出力先のポート名</param>
    ''' <param name="fromKey">対応する元のアイコンキー</param>
    ''' <param name="fromName">元のポート名</param>
    ''' <returns>発見した時true,見つからない時false</returns>
    Public Function GetFromOf(ByVal toKey As Integer, ByVal toName As String _
            , ByRef fromKey As Integer, ByRef fromName As String) As Boolean
        ' Returns the first link in load order that feeds port toName of icon toKey. When nothing
        ' matches, fromKey and fromName keep whatever the caller passed in.
        Dim nof As Integer = _linkInfos.Count
        For i As Integer = 0 To nof - 1
            Dim d As VRPNetLink = _linkInfos(i)
            If d IsNot Nothing _
            AndAlso (d.ToKey = toKey _
            And d.ToName = toName) Then
                fromKey = d.FromKey
                fromName = d.FromName
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' 指定した始点アイコンに接続している終点アイコンのアイコンキー配列を返す
    ''' </summary>
    ''' <param name="fromKey">指定した始点アイコンのアイコンキー</param>
    ''' <returns>接続している終点アイコンのアイコンキー配列</returns>
    Public Function GetIconKeysByFromKey(ByVal fromKey As Integer) As List(Of Integer)
        ' Keys come in link order and are not deduplicated. An icon joined to fromKey through two
        ' ports appears twice.
        Dim dest As New List(Of Integer)
        Dim nof As Integer = _linkInfos.Count
        For i As Integer = 0 To nof - 1
            Dim link As VRPNetLink = _linkInfos(i)
            If link IsNot Nothing AndAlso link.FromKey = fromKey Then
                dest.Add(link.ToKey)
            End If
        Next
        Return dest
    End Function
    Public Function GetIconKeysByToKey(ByVal toKey As Integer) As List(Of Integer)
        Dim dest As New List(Of Integer)
        Dim nof As Integer = _linkInfos.Count
        For i As Integer = 0 To nof - 1
            Dim link As VRPNetLink = _linkInfos(i)
            If link IsNot Nothing AndAlso link.ToKey = toKey Then
                dest.Add(link.FromKey)
            End If
        Next
        Return dest
    End Function
    ''' <summary>
    ''' Walks the same links in the same order as GetIconKeysByToKey, so index i of both lists
    ''' describes the same link: source icon and destination port.
    ''' </summary>
    Public Function GetToNamesByToKey(ByVal toKey As Integer) As List(Of String)
        Dim dest As New List(Of String)
        Dim nof As Integer = _linkInfos.Count
        For i As Integer = 0 To nof - 1
            Dim link As VRPNetLink = _linkInfos(i)
            If link IsNot Nothing AndAlso link.ToKey = toKey Then
                dest.Add(link.ToName)
            End If
        Next
        Return dest
    End Function
    ''' <summary>
    ''' 終点アイコンから始点アイコンの方向に向かう流れ図を作成する
    ''' </summary>
    ''' <param name="goalKey">終点アイコンのキー</param>
    ''' <returns>流れ図</returns>
    Public Function CalcFlow(ByVal goalKey As Integer) As FlowData
        ' The goal icon is level 0. Every icon upstream of it gets a level equal to its longest
        ' link distance from the goal. As a result, an icon's level is always greater than that of
        ' every icon it feeds, so walking levels from GetMaxLevel down to 0 visits sources before
        ' their consumers.
        Dim flowData As New FlowData
        Dim flowElem As New FlowElem
        flowElem._iconKey = goalKey
        flowElem._level = 0
        flowData.Add(flowElem)

        Dim keys As List(Of Integer) = GetIconKeysByToKey(goalKey)
        For Each key As Integer In keys
            CalcFlow2(1, key, flowData)
        Next
        Return flowData
    End Function

    ''' <summary>
    ''' 流れ図作成用の再帰関数
    ''' </summary>
    ''' <param name="level">現在の処理段階</param>
    ''' <param name="toKey">終点アイコンキー</param>
    ''' <param name="flowData">流れ図</param>
    Private Sub CalcFlow2(ByVal level As Integer, ByVal toKey As Integer, ByRef flowData As FlowData)
        ' A new icon is stored at the current level. An icon already stored only has its level
        ' raised. For example, with A→B→D and A→D, reaching A via B gives level 2, and the direct
        ' path's level 1 does not lower it.
        Dim flowElem As FlowElem = flowData.GetFlowElem(toKey)
        If flowElem Is Nothing Then
            flowElem = New FlowElem
            flowElem._iconKey = toKey
            flowElem._level = level
            flowData.Add(flowElem)
        ElseIf level > flowElem._level Then
            flowElem._level = level
        End If

        ' The walk continues upstream even when the level was not raised, so shared ancestors are
        ' walked again on each path. Each time a level is raised, the new value reaches everything
        ' further upstream.
        Dim keys As List(Of Integer) = GetIconKeysByToKey(toKey)
        For Each key As Integer In keys
            CalcFlow2(level + 1, key, flowData)
        Next
    End Sub
    ''' <summary>
    ''' 始点アイコンの下流にて，複数出力点がある場合にも１つに統一した
    ''' 終点アイコンキー配列を返す
    ''' </summary>
    ''' <param name="fromKey">始点アイコンのアイコンキー</param>
    ''' <returns>終点アイコンのキー配列</returns>
    Public Function SearchGoalKeys(ByVal fromKey As Integer) As List(Of Integer)
        ' Follows links downstream and returns the icons that have no outgoing links. For example,
        ' with A→B→C and A→D, SearchGoalKeys(A) gives [C, D]. An icon with no outgoing links
        ' returns an empty list, not itself.
        Dim dest As New List(Of Integer)
        Dim keys As List(Of Integer) = GetIconKeysByFromKey(fromKey)
        If keys.Count > 0 Then
            For Each key As Integer In keys
                Dim keys2 As List(Of Integer) = SearchGoalKeys(key)
                If keys2.Count > 0 Then
                    dest = MergeIntList(dest, keys2)
                ElseIf Not dest.Contains(key) Then
                    dest.Add(key)
                End If
            Next
        End If
        Return dest
    End Function
    ''' <summary>
    ''' 終点アイコンキー配列を統合して１つにする
    ''' </summary>
    ''' <param name="a">終点アイコンキー配列</param>
    ''' <param name="b">終点アイコンキー配列</param>
    ''' <returns>キーを１つにまとめた終点アイコンキー配列</returns>
    Public Function MergeIntList(ByVal a As List(Of Integer), ByVal b As List(Of Integer)) As List(Of Integer)
        ' Changes and returns a itself. Keys of b missing from a are appended in b's order, so
        ' duplicates across the two lists collapse.
        For Each k As Integer In b
            If Not a.Contains(k) Then a.Add(k)
        Next
        Return a
    End Function
    ''' <summary>
    ''' VRPNet_linklist.txtを読み込みリンク情報を登録する
    ''' </summary>
    ''' <param name="linkInfoPath">VRPNet_linklist.txtのパス</param>
    ''' <returns>成功した時にtrue，失敗した時にfalse</returns>
    Public Function LoadLinkInfoFile(ByVal linkInfoPath As String) As Boolean
        ' TrimWhiteSpace is left at the parser's default, whereas the icon list loader turns it
        ' off.
        Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(linkInfoPath, System.Text.Encoding.GetEncoding(932))
            With parser
                .SetDelimiters(New String() {","})
                Dim link As VRPNetLink
                Dim fields() As String
                Dim flKey, flName, tlKey, tlName As String
                Dim lineNo As Integer = 0
                Dim regCount As Integer = 0
                Do While Not (.EndOfData)
                    Try
                        fields = .ReadFields()
                        lineNo += 1
                        ' The first record is a header. Only records with exactly four fields are
                        ' used: from key, from port, to key, to port.
                        If lineNo > 1 And fields.Length = 4 Then
                            flKey = fields(0)
                            flName = fields(1)
                            tlKey = fields(2)
                            tlName = fields(3)
                            'noisy lines
                            If flKey.IndexOf("\") > -1 OrElse tlKey.IndexOf("\") > -1 Then Continue Do
                            ' As with the backslash test above, records with any empty field are
                            ' dropped silently and the load goes on.
                            If flKey Is Nothing OrElse flKey.Length = 0 Then Continue Do
                            If flName Is Nothing OrElse flName.Length = 0 Then Continue Do
                            If tlKey Is Nothing OrElse tlKey.Length = 0 Then Continue Do
                            If tlName Is Nothing OrElse tlName.Length = 0 Then Continue Do

                            link = New VRPNetLink(CInt(flKey), flName, _
                                                  CInt(tlKey), tlName)
                            _linkInfos.Add(link)
                        End If
                    Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                        ' A line the parser cannot split ends the load with False. Links read
                        ' before it stay in _linkInfos.
                        Return False '<-- an error
                    End Try
                Loop
            End With
        End Using

        Return True
    End Function
    ''' <summary>
    ''' 内容を出力する
    ''' </summary>
    Public Sub Print()
        Dim nof As Integer = _linkInfos.Count
        For i As Integer = 0 To nof - 1
            Dim link As VRPNetLink = _linkInfos(i)
            VRPLog.file.printLn(String.Format("{0}({1}) --> {2}({3})", _
                       link.FromKey, link.FromName, link.ToKey, link.ToName))
        Next
    End Sub        '!Print
End Class
''' <summary>
''' One icon in a flow built by CalcFlow, with its level counted as link steps upstream of the goal
''' icon.
''' </summary>
Public Class FlowElem
    Public _iconKey As Integer
    Public _level As Integer
End Class
Public Class FlowData
    ''' <summary>
    ''' Keyed by icon key, so each icon appears at most once in a flow.
    ''' </summary>
    Private _flowElems As New Dictionary(Of Integer, FlowElem)
    Public Sub New()
    End Sub

    Public Sub Add(ByVal flowElem As FlowElem)
        If flowElem Is Nothing Then Exit Sub

        Dim iconKey As Integer = flowElem._iconKey
        ' Dictionary.Add throws on a key already present. CalcFlow2 avoids this by calling
        ' GetFlowElem first and updating the existing entry instead.
        _flowElems.Add(iconKey, flowElem)
    End Sub

    Public Function GetFlowElem(ByVal iconKey As Integer) As FlowElem
        Try
            ' An unknown key makes the dictionary throw, and the catch turns that into Nothing.
            Return _flowElems(iconKey)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keys come in the dictionary's enumeration order. A level with no icons gives an empty list.
    ''' </summary>
    Public Function GetKeysByLevel(ByVal level As Integer) As List(Of Integer)
        Dim dest As New List(Of Integer)
        For Each kv As KeyValuePair(Of Integer, FlowElem) In _flowElems
            If kv.Value._level = level Then dest.Add(kv.Value._iconKey)
        Next
        Return dest
    End Function

    ''' <summary>
    ''' Returns 0 for an empty flow as well as for a flow holding only the goal icon.
    ''' </summary>
    Public Function GetMaxLevel() As Integer
        Dim ret As Integer = 0
        For Each kv As KeyValuePair(Of Integer, FlowElem) In _flowElems
            If kv.Value._level > ret Then ret = kv.Value._level
        Next
        Return ret
    End Function
End Class
