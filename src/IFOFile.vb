Imports System.IO.File

Public Class IFOFile
  Private _map As New Dictionary(Of String, IFOValues)

  Private Const COMMA_SUBST_STR As String = "#"

  Public Sub clear()
    _map.Clear()
  End Sub

  ''' <summary>
  ''' Dictionary.Add throws ArgumentException when the key is already present, so each addEntry
  ''' overload fails on a duplicate key rather than replacing it. load writes through the indexer
  ''' instead, so a repeated key there overwrites.
  ''' </summary>
  Public Sub addEntry(ByVal key As String, ByVal value As String, Optional ByVal bMultiLineText As Boolean = False, Optional ByVal bReplaceComma As Boolean = False)
    _map.Add(key, New IFOValues(value, bMultiLineText, bReplaceComma))
  End Sub

  ''' <summary>
  ''' Each array element becomes one value, and save writes them back in the same order.
  ''' </summary>
  Public Sub addEntry(ByVal key As String, ByVal values() As String, Optional ByVal bMultiLineText As Boolean = False, Optional ByVal bReplaceComma As Boolean = False)
    _map.Add(key, New IFOValues(values, bMultiLineText, bReplaceComma))
  End Sub

  Public Sub addEntry(ByVal key As String, ByVal values As IFOValues)
    _map.Add(key, values)
  End Sub

  ''' <summary>
  ''' The dictionary indexer throws for a missing or Nothing key. The exception is swallowed so
  ''' that callers get Nothing, which every typed getter below tests for.
  ''' </summary>
  Public Function getValues(ByVal key As String, Optional ByVal bReplaceComma As Boolean = False) As IFOValues
    Dim v As IFOValues
    Try
      v = _map(key)
    Catch ex As Exception
      v = Nothing
    End Try
    Return v
  End Function

  ''' <summary>
  ''' Returns False with an empty array, never Nothing, when the key is missing or has no values.
  ''' Otherwise it returns a new array holding all values.
  ''' </summary>
  Public Function getStrValues(ByVal key As String, ByRef values() As String) As Boolean
    Dim v = getValues(key)
    If v Is Nothing OrElse v.count = 0 Then
      values = New String() {}
      Return False
    End If

    values = v.ToArray()
    Return True
  End Function

  ''' <summary>
  ''' An entry whose first value is empty, such as a loaded "Key=" line, counts as absent.
  ''' Otherwise each value is parsed on its own and any that fails becomes replaceValue, so
  ''' "1,x,3" gives {1, 0, 3} and True.
  ''' </summary>
  Public Function getIntValues(ByVal key As String, ByRef values() As Integer, Optional ByVal replaceValue As Integer = 0) As Boolean
    Dim v = getValues(key)
    If v Is Nothing OrElse v.count = 0 Then
      values = New Integer() {}
      Return False
    End If

    '空値のケース
    If String.IsNullOrEmpty(v(0)) Then
      values = New Integer() {}
      Return False
    End If

    ' The array is sized to the value count so that its indexes match the stored list one for
    ' one.
    ReDim values(v.count - 1)
    Dim i As Integer
    For i = 0 To v.count - 1
      If Not Integer.TryParse(v(i), values(i)) Then
        values(i) = replaceValue
      End If
    Next

    Return True
  End Function

  ''' <summary>
  ''' Follows the same rules as getIntValues, with Double.TryParse reading numbers in the current
  ''' culture's format.
  ''' </summary>
  Public Function getDoubleValues(ByVal key As String, ByRef values() As Double, Optional ByVal replaceValue As Double = 0) As Boolean
    Dim v = getValues(key)
    If v Is Nothing OrElse v.count = 0 Then
      values = New Double() {}
      Return False
    End If

    '空値のケース
    If String.IsNullOrEmpty(v(0)) Then
      values = New Double() {}
      Return False
    End If

    ReDim values(v.count - 1)
    Dim i As Integer
    For i = 0 To v.count - 1
      If Not Double.TryParse(v(i), values(i)) Then
        values(i) = replaceValue
      End If
    Next

    Return True
  End Function

  ''' <summary>
  ''' Follows the same rules again. Boolean.TryParse accepts only True or False in any letter
  ''' case, so "1" or "yes" become replaceValue.
  ''' </summary>
  Public Function getBoolValues(ByVal key As String, ByRef values() As Boolean, Optional ByVal replaceValue As Boolean = False) As Boolean
    Dim v = getValues(key)
    If v Is Nothing OrElse v.count = 0 Then
      values = New Boolean() {}
      Return False
    End If

    '空値のケース
    If String.IsNullOrEmpty(v(0)) Then
      values = New Boolean() {}
      Return False
    End If

    ReDim values(v.count - 1)
    Dim i As Integer
    For i = 0 To v.count - 1
      If Not Boolean.TryParse(v(i), values(i)) Then
        values(i) = replaceValue
      End If
    Next

    Return True
  End Function

  ''' <summary>
  ''' Only the first value is read. A loaded "Key=" line still returns True with an empty string,
  ''' because load stores one empty value for it.
  ''' </summary>
  Public Function getStrValue(ByVal key As String, ByRef value As String, Optional ByVal defaultValue As String = Nothing) As Boolean
    Dim v = getValues(key)
    If v IsNot Nothing AndAlso v.count > 0 Then
      value = v(0)
      Return True
    Else
      value = defaultValue
      Return False
    End If
  End Function

  ''' <summary>
  ''' Falls back to defaultValue and returns False both when the key is missing and when the first
  ''' value doesn't parse, so the result alone can't tell these cases apart.
  ''' </summary>
  Public Function getIntValue(ByVal key As String, ByRef value As Integer, Optional ByVal defaultValue As Integer = 0) As Boolean
    Dim v = getValues(key)
    If v IsNot Nothing AndAlso v.count > 0 Then
      If Integer.TryParse(v(0), value) Then
        Return True
      End If
    End If
    value = defaultValue
    Return False
  End Function

  ''' <summary>
  ''' Follows the same pattern as getIntValue, parsing in the current culture.
  ''' </summary>
  Public Function getDoubleValue(ByVal key As String, ByRef value As Double, Optional ByVal defaultValue As Double = 0) As Boolean
    Dim v = getValues(key)
    If v IsNot Nothing AndAlso v.count > 0 Then
      If Double.TryParse(v(0), value) Then
        Return True
      End If
    End If
    value = defaultValue
    Return False
  End Function

  ''' <summary>
  ''' Follows the same pattern, where only True or False text in any letter case parses.
  ''' </summary>
  Public Function getBoolValue(ByVal key As String, ByRef value As Boolean, Optional ByVal defaultValue As Boolean = False) As Boolean
    Dim v = getValues(key)
    If v IsNot Nothing AndAlso v.count > 0 Then
      If Boolean.TryParse(v(0), value) Then
        Return True
      End If
    End If
    value = defaultValue
    Return False
  End Function

  ''' <summary>
  ''' Code page 932 is Shift-JIS, and False makes the writer overwrite an existing file. The title
  ''' line starts with "##", which load skips as a comment, so the title never comes back as an
  ''' entry. Open or write failures surface as exceptions; otherwise the result is True.
  ''' </summary>
  Public Function save(ByVal ifoPath As String, Optional ByVal title As String = "") As Boolean
    '書き込み用ストリームオープン
    Dim sw As New IO.StreamWriter(ifoPath, False, System.Text.Encoding.GetEncoding(932))

    'タイトル書き込み
    sw.WriteLine(String.Format("## {0}", title))

    'マップの書き込み
    Dim key As String
    Dim values As IFOValues
    Dim i As Integer
    For Each key In _map.Keys
      values = _map(key)
      ' Entries stored as Nothing through addEntry(key, IFOValues) are left out of the file.
      If values Is Nothing Then
        Continue For
      End If

      ' Values are joined with commas, e.g. {"a","b"} gives Key=a,b. A value holding its own
      ' comma would split into two on reload unless it went through ConvCommaToIfoValue first.
      If Not values.bMultiLineText Then
        '単行文字列
        sw.WriteLine(String.Format("{0}={1}", key, Join(values.ToArray(), ",")))
      Else
        '複数行文字列
        sw.WriteLine(String.Format("{0}=", key))
        sw.WriteLine("$$$start")
        For i = 0 To values.count - 1
          sw.WriteLine(values(i))
        Next
        sw.WriteLine("$$$end")
      End If
    Next

    sw.Close()

    Return True
  End Function

  ''' <summary>
  ''' Returns False without touching the map when the file is missing. Otherwise the map is
  ''' cleared first, so the file's entries replace the current ones rather than merging with them.
  ''' </summary>
  Public Function load(ByVal ifoPath As String) As Boolean
    If Not System.IO.File.Exists(ifoPath) Then
      Return False
    End If

    ' ifoファイルを1行づつ読み、_mapにセットする
    '   インプットファイル書式
    '     行頭文字が「#」の行は、コメント行、空行は無視する
    '     キー=値1,値2...
    '       ex. Disp1=33#64034,34#4351
    Dim inputData As String = ""
    ' While bMultiple is set, raw lines are appended to the entry named by lastKey until a
    ' $$$end line.
    Dim bMultiple As Boolean = False
    Dim lastKey As String = ""

    _map.Clear()

    Dim sr As New IO.StreamReader(ifoPath, System.Text.Encoding.GetEncoding(932))

    inputData = sr.ReadLine()
    Do While inputData IsNot Nothing
      If Not bMultiple Then
        ' Only lines outside a multi-line block are trimmed; block lines keep their leading and
        ' trailing spaces.
        inputData = inputData.Trim()
        If inputData.Length > 0 Then
          If inputData(0) = "#" Then
            'コメント行は無視する
          ElseIf inputData = "$$$start" Then
            '複数行文字列
            If String.IsNullOrEmpty(lastKey) Then
              sr.Close()
              Throw New Exception("ifo file format error (no key definition before $$$start)")
            End If
            ' Replaces the one-empty-value list stored for the preceding "Key=" line with an
            ' empty multi-line list, so the multi-line flag survives a save and load round trip.
            _map(lastKey) = New IFOValues(True)
            bMultiple = True
          Else
            'キー名を含む行（区切り記号で検索）
            If inputData.IndexOf("=") >= 0 Then
              ' Only the text between the first and second "=" is taken as the values, so values
              ' must not contain "=".
              Dim keyAndValues() As String = Split(inputData, "=")
              Dim keyWork As String = keyAndValues(0).Trim()
              Dim valuesWork As String
              If keyAndValues.Length > 1 Then
                valuesWork = keyAndValues(1).Trim()     'インプットファイル書式として、キーに半角スペースは使えない
              Else
                valuesWork = ""
              End If

              If Not String.IsNullOrEmpty(keyWork) Then
                Dim values() As String = Nothing
                Try
                  ' A value with an unclosed quote, or with text after a closing quote that
                  ' isn't a comma, makes this throw, and load then returns False.
                  values = StrUtils.StripIFOValues(valuesWork)
                Catch ex As Exception
                  sr.Close()
                  Return False
                End Try
                If Not _map.ContainsKey(keyWork) Then
                  _map.Add(keyWork, New IFOValues(values))
                Else
                  _map(keyWork) = New IFOValues(values)
                End If
                ' Remembered so that a following $$$start knows which key its block belongs to.
                lastKey = keyWork
              End If
            End If
          End If
        End If
      Else
        ' The marker is compared without trimming, so it must stand alone with no surrounding
        ' spaces.
        If inputData = "$$$end" Then
          bMultiple = False
        Else
          Dim vs As IFOValues = _map(lastKey)
          If vs IsNot Nothing Then
            vs.add(inputData)
          End If
        End If
      End If
      inputData = sr.ReadLine
    Loop
    sr.Close()

    Return True
  End Function

  ''' <summary>
  ''' A comma and # are literal characters in a regular expression, so every comma is swapped:
  ''' "1,2" becomes "1#2".
  ''' </summary>
  Public Shared Function ConvCommaToIfoValue(ByVal s As String) As String
    Return System.Text.RegularExpressions.Regex.Replace(s, ",", COMMA_SUBST_STR)
  End Function

  ''' <summary>
  ''' Every # becomes a comma, including any # the value held before encoding, so "a#b" comes back
  ''' as "a,b".
  ''' </summary>
  Public Shared Function ConvCommaFromIfoValue(ByVal ifoValue As String) As String
    Return System.Text.RegularExpressions.Regex.Replace(ifoValue, COMMA_SUBST_STR, ",")
  End Function

  ''' <summary>
  ''' Single-line entries print all values on one line, each in parentheses; multi-line entries
  ''' print one value per line.
  ''' </summary>
  Public Sub print(Optional ByVal title As String = "")
    If Not String.IsNullOrEmpty(title) Then
      Console.WriteLine(title)
    End If
    Dim k As String
    Dim values As IFOValues
    Dim vCount As Integer
    Dim i, j As Integer
    For Each k In _map.Keys
      Console.Write(String.Format("[{0}] = ", k))
      values = _map(k)
      If values Is Nothing Then
        Continue For
      End If

      vCount = values.count
      If Not values.bMultiLineText Then
        For i = 0 To vCount - 1
          Console.Write(String.Format("({0})", values(i)))
        Next
        Console.WriteLine()
      Else
        Console.WriteLine()
        For j = 0 To vCount - 1
          Console.WriteLine(String.Format("({0})", values(j)))
        Next
      End If
    Next

  End Sub

