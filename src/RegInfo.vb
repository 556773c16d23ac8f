Imports Microsoft.Win32

Public Class RegInfo
  ''' <summary>
  ''' Each product has a key under SOFTWARE and a mirror under Wow6432Node, where a 32-bit install
  ''' on 64-bit Windows keeps its values.
  ''' </summary>
  Private Const VAP_KEY_PATH As String = "HKEY_LOCAL_MACHINE\SOFTWARE\TelsaTec Inc.\Visual Analytics Platform\INFO"
  Private Const VAP_KEY_PATH_WOW6432 As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\TelsaTec Inc.\Visual Analytics Platform\INFO"
  Private Const VRP_KEY_PATH As String = "HKEY_LOCAL_MACHINE\SOFTWARE\TelsaTec Inc.\Visual R Platform\INFO"
  Private Const VRP_KEY_PATH_WOW6432 As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\TelsaTec Inc.\Visual R Platform\INFO"

  Public Shared Function getVAPValue(ByVal key As String) As String
    Return getValue(VAP_KEY_PATH, VAP_KEY_PATH_WOW6432, key)
  End Function

  Public Shared Function getVRPValue(ByVal key As String) As String
    Return getValue(VRP_KEY_PATH, VRP_KEY_PATH_WOW6432, key)
  End Function

  ''' <summary>
  ''' Registry.GetValue returns the "" default when the key exists without the value, and Nothing
  ''' when the key itself is missing. An empty result falls back to the Wow6432Node key, so the
  ''' final result can still be Nothing. The stored value must be a string for DirectCast to
  ''' succeed.
  ''' </summary>
  Public Shared Function getValue(ByVal keyPath As String, ByVal keyPathWow6432 As String, ByVal key As String) As String
    Dim str As String = DirectCast(Registry.GetValue(keyPath, key, ""), String)
    If String.IsNullOrEmpty(str) Then
      'Wow6432Node配下を探してみる（64bitシステムで32bitインストールの場合）
      str = DirectCast(Registry.GetValue(keyPathWow6432, key, ""), String)
    End If
    Return str
  End Function

  Public Shared Function getVAPRootDir() As String
    Return getVAPValue("ROOTDIR")
  End Function

  Public Shared Function getVAPCmdDir() As String
    Dim dir As String = getVAPRootDir()
    ' Returns "" rather than a partial path when no root folder is registered; a root X gives
    ' X\Cmd.
    If String.IsNullOrEmpty(dir) Then
      Return ""
    End If
    Return IO.Path.Combine(dir, "Cmd")
  End Function

  Public Shared Function getVAPDataViewerDir() As String
    Dim dir As String = getVAPRootDir()
    If String.IsNullOrEmpty(dir) Then
      Return ""
    End If
    ' The relative part contains a backslash, so the result is two levels below the root:
    ' X\Cmd\dataViewer.
    Return IO.Path.Combine(dir, "Cmd\dataViewer")
  End Function

  Public Shared Function getVRPRootDir() As String
    Return getVRPValue("ROOTDIR")
  End Function

  ''' <summary>
  ''' Like the VAP helpers, returns "" when the root is unknown; otherwise root X gives X\Lib.
  ''' </summary>
  Public Shared Function getVRPLibDir() As String
    Dim dir As String = getVRPRootDir()
    If String.IsNullOrEmpty(dir) Then
      Return ""
    End If
    Return IO.Path.Combine(dir, "Lib")
  End Function
End Class
