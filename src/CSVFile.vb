''' <summary>
''' Holds the whole file in memory as one string array per line; rows can differ in length, so each
''' column access is checked against its own row.
''' </summary>
Public Class CSVFile

#Region "enums"
  Public Enum DELIM
    COMMA = 0
    TAB = 1
    SEMICOLON = 2
    SPACE = 3
  End Enum
#End Region

#Region "privates"
  Private _elems As New List(Of String())
  Private _delim As DELIM = DELIM.COMMA
#End Region

#Region "publics"
  Public Property delimiter() As DELIM
    Get
      Return _delim
    End Get
    Set(ByVal value As DELIM)
      _delim = value
    End Set
  End Property
#End Region

#Region "methods"
  Public Function readFromFile(ByVal path As String, Optional maxLines As Integer = -1) As Boolean
    _elems.Clear()

    Dim sr As IO.StreamReader = Nothing
    Try
      sr = New IO.StreamReader(path, System.Text.Encoding.GetEncoding("shift_jis"))

      Dim sep As String()
      Dim options As StringSplitOptions
      Select Case _delim
        Case DELIM.COMMA
          sep = {","}
          options = StringSplitOptions.None
        Case DELIM.SEMICOLON
          sep = {";"}
          options = StringSplitOptions.None
        ' Tab and space drop empty fields, so a run of separators counts as one; comma and
        ' semicolon keep them, so "a,,b" gives three cells with an empty middle one.
        Case DELIM.TAB
          sep = {vbTab}
          options = StringSplitOptions.RemoveEmptyEntries
        Case DELIM.SPACE
          sep = {" "}
          options = StringSplitOptions.RemoveEmptyEntries
        Case Else
          sep = {","}
          options = StringSplitOptions.None
      End Select

      Dim ctr As Integer = 0
      Dim line As String = sr.ReadLine
      While Not line Is Nothing
        If maxLines >= 0 AndAlso ctr >= maxLines Then
          ' Jumping out of the Try still runs the Finally, so the reader is closed.
          GoTo lb_exit
        End If
        _elems.Add(line.Split(sep, options))
        ctr = ctr + 1
        line = sr.ReadLine
      End While

    Catch ex As Exception
      Return False
    Finally
      If sr IsNot Nothing Then sr.Close()
    End Try
lb_exit:
    Return True
  End Function

  Public Function nRows() As Integer
    Return _elems.Count
  End Function

  ''' <summary>
  ''' Returns -1 for a row index outside 0 to nRows()-1.
  ''' </summary>
  Public Function nCols(ByVal iRow As Integer) As Integer
    If iRow < 0 OrElse iRow >= nRows() Then
      Return -1
    Else
      Return _elems(iRow).Length
    End If
  End Function

  ''' <summary>
  ''' Returns Nothing for any row or column out of range, which GetInt and GetDouble treat as
  ''' failure.
  ''' </summary>
  Public Function GetString(ByVal iRow As Integer, ByVal jCol As Integer, bTrim As Boolean) As String
    If iRow < 0 OrElse iRow >= nRows() OrElse jCol < 0 OrElse jCol >= nCols(iRow) Then
      Return Nothing
    Else
      Dim s As String = _elems(iRow)(jCol)
      Return IIf(bTrim, s.Trim, s)
    End If
  End Function

  ''' <summary>
  ''' A missing cell gives False, an empty cell gives True with value Nothing, and a cell that won't
  ''' parse gives False with value left at 0.
  ''' </summary>
  Public Function GetInt(ByVal iRow As Integer, ByVal jCol As Integer, ByRef value As Integer?) As Boolean
    value = 0
    Dim elem As String = GetString(iRow, jCol, True)
    If elem Is Nothing Then Return False

    Try
      If elem = String.Empty Then
        value = Nothing
        GoTo lb_exit
      Else
        value = Integer.Parse(elem)
      End If
    Catch ex As Exception
      Return False
    End Try
lb_exit:
    Return True
  End Function

  ''' <summary>
  ''' Same outcomes as GetInt, parsed with Double.Parse under the current culture.
  ''' </summary>
  Public Function GetDouble(ByVal iRow As Integer, ByVal jCol As Integer, ByRef value As Double?) As Boolean
    value = 0
    Dim elem As String = GetString(iRow, jCol, True)
    If elem Is Nothing Then Return False

    Try
      If elem = String.Empty Then
        value = Nothing
        GoTo lb_exit
      Else
        value = Double.Parse(elem)
      End If
    Catch ex As Exception
      Return False
    End Try
lb_exit:
    Return True
  End Function
#End Region


End Class
