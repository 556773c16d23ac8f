''' <summary>
''' Round-trip and rejection tests for the core's file formats: IFO key/value files with the
''' StrUtils parsing beneath them, CSV tables and VDT tables. Each test writes into its own temp
''' folder, which Dispose deletes. vrpTable builds the two-column parameter/value VDT that lookups
''' such as getRSrvCh read, and IconTests reuses it to write an icon's output table.
''' </summary>
Public Class FileFormatTests
  Implements IDisposable

  Private _dir As String = FileUtils.GetOneTempDir("vrpfmt")

  Public Sub Dispose() Implements IDisposable.Dispose
    Directory.Delete(_dir, True)
  End Sub

  <Fact>
  Public Sub IfoRoundTripKeepsBlocksAndCommas()
    Dim path As String = FileUtils.CombinePath(_dir, "a.ifo")
    Dim ifo As New IFOFile
    ifo.addEntry("入力テーブル名", New String() {"a", "b"})
    ' The fourth argument keeps the comma inside the value; reading element 0 with True returns
    ' the whole text.
    ifo.addEntry("式", "y ~ x, z", False, True)
    ' A multi-line block comes back flagged, one element per line, with leading spaces kept.
    ifo.addEntry("定義", "x <- 1" & vbLf & "  y <- x", True)
    ' Stored as one string, it splits at commas on load; "x" is no integer, so the default -1
    ' takes its place.
    ifo.addEntry("数", "1,x,3")
    Assert.True(ifo.save(path, "t"))

    Dim back As New IFOFile
    Assert.True(back.load(path))
    Dim names() As String = Nothing
    Assert.True(back.getStrValues("入力テーブル名", names))
    Assert.Equal({"a", "b"}, names)
    Assert.Equal("y ~ x, z", back.getValues("式")(0, True))
    Dim block As IFOValues = back.getValues("定義")
    Assert.True(block.bMultiLineText)
    Assert.Equal({"x <- 1", "  y <- x"}, block.ToArray())
    Dim nums() As Integer = Nothing
    Assert.True(back.getIntValues("数", nums, -1))
    Assert.Equal({1, -1, 3}, nums)
    Assert.False(back.getIntValues("none", nums))
  End Sub

  <Fact>
  Public Sub IfoLoadRejectsBadValuesAndOrphanBlocks()
    Dim path As String = FileUtils.CombinePath(_dir, "b.ifo")
    File.WriteAllText(path, "k=""unclosed" & vbCrLf)
    Assert.False(New IFOFile().load(path))
    ' a failed load releases the file, so it can be written again
    File.WriteAllText(path, "$$$start" & vbCrLf & "x" & vbCrLf & "$$$end" & vbCrLf)
    ' Block markers with no key before them make load throw instead of returning False.
    Assert.Throws(Of Exception)(Function() New IFOFile().load(path))
    File.WriteAllText(path, "empty=" & vbCrLf)
    Dim ifo As New IFOFile
    Assert.True(ifo.load(path))
    Dim v As Integer
    ' An empty value is no integer, so the call fails and hands back the default 7.
    Assert.False(ifo.getIntValue("empty", v, 7))
    Assert.Equal(7, v)
    Assert.False(New IFOFile().load(FileUtils.CombinePath(_dir, "missing.ifo")))
  End Sub

  <Fact>
  Public Sub StrUtilsInfersTypesAndSplitsIfoValues()
    Assert.Equal(StrUtils.TYPE_INT, StrUtils.inferType("12"))
    ' 3000000000 exceeds the Int32 maximum 2147483647, so it is typed double.
    Assert.Equal(StrUtils.TYPE_DOUBLE, StrUtils.inferType("3000000000"))
    Assert.Equal(StrUtils.TYPE_LOGICAL, StrUtils.inferType("true"))
    Assert.Equal(StrUtils.TYPE_STR, StrUtils.inferType(""))
    ' Splits at commas outside quotes and trims the spaces around each value, keeping the quotes;
    ' the trailing comma adds an empty value.
    Assert.Equal({"1", """x,y""", "3", ""}, StrUtils.StripIFOValues("1, ""x,y"" ,3,"))
    Assert.Throws(Of Exception)(Function() StrUtils.StripIFOValues("""a""b"))
    ' Spaces are trimmed and one outer quote pair is removed; a lone quote comes back unchanged.
    Assert.Equal("a""b", StrUtils.StripQuote(" ""a""b"" "))
    Assert.Equal("""", StrUtils.StripQuote(""""))
  End Sub

  <Fact>
  Public Sub CsvReadsDelimitersAndTypedCells()
    Dim path As String = FileUtils.CombinePath(_dir, "a.csv")
    ' Row 0 has an empty cell, a text cell and no fourth cell, and GetInt succeeds, with Nothing,
    ' only on the empty one.
    File.WriteAllText(path, "1,,x" & vbCrLf & "2.5,3,4")
    Dim csv As New CSVFile
    Assert.True(csv.readFromFile(path))
    Assert.Equal(3, csv.nCols(0))
    Dim i As Integer?, d As Double?
    Assert.True(csv.GetInt(0, 1, i))
    Assert.Null(i)
    Assert.False(csv.GetInt(0, 2, i))
    Assert.False(csv.GetInt(0, 3, i))
    Assert.True(csv.GetDouble(1, 0, d))
    Assert.Equal(2.5, d)
    Assert.True(csv.readFromFile(path, 1))
    Assert.Equal(1, csv.nRows())

    ' The two tabs give two columns, not three, and True trims the trailing space from "b ".
    File.WriteAllText(path, "a" & vbTab & vbTab & "b ")
    csv.delimiter = CSVFile.DELIM.TAB
    Assert.True(csv.readFromFile(path))
    Assert.Equal(2, csv.nCols(0))
    Assert.Equal("b", csv.GetString(0, 1, True))
    Assert.False(csv.readFromFile(FileUtils.CombinePath(_dir, "none.csv")))
  End Sub

  Public Shared Function vrpTable(ByVal rows(,) As String) As VDTFile
    Dim vdt As New VDTFile
    vdt.setColTypes(New Integer() {VDTFile.TYPE_STR, VDTFile.TYPE_STR})
    vdt.colNames = New String() {"vrpparameter", "vrpvalue"}
    For j As Integer = 0 To rows.GetLength(0) - 1
      Dim row As VdtRow = vdt.addNewRow()
      row.setStr(0, rows(j, 0))
      row.setStr(1, rows(j, 1))
    Next
    Return vdt
  End Function

  <Fact>
  Public Sub VdtWritesReadsAndLooksUp()
    Dim path As String = FileUtils.CombinePath(_dir, "a.vdt")
    Assert.True(vrpTable({{"RSrvCh", "12"}, {"REnvID", "40000"}, {"RID", "5"}, {"OutVarName", "結果"}}).writeVdt(path))
    Dim vdt As New VDTFile
    Assert.True(vdt.readVdt(path, True))
    Dim ch, rid As Integer, env As Long, name As String = Nothing, s As Short = 9
    Assert.True(vdt.getRSrvCh(ch) AndAlso vdt.getRID(rid) AndAlso vdt.getREnvID(env) AndAlso vdt.getOutVarName(name))
    Assert.Equal({12, 5}, {ch, rid})
    Assert.Equal(40000L, env)
    Assert.Equal("結果", name)
    ' 40000 exceeds the Short maximum 32767, so the lookup fails and s keeps 9.
    Assert.False(vdt.lookupShortValue(0, "REnvID", 1, s))
    Assert.Equal(9S, s)
    Assert.False(vdt.lookupIntValue(0, "none", 1, ch))

    Dim other As New VDTFile
    other.setColTypes(New Integer() {VDTFile.TYPE_INT, VDTFile.TYPE_DOUBLE, VDTFile.TYPE_STR})
    other.colNames = New String() {"n", "d", "s"}
    Dim r As VdtRow = other.addNewRow()
    r.setInt(0, 7) : r.setDouble(1, 1.5) : r.setStr(2, "x,y")
    Assert.True(other.writeVdt(path))
    Dim isVrp As Boolean = True
    Assert.True(vdt.checkHeaderForVRP(path, isVrp))
    Assert.False(isVrp)
    ' The True flag needs the parameter/value shape; this table has columns n, d and s, so only
    ' the plain read succeeds.
    Assert.False(vdt.readVdt(path, True))
    Assert.True(vdt.readVdt(path))
    Assert.Equal(1.5, vdt.getRow(0).getDouble(1))
    ' The search matches a whole string cell, comma included; the int cell reads back as "7".
    Assert.Equal("7", vdt.searchRowWithString(2, "x,y").getStr(0))

    Dim bytes() As Byte = File.ReadAllBytes(path)
    ' Cutting the last 12 bytes leaves a truncated table that fails to read.
    File.WriteAllBytes(path, bytes.Take(bytes.Length - 12).ToArray())
    Assert.False(vdt.readVdt(path))
  End Sub

End Class
