''' <summary>
''' File and folder helpers shared by VarInfo, VRPNetIcon, VRPNetwork and RServConnector.
''' </summary>
Public Class FileUtils

  ''' <summary>
  ''' "d/a.vdt", "vdt", "rdata" gives "d/a.rdata". The extension is compared without case, and a
  ''' path that does not end in .fromExt comes back unchanged.
  ''' </summary>
  Public Shared Function ChangeFileExt(ByVal path As String, ByVal fromExt As String, ByVal toExt As String) As String
    Dim ext As String = "." & fromExt
    If path IsNot Nothing AndAlso path.EndsWith(ext, StringComparison.OrdinalIgnoreCase) Then
      Return path.Substring(0, path.Length - ext.Length) & "." & toExt
    End If
    Return path
  End Function

  Public Shared Function CombinePath(ByVal dir As String, ByVal name As String) As String
    Return IO.Path.Combine(dir, name)
  End Function

  ''' <summary>
  ''' Creates a new, empty folder under the temp folder whose name starts with prefix.
  ''' </summary>
  Public Shared Function GetOneTempDir(ByVal prefix As String) As String
    Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), prefix & Guid.NewGuid().ToString("N"))
    IO.Directory.CreateDirectory(dir)
    Return dir
  End Function

  ''' <summary>
  ''' True when R_HOME names a folder whose bin folder holds R.
  ''' </summary>
  Public Shared Function checkIsRProperlyInstalled(ByVal bShowMsg As Boolean) As Boolean
    Dim rHome As String = Environment.GetEnvironmentVariable("R_HOME")
    If Not String.IsNullOrEmpty(rHome) Then
      Dim binDir As String = IO.Path.Combine(rHome, "bin")
      If IO.File.Exists(IO.Path.Combine(binDir, "R")) OrElse IO.File.Exists(IO.Path.Combine(binDir, "R.exe")) Then
        Return True
      End If
    End If
    If bShowMsg Then
      Msg.Show(String.Format("R が見つかりません。環境変数 R_HOME を確認してください。(R_HOME={0})", rHome), Msg.ERR)
    End If
    Return False
  End Function

End Class
