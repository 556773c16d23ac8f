''' <summary>
''' Example host: Example.exe workFolder iconKey makes the host object and the sample icon, then
''' reads one call a line from standard input: "license names", "menu", "menu caption", or a
''' callDotNetDLLMethod call with its words (e.g. "run", "XGetRDfInfo 0 True").
''' </summary>
Module Program

  Sub Main(ByVal args() As String)
    Dim host As New Host(args(0), Short.Parse(args(1)))
    Dim icon As New ScriptIcon()
    icon.initSet(host)
    icon.reInitSet()

    Dim line As String = Console.ReadLine()
    Do While line IsNot Nothing
      Dim words() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
      If words.Length = 0 Then
      ElseIf words(0) = "license" Then
        Console.WriteLine(icon.checkLicense(line.Substring(line.IndexOf("license") + 7).Trim(), host))
      ElseIf words(0) = "menu" AndAlso words.Length = 1 Then
        Dim n As Integer, ids() As Short = Nothing, captions() As String = Nothing, visible() As Boolean = Nothing
        icon.getNewPopupMenu(n, ids, captions, visible)
        For i As Integer = 1 To n
          Console.WriteLine("{0} {1} visible={2}", ids(i), captions(i), visible(i))
        Next
      ElseIf words(0) = "menu" Then
        Console.WriteLine(icon.RunMenu(line.Substring(line.IndexOf("menu") + 4).Trim()))
      Else
        Dim callArgs(words.Length - 1) As Object
        Array.Copy(words, callArgs, words.Length)
        Console.WriteLine(describe(icon.callDotNetDLLMethod(callArgs)))
      End If
      line = Console.ReadLine()
    Loop
  End Sub

  ' dictionaries and arrays written out
  Function describe(ByVal o As Object) As String
    If o Is Nothing Then Return "Nothing"
    If TypeOf o Is String Then Return CStr(o)
    Dim parts As New List(Of String)
    If TypeOf o Is IDictionary Then
      For Each e As DictionaryEntry In CType(o, IDictionary)
        parts.Add(e.Key & "=" & describe(e.Value))
      Next
      Return "{" & String.Join(", ", parts) & "}"
    End If
    If TypeOf o Is IEnumerable Then
      For Each e As Object In CType(o, IEnumerable)
        parts.Add(describe(e))
      Next
      Return "[" & String.Join(", ", parts) & "]"
    End If
    Return o.ToString()
  End Function

End Module