End Class

''' <summary>
''' Holds the ordered strings for one key, plus a flag telling save whether to write them
''' comma-joined on one line or as a marked block.
''' </summary>
Public Class IFOValues
  Private _values As List(Of String) = New List(Of String)
  Private _bMultiLineText As Boolean = False

  Public Sub New(Optional ByVal bMultiLineText As Boolean = False)
    _values.Clear()
    _bMultiLineText = bMultiLineText
  End Sub

  ''' <summary>
  ''' In single-line mode the whole string is one value. In multi-line mode it is split on LF
  ''' only, so "a" &amp; vbCrLf &amp; "b" yields "a" with a trailing CR, then "b".
  ''' </summary>
  Public Sub New(ByVal value As String, Optional ByVal bMultiLineText As Boolean = False, Optional ByVal bReplaceComma As Boolean = False)
    _bMultiLineText = bMultiLineText

    _values.Clear()
    If Not bMultiLineText Then
      ' Encoding commas here keeps the value as one item when save joins values with commas.
      If bReplaceComma Then
        value = IFOFile.ConvCommaToIfoValue(value)
      End If
      _values.Add(value)
    Else
      Dim sa() As String = value.Split(ControlChars.Lf)
      If bReplaceComma Then
        For i = 0 To sa.Length - 1
          _values.Add(IFOFile.ConvCommaToIfoValue(sa(i)))
        Next
      Else
        For i = 0 To sa.Length - 1
          _values.Add(sa(i))
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' values must not be Nothing, since it is enumerated directly.
  ''' </summary>
  Public Sub New(ByVal values() As String, Optional ByVal bMultiLineText As Boolean = False, Optional ByVal bReplaceComma As Boolean = False)
    Me._bMultiLineText = bMultiLineText

    _values.Clear()
    If bReplaceComma Then
      For Each str As String In values
        _values.Add(IFOFile.ConvCommaToIfoValue(str))
      Next
    Else
      For Each str As String In values
        _values.Add(str)
      Next
    End If
  End Sub

  Public Sub clear()
    _values.Clear()
  End Sub

  Public Sub add(ByVal value As String)
    _values.Add(value)
  End Sub

  Public ReadOnly Property count() As Integer
    Get
      Return _values.Count()
    End Get
  End Property

  ''' <summary>
  ''' An out-of-range index returns Nothing on get and is ignored on set. With bReplaceComma, the
  ''' getter decodes # back to commas and the setter encodes commas.
  ''' </summary>
  Default Public Property Item(ByVal i As Integer, Optional ByVal bReplaceComma As Boolean = False) As String
    Get
      If i >= 0 And i < _values.Count Then
        If bReplaceComma Then
          Return IFOFile.ConvCommaFromIfoValue(_values(i))
        Else
          Return _values(i)
        End If
      Else
        Return Nothing
      End If
    End Get
    Set(ByVal value As String)
      If i >= 0 And i < _values.Count Then
        If bReplaceComma Then
          _values(i) = IFOFile.ConvCommaToIfoValue(value)
        Else
          _values(i) = value
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' List.ToArray returns a new array, so changes to it don't reach the stored list.
  ''' </summary>
  Public Function ToArray() As String()
    Return _values.ToArray()
  End Function

  Public Property bMultiLineText() As Boolean
    Get
      Return _bMultiLineText
    End Get
    Set(ByVal value As Boolean)
      _bMultiLineText = value
    End Set
  End Property

  Public Sub print(Optional ByVal title As String = "")
    If Not String.IsNullOrEmpty(title) Then
      Console.WriteLine(title)
    End If
    Dim i As Integer
    Console.WriteLine(String.Format("bMultiLineText={0}", _bMultiLineText))
    For i = 0 To _values.Count - 1
      Console.WriteLine(String.Format("[{0}] ({1})", i, _values.Item(i)))
    Next

  End Sub
End Class
