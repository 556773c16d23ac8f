Public Class StrUtils
  Public Const TYPE_UNKNOWN As Integer = 0
  Public Const TYPE_STR As Integer = 1
  Public Const TYPE_INT As Integer = 2
  Public Const TYPE_DOUBLE As Integer = 3
  Public Const TYPE_LOGICAL As Integer = 4

  '文字列2重引用符追加
  Public Shared Function Quote(ByVal str As String) As String
    ' Any quote already inside the text is left as it is, not escaped.
    Return """" & str & """"
  End Function
  '文字列2重引用符デリート
  Public Shared Function StripQuote(ByVal str As String) As String
    ' Nothing and "" are returned unchanged. Otherwise the text is trimmed, and one surrounding
    ' pair is removed only when both ends are quotes, so a lone quote character stays.
    If String.IsNullOrEmpty(str) Then
      Return str
    End If

    str = str.Trim()
    Dim len As Integer = str.Length()

    If len >= 2 AndAlso str(0) = """" AndAlso str(len - 1) = """" Then
      str = str.Substring(1, len - 2)
    End If

    Return str
  End Function

  '文字列のデータ型を推定する
  Public Shared Function inferType(ByVal str As String) As Integer
    '変数初期化
    Dim i As Integer = 0
    ' Checks run from narrowest to widest in the current culture. "12" is integer, "3000000000"
    ' overflows Integer and becomes double, "1.5" is double, "true" is logical, and "" or
    ' Nothing fall through to string.
    Dim d As Double = 0
    Dim l As Boolean = False

    '整数参照
    If Integer.TryParse(str, i) Then
      Return TYPE_INT
    End If

    '浮動小数点数参照
    If Double.TryParse(str, d) Then
      Return TYPE_DOUBLE
    End If

    '論理型参照
    If Boolean.TryParse(str, l) Then
      Return TYPE_LOGICAL
    End If

    '文字列参照
    Return TYPE_STR
  End Function

  '' IFO値文字列のリストをパースする
  Public Shared Function StripIFOValues(ByVal strValue As String) As String()
    ' Splits at top-level commas. Quoted items keep their quotes and may contain commas, while
    ' unquoted items are trimmed. For example, 1, "x,y" ,3 yields 1, "x,y" with its quotes, and
    ' 3. An empty string yields one empty item, and a trailing comma adds an empty last item.
    Dim iNextStart As Integer = 0
    Dim strResult As String = Nothing
    Dim list As New List(Of String)

    If strValue Is Nothing Then
      Return list.ToArray()
    End If

    Do
      strValue = strValue.Trim()

      If Not StripIFOValuesSub(strValue, iNextStart, strResult) Then
        Throw New Exception("illegal format")
      End If
      list.Add(strResult)

      If iNextStart = -1 Then
        '解析完了
        Exit Do
      End If

      ' After a quoted item the remaining text must begin with a comma, so input like "a"b
      ' throws.
      strValue = strValue.Substring(iNextStart).Trim()
      If strValue.Length = 0 Then
        '解析完了
        Exit Do
      End If

      If strValue(0) = "," Then
        '継続
        strValue = strValue.Substring(1)
      Else
        Throw New Exception("No comma found. illegal format")
      End If
    Loop

    Return list.ToArray()
  End Function

  ''' <summary>
  ''' Expects text with no leading spaces. iNextStart ends on the comma after an unquoted item,
  ''' just past the closing quote of a quoted one, or at -1 when nothing follows.
  ''' </summary>
  Public Shared Function StripIFOValuesSub(ByVal str As String, ByRef iNextStart As Integer, ByRef value As String) As Boolean
    If str.Length = 0 Then
      iNextStart = -1
      value = str
      Return True
    End If

    If (str.Chars(0) = """") Then
      Try
        Dim iDlmStrPos As Integer = str.IndexOf("""", 1)
        ' An opening quote with no closing quote fails the whole parse.
        If iDlmStrPos < 0 Then
          Return False
        End If

        Dim iEnd As Integer = iDlmStrPos + 1
        value = str.Substring(0, iEnd)
        iNextStart = iDlmStrPos + 1

        Return True
      Catch ex As Exception
        Return False
      End Try
    Else
      Try
        Dim iDlmIndexPos As Integer = str.IndexOf(",")
        If iDlmIndexPos < 0 Then
          'カンマ無し（最後の要素）
          value = str
          iNextStart = -1
          Return True
        End If

        value = str.Substring(0, iDlmIndexPos).Trim()
        iNextStart = iDlmIndexPos

        Return True
      Catch ex As Exception
        Return False
      End Try
    End If

  End Function

End Class
