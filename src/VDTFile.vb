Imports System
Imports System.Collections.Generic
Imports System.IO


''' <summary>
''' Holds a table of typed columns and rows in memory, loads and saves it in the binary layout
''' parsed by readVdt, and answers key/value lookups where column 0 holds a key and column 1 its
''' value.
''' </summary>
Public Class VDTFile
    Public Const TYPE_ANY As Integer = 0
    Public Const TYPE_STR As Integer = 1
    Public Const TYPE_INT As Integer = 2
    Public Const TYPE_DOUBLE As Integer = 3
    Public Const TYPE_UNKNOWN As Integer = 4
    Public Const TYPE_ANY_S As String = "ANY"
    Public Const TYPE_STR_S As String = "STR"
    Public Const TYPE_INT_S As String = "INT"
    Public Const TYPE_DOUBLE_S As String = "DBL"
    Public Const TYPE_UNKNOWN_S As String = "UNK"
    ''' <summary>
    ''' One TYPE_* code per column. Its length is nCol and sets the width of every row that
    ''' addNewRow creates.
    ''' </summary>
    Private _colTypes As Integer()
    Private _colNames As String()
    ''' <summary>
    ''' Rows in file order. getRow, searchRowWithString, readVdt and writeVdt all address them by
    ''' index.
    ''' </summary>
    Private _rows As New List(Of VdtRow)

    Public ReadOnly Property nRow() As Integer
        Get
            Return _rows.Count
        End Get
    End Property

    Public ReadOnly Property nCol() As Integer
        Get
            Return _colTypes.Length
        End Get
    End Property

    ''' <summary>
    ''' Returns the internal array itself, so changing an element through this property changes the
    ''' table's column types.
    ''' </summary>
    Public ReadOnly Property colTypes() As Integer()
        Get
            Return _colTypes
        End Get
    End Property

    Public Property colNames() As String()
        Get
            Return _colNames
        End Get
        Set(ByVal value As String())
            _colNames = value
        End Set
    End Property

    ''' <summary>
    ''' The arrays are reset to one element rather than Nothing, so nCol and colNames can still be
    ''' read after clearing.
    ''' </summary>
    Public Sub clear()
        ReDim _colTypes(0)
        ReDim _colNames(0)
        _rows.Clear()
    End Sub

    ''' <summary>
    ''' Drops all rows and stores the caller's array itself, not a copy, so later changes the caller
    ''' makes to it show through here. Column names are reset to empty strings.
    ''' </summary>
    Public Function setColTypes(ByVal colTypes As Integer()) As Boolean
        clear()
        _colTypes = colTypes
        ReDim _colNames(colTypes.Length)
        For j As Integer = 0 To colTypes.Length - 1
            _colNames(j) = ""
        Next
        Return True
    End Function

    ''' <summary>
    ''' The row is sized from the current column count, so setColTypes must run before rows are
    ''' added.
    ''' </summary>
    Public Function addNewRow() As VdtRow
        Dim row As New VdtRow(_colTypes.Length)
        _rows.Add(row)
        Return row
    End Function

    Public Function getRow(ByVal irow As Integer) As VdtRow
        ' An out-of-range index gives Nothing instead of an exception.
        If irow < 0 Or irow >= nRow Then Return Nothing
        Return _rows(irow)
    End Function

    ''' <summary>
    ''' Linear scan that returns the first row whose cell matches. getStr converts non-string cells
    ''' with CStr, so an INT column can be matched by its text, such as "42".
    ''' </summary>
    Public Function searchRowWithString(ByVal jcol As Integer, ByVal s As String) As VdtRow
        If jcol < 0 Or jcol >= nCol Then Return Nothing
        Dim row As VdtRow
        For irow As Integer = 0 To _rows.Count - 1
            row = _rows(irow)
            If row.getStr(jcol) = s Then
                Return row
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the row by key, then parses its value cell as Short. Both a missing key and a failed
    ''' parse give False.
    ''' </summary>
    Public Function lookupShortValue(ByVal jcolKey As Integer, ByVal key As String, _
    ByVal jcolValue As Integer, ByRef value As Short) As Boolean
        Dim row As VdtRow = searchRowWithString(jcolKey, key)
        If Not row Is Nothing Then
            Try
                ' If Parse throws (for example "40000" overflows Short, or the text is not
                ' numeric), value is never assigned and keeps whatever the caller passed in.
                value = Short.Parse(row.getStr(jcolValue))
                Return True
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function

    Public Function lookupIntValue(ByVal jcolKey As Integer, ByVal key As String, _
    ByVal jcolValue As Integer, ByRef value As Integer) As Boolean
        Dim row As VdtRow = searchRowWithString(jcolKey, key)
        If Not row Is Nothing Then
            Try
                value = Integer.Parse(row.getStr(jcolValue))
                Return True
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function

    Public Function lookupLongValue(ByVal jcolKey As Integer, ByVal key As String, _
    ByVal jcolValue As Integer, ByRef value As Long) As Boolean
        Dim row As VdtRow = searchRowWithString(jcolKey, key)
        If Not row Is Nothing Then
            Try
                value = Long.Parse(row.getStr(jcolValue))
                Return True
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function


    ''' <summary>
    ''' Does no parsing, so it returns True whenever the key row exists, whatever the value cell
    ''' holds.
    ''' </summary>
    Public Function lookupStrValue(ByVal jcolKey As Integer, ByVal key As String, _
    ByVal jcolValue As Integer, ByRef value As String) As Boolean
        Dim row As VdtRow = searchRowWithString(jcolKey, key)
        If Not row Is Nothing Then
            value = row.getStr(jcolValue)
            Return True
        End If
        Return False
    End Function

    'Get right side for parameter
    Public Function getRSrvCh(ByRef RSrvCh As Integer) As Boolean
        ' These parameter getters all use column 0 as the key and column 1 as the value, the same
        ' pair checkHeaderForVRP expects under the names vrpparameter and vrpvalue.
        Return lookupIntValue(0, "RSrvCh", 1, RSrvCh)
    End Function
    Public Function getREnvID(ByRef REnvID As Long) As Boolean
        Return lookupLongValue(0, "REnvID", 1, REnvID)
    End Function
    Public Function getRID(ByRef RID As Integer) As Boolean
        Return lookupIntValue(0, "RID", 1, RID)
    End Function
    Public Function getOutVarName(ByRef OutVarName As String) As Boolean
        Return lookupStrValue(0, "OutVarName", 1, OutVarName)
    End Function

    'type conversion
    Public Shared Function TypeInt2Str(ByVal iType As Integer) As String
        Select Case iType
            Case TYPE_ANY : Return TYPE_ANY_S
            Case TYPE_STR : Return TYPE_STR_S
            Case TYPE_INT : Return TYPE_INT_S
            Case TYPE_DOUBLE : Return TYPE_DOUBLE_S
            Case Else : Return TYPE_UNKNOWN_S
        End Select
    End Function
    Public Shared Function TypeStr2Int(ByVal sType As String) As Integer
        Select Case sType
            Case TYPE_ANY_S : Return TYPE_ANY
            Case TYPE_STR_S : Return TYPE_STR
            Case TYPE_INT_S : Return TYPE_INT
            Case TYPE_DOUBLE_S : Return TYPE_DOUBLE
            Case Else : Return TYPE_UNKNOWN
        End Select
    End Function

    'VDT file read/write
    Private Const VER_CHECK_STR As String = "vms2005rowformat"
    ''' <summary>
    ''' Parses only the column count, the row count and the column names, without reading the row
    ''' data. It returns True when that much parsed, and sets bVDT4VRP separately when the first two
    ''' names mark a parameter table.
    ''' </summary>
    Public Function checkHeaderForVRP(ByVal vdtPath As String, ByRef bVDT4VRP As Boolean) As Boolean
        Dim ncolV As Integer, nrowV As Integer
        clear()
        bVDT4VRP = False
        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(vdtPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim bufLen As Integer = fs.Length
            ' At most the first 4096 bytes are read, so the column names must end within that
            ' window or the name scan returns -1.
            Dim buf1 As Integer = IIf(bufLen > 4096, 4096, bufLen)
            Dim fbuf(buf1 - 1) As Byte
            fs.Read(fbuf, 0, buf1)
            Dim cur As Integer = 0
            cur = readBufInt(fbuf, cur, ncolV)
            If cur < 0 Then Return False
            cur = readBufInt(fbuf, cur, nrowV)
            If cur < 0 Then Return False
            ' Ensures the ncolV four-byte type codes fit in the buffer before they are skipped.
            ' For example, with 20 bytes left, at most 5 columns are accepted.
            If ncolV < 0 OrElse nrowV < 0 OrElse ncolV > (fbuf.Length - cur) \ 4 Then Return False
            ' Skips the type codes without reading them; only the names matter here.
            cur += 4 * ncolV

            ReDim _colNames(ncolV - 1)
            For j As Integer = 0 To ncolV - 1
                _colNames(j) = ""
            Next
            For j As Integer = 0 To ncolV - 1
                cur = readBufStrEndWith0A(fbuf, cur, _colNames(j))
                If cur < 0 Then Return False
            Next
            If ncolV >= 2 AndAlso _colNames(0) = "vrpparameter" AndAlso _colNames(1) = "vrpvalue" Then
                bVDT4VRP = True
            End If
        Catch ex As Exception
            Return False
        Finally
            If Not fs Is Nothing Then fs.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Layout: column count and row count as Int32, one Int32 type code per column,
    ''' newline-terminated names, the marker, fixed-width rows, then one string table per STR
    ''' column. Any parse failure or exception gives False.
    ''' </summary>
    Public Function readVdt(ByVal vdtPath As String, _
    Optional ByVal bCheckVRPHeader As Boolean = False) As Boolean
        Dim ncolV As Integer, nrowV As Integer
        Dim bVDT4VRP As Boolean

        If bCheckVRPHeader Then
            If Not checkHeaderForVRP(vdtPath, bVDT4VRP) Then
                Return False
            End If
            If Not bVDT4VRP Then Return False
        End If
        ' Runs after the header check because checkHeaderForVRP itself fills _colNames.
        clear()

        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(vdtPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim bufLen As Integer = fs.Length
            Dim fbuf(bufLen - 1) As Byte

            fs.Read(fbuf, 0, bufLen)
            Dim cur As Integer = 0

            cur = readBufInt(fbuf, cur, ncolV)
            cur = readBufInt(fbuf, cur, nrowV)
            If ncolV < 0 OrElse nrowV < 0 OrElse ncolV > (fbuf.Length - cur) \ 4 Then Return False

            Dim colTypes(ncolV - 1) As Integer
            Dim nStrCol As Integer = 0
            For j As Integer = 0 To ncolV - 1
                cur = readBufInt(fbuf, cur, colTypes(j))
                If colTypes(j) = TYPE_STR Then nStrCol += 1
            Next
            ' Also allocates _colNames, which the next loop fills by reference.
            setColTypes(colTypes)

            Dim s As String
            For j As Integer = 0 To ncolV - 1
                cur = readBufStrEndWith0A(fbuf, cur, _colNames(j))
            Next

            Dim chk As String
            ' The marker is compared as text decoded with code page 932. A mismatch rejects the
            ' file before any row is read.
            chk = System.Text.Encoding.GetEncoding(932).GetString(fbuf, cur, VER_CHECK_STR.Length)
            If chk <> VER_CHECK_STR Then Return False
            cur += VER_CHECK_STR.Length

            ' Bytes per row. For example, INT, STR and DBL columns give 4 + 4 + 8 = 16, so 10 rows
            ' need 160 bytes after the marker. ANY and UNKNOWN columns take no bytes and are left
            ' unset.
            Dim rowBytes As Long = 0
            For jcol As Integer = 0 To ncolV - 1
                Select Case _colTypes(jcol)
                    Case TYPE_INT, TYPE_STR
                        rowBytes += 4
                    Case TYPE_DOUBLE
                        rowBytes += 8
                End Select
            Next
            ' The product is computed in Long so a huge row count cannot overflow before it is
            ' compared with the bytes left.
            If rowBytes > 0 AndAlso CLng(nrowV) * rowBytes > CLng(fbuf.Length - cur) Then Return False

            Dim row As VdtRow
            For irow As Integer = 0 To nrowV - 1
                row = addNewRow()
                For jcol As Integer = 0 To ncolV - 1
                    Select Case _colTypes(jcol)
                        Case TYPE_INT
                            Dim ival As Integer
                            cur = readBufInt(fbuf, cur, ival)
                            row.setInt(jcol, ival)
                        Case TYPE_DOUBLE
                            Dim dval As Double
                            cur = readBufDouble(fbuf, cur, dval)
                            row.setDouble(jcol, dval)
                        ' STR cells first hold the Int32 index into their column's string table.
                        ' The loop further down swaps each index for its text.
                        Case TYPE_STR
                            Dim ival As Integer
                            cur = readBufInt(fbuf, cur, ival)
                            row.setInt(jcol, ival)
                    End Select
                Next
            Next

            ' One index-to-text map per STR column, in column order.
            Dim strMaps As New List(Of Dictionary(Of Integer, String))
            Dim map As Dictionary(Of Integer, String)
            Dim sep As String() = {","}
            For jcol As Integer = 0 To nStrCol - 1
                s = ""
                cur = readBufStrEndWith0A(fbuf, cur, s)
                ' Each table starts with a line holding its entry count. Text that is not a number
                ' throws, and readVdt returns False.
                Dim nmapEnt As Integer = Integer.Parse(s)
                map = New Dictionary(Of Integer, String)
                For ientry As Integer = 0 To nmapEnt - 1
                    s = ""
                    cur = readBufStrEndWith0A(fbuf, cur, s)
                    ' Each entry is a line of the form "index,text"; only the first comma separates them.
                    Dim items() As String = s.Split(sep, 2, StringSplitOptions.None)
                    Dim idx As Integer = Integer.Parse(items(0))
                    Dim s1 As String = items(1)
                    map(idx) = s1
                Next
                strMaps.Add(map)
            Next
            Dim value As String
            Dim idx1 As Integer, istrCol As Integer = 0
            ' istrCol counts only STR columns, so the nth STR column uses the nth map. An index
            ' with no entry throws KeyNotFoundException and readVdt returns False.
            For jcol As Integer = 0 To ncolV - 1
                Select Case _colTypes(jcol)
                    Case TYPE_STR
                        For irow As Integer = 0 To nrowV - 1
                            row = _rows(irow)
                            idx1 = row.getInt(jcol)
                            value = strMaps(istrCol)(idx1)
                            row.setStr(jcol, value)
                        Next
                        istrCol += 1
                End Select
            Next
        Catch ex As Exception
                ' Rows already added stay in the table when this returns False.
                Return False
        Finally
            If Not fs Is Nothing Then fs.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes the layout that readVdt parses. FileMode.Create replaces an existing file, and any
    ''' exception gives False.
    ''' </summary>
    Public Function writeVdt(ByVal vdtPath As String) As Boolean
        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(vdtPath, FileMode.Create, FileAccess.Write, FileShare.Read)
            writeInt(fs, nCol)
            writeInt(fs, nRow)
            For jcol As Integer = 0 To nCol - 1
                writeInt(fs, colTypes(jcol))
            Next
            For jcol As Integer = 0 To nCol - 1
                writeStrEndWith0A(fs, colNames(jcol))
            Next

            writeStrAsCharSeq(fs, VER_CHECK_STR)

            ' Built before the rows are written, because each STR cell is stored as its index in
            ' these maps.
            Dim strMaps As Dictionary(Of Integer, Dictionary(Of String, Integer)) = genStrToIntMaps()
            Dim row As VdtRow
            Dim s As String
            Dim idx As Integer
            Dim map As Dictionary(Of String, Integer)
            For irow As Integer = 0 To nRow - 1
                row = _rows(irow)
                For jcol As Integer = 0 To nCol - 1
                    Select Case _colTypes(jcol)
                        Case TYPE_INT
                            writeInt(fs, row.getInt(jcol))
                        Case TYPE_DOUBLE
                            writeDouble(fs, row.getDouble(jcol))
                        Case TYPE_STR
                            s = row.getStr(jcol)
                            ' A cell whose text was never set cannot be a dictionary key, so the
                            ' throw here ends the write with False.
                            idx = strMaps(jcol)(s)
                            writeInt(fs, idx)
                    End Select
                Next
            Next

            'String maps
            Dim colIdx As New List(Of Integer)
            ' The keys are sorted so the tables come out in column order, which is the order
            ' readVdt pairs them with STR columns.
            For Each idx1 As Integer In strMaps.Keys
                colIdx.Add(idx1)
            Next
            colIdx.Sort()
            For Each idx1 As Integer In colIdx
                map = strMaps(idx1)
                writeStrEndWith0A(fs, map.Values.Count.ToString())
                ' Each name is placed at its own index, so the lines come out as 0 to n-1 whatever
                ' order the dictionary enumerates keys in.
                Dim nameL(map.Keys.Count - 1) As String
                Dim ientry As Integer
                For Each s In map.Keys
                    ientry = map(s)
                    nameL(ientry) = s
                Next
                For i As Integer = 0 To nameL.Length - 1
                    Dim line As String = String.Format("{0},{1}", i, nameL(i))
                    writeStrEndWith0A(fs, line)
                Next
            Next
        Catch ex As Exception
            Return False
        Finally
            If Not fs Is Nothing Then fs.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' For each STR column, numbers its distinct strings in order of first appearance. For example,
    ''' rows "a", "b", "a" give a→0 and b→1.
    ''' </summary>
    Private Function genStrToIntMaps() As Dictionary(Of Integer, Dictionary(Of String, Integer))
        Dim strMaps As New Dictionary(Of Integer, Dictionary(Of String, Integer))
        'col idx, map
        Dim sList As New Dictionary(Of String, Boolean)
        Dim row As VdtRow
        For jcol As Integer = 0 To nCol - 1
            If _colTypes(jcol) = TYPE_STR Then
                sList.Clear()
                For irow As Integer = 0 To nRow - 1
                    row = _rows(irow)
                    Dim s As String = row.getStr(jcol)
                    sList(s) = True
                Next
                Dim map As New Dictionary(Of String, Integer)
                Dim idx As Integer = 0
                For Each s As String In sList.Keys
                    map(s) = idx
                    idx += 1
                Next
                strMaps(jcol) = map
            End If
        Next
        Return strMaps
    End Function

    ''' <summary>
    ''' Decodes four bytes in the platform's byte order and returns the position after them. Too few
    ''' remaining bytes makes BitConverter throw, and the callers' Try catches it.
    ''' </summary>
    Private Function readBufInt(ByRef buf As Byte(), ByVal iStart As Integer, _
    ByRef value As Integer) As Integer
        value = BitConverter.ToInt32(buf, iStart)
        Return iStart + 4
    End Function

    Private Function readBufDouble(ByRef buf As Byte(), ByVal iStart As Integer, _
    ByRef value As Double) As Integer
        value = BitConverter.ToDouble(buf, iStart)
        Return iStart + 8
    End Function

    ''' <summary>
    ''' Scans from iStart to the next 0x0A byte and decodes the bytes before it with code page 932.
    ''' It returns the position after the newline, or -1 with value unchanged when none is found.
    ''' For example, "ab" followed by 0x0A at offset 10 gives "ab" and returns 13.
    ''' </summary>
    Private Function readBufStrEndWith0A(ByRef buf As Byte(), ByVal iStart As Integer, _
     ByRef value As String) As Integer
        Dim found As Boolean = False
        Dim nByte As Integer = 0
        For i As Integer = iStart To buf.Length - 1
            If buf(i) = &HA Then
                found = True
                nByte = (i - iStart)
                Exit For
            End If
        Next
        If found Then
            value = System.Text.Encoding.GetEncoding(932).GetString(buf, iStart, nByte)
            Return iStart + nByte + 1
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Uses the same byte order as readBufInt, so values read back unchanged on the same platform.
    ''' </summary>
    Private Sub writeInt(ByRef fs As FileStream, ByVal value As Integer)
        Dim buf() As Byte = BitConverter.GetBytes(value)
        fs.Write(buf, 0, buf.Length)
    End Sub

    Private Sub writeDouble(ByRef fs As FileStream, ByVal value As Double)
        Dim buf() As Byte = BitConverter.GetBytes(value)
        fs.Write(buf, 0, buf.Length)
    End Sub

    ''' <summary>
    ''' Pairs with readBufStrEndWith0A. Text that itself contains a 0x0A byte would be split when
    ''' read back.
    ''' </summary>
    Private Sub writeStrEndWith0A(ByRef fs As FileStream, ByVal value As String)
        writeStrAsCharSeq(fs, value)
        Dim buf1() As Byte = {&HA}
        fs.Write(buf1, 0, buf1.Length)
    End Sub

    ''' <summary>
    ''' Writes no terminator or length, so the reader must already know how many bytes to take.
    ''' </summary>
    Private Sub writeStrAsCharSeq(ByRef fs As FileStream, ByVal value As String)
        Dim buf() As Byte = System.Text.Encoding.GetEncoding(932).GetBytes(value)
        fs.Write(buf, 0, buf.Length)
    End Sub
End Class

''' <summary>
''' One table row, stored as boxed cells. Its getters convert with CInt, CLng, CDbl or CStr, so a
''' cell can be read as a different type than the one it was set as.
''' </summary>
Public Class VdtRow
    Private _row As Object()
    ''' <summary>
    ''' The bound checked by every accessor. The parameterless constructor leaves it at 0, so every
    ''' access on such a row is out of range.
    ''' </summary>
    Private _ncol As Integer = 0
    Public Sub New()
    End Sub
    Public Sub New(ByVal nCol As Integer)
        ReDim _row(nCol)
        _ncol = nCol
    End Sub
    'readonly access
    Public Function getInt(ByVal jcol As Integer) As Integer
        ' An out-of-range column gives Nothing, which for Integer is 0, so it cannot be told apart
        ' from a stored 0.
        If jcol < 0 Or jcol >= _ncol Then Return Nothing
        Return CInt(_row(jcol))
    End Function
    Public Function getLong(ByVal jcol As Integer) As Long
        If jcol < 0 Or jcol >= _ncol Then Return Nothing
        Return CLng(_row(jcol))
    End Function
    Public Function getDouble(ByVal jcol As Integer) As Double
        If jcol < 0 Or jcol >= _ncol Then Return Nothing
        Return CDbl(_row(jcol))
    End Function
    Public Function getStr(ByVal jcol As Integer) As String
        If jcol < 0 Or jcol >= _ncol Then Return Nothing
        Return CStr(_row(jcol))
    End Function
    'write access
    Public Function setInt(ByVal jcol As Integer, ByVal value As Integer) As Boolean
        If jcol < 0 Or jcol >= _ncol Then Return False
        ' Replaces the boxed value whatever it held before. readVdt relies on this when it swaps a
        ' string index for its text.
        _row(jcol) = value
        Return True
    End Function
    Public Function setLong(ByVal jcol As Integer, ByVal value As Long) As Boolean
        If jcol < 0 Or jcol >= _ncol Then Return False
        _row(jcol) = value
        Return True
    End Function
    Public Function setDouble(ByVal jcol As Integer, ByVal value As Double) As Boolean
        If jcol < 0 Or jcol >= _ncol Then Return False
        _row(jcol) = value
        Return True
    End Function
    Public Function setStr(ByVal jcol As Integer, ByVal value As String) As Boolean
        If jcol < 0 Or jcol >= _ncol Then Return False
        _row(jcol) = value
        Return True
    End Function

End Class
