Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Module VRPLicense
  ''' <summary>
  ''' msgWindow is late-bound: any object with a prtMessage method that takes the text works, and a
  ''' Nothing message is skipped.
  ''' </summary>
  Private Sub showMessage(ByVal msgWindow As Object, ByVal msg As String)
    If msg Is Nothing Then Return
    msgWindow.prtMessage(msg)
  End Sub

  Private Declare Ansi Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal dllToLoad As String) As IntPtr

  Private Declare Ansi Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal procedureName As String) As IntPtr

  Private Declare Ansi Function FreeLibrary Lib "kernel32" (ByVal hModule As IntPtr) As Boolean

  ''' <summary>
  ''' The native export must match this signature; it receives the major version text and the
  ''' registry key path and returns a status.
  ''' </summary>
  <UnmanagedFunctionPointer(CallingConvention.StdCall)> _
  Private Delegate Function CheckPasswd(ByVal version As String, ByVal path As String) As Integer

  Private Const PACKAGE_NAME As String = "Visual R Platform"
  Private Const PACKAGE_NAME_RUNTIME As String = "Visual R Platform Runtime"
  Private Const PACKAGE_REGKEY As String = "SOFTWARE\MivaRen.\Visual R Platform\INFO"
  Private Const PACKAGE_REGKEY_RUNTIME As String = "SOFTWARE\MivaRen.\Visual R Platform\RUNTIME"
  Private Const VAP_REGKEY As String = "SOFTWARE\MivaRen.\Visual Analytics Platform\INFO"


  ''' <summary>
  ''' Returns -3 when the package key or its VERSION is missing; returns -4 when the INFO key,
  ''' ROOTDIR, native library or export is missing; otherwise returns the native result.
  ''' </summary>
  Private Function vrpCheckPasswdCore(ByVal key As String) As Integer
    Dim regkey As RegistryKey

    regkey = Registry.LocalMachine.OpenSubKey(key, False)
    If regkey Is Nothing Then Return -3

    Dim val As String = DirectCast(regkey.GetValue("VERSION"), String)
    regkey.Close()
    If val Is Nothing OrElse val.Length = 0 Then Return -3

    ' Only the major part is passed on, so a VERSION of 1.4.0 becomes 1.
    If val.Length > 0 Then
      Dim tmp As String() = val.Split("."c)
      val = tmp(0)
    End If

    regkey = Registry.LocalMachine.OpenSubKey(VAP_REGKEY, False)
    If regkey Is Nothing Then Return -4

    Dim rootDir As String = DirectCast(regkey.GetValue("ROOTDIR"), String)
    regkey.Close()
    If rootDir Is Nothing OrElse Len(rootDir) = 0 Then Return -4

    Dim hDLL As IntPtr
    Dim fncptr As IntPtr

    Try
      hDLL = LoadLibrary(String.Format("{0}\Cmd\vmsTools.dll", rootDir))
      If hDLL = IntPtr.Zero Then Return -4

      fncptr = GetProcAddress(hDLL, "CheckPasswd")
      If fncptr = IntPtr.Zero Then Return -4

      Dim checkPasswdFunc As CheckPasswd = DirectCast( _
          Marshal.GetDelegateForFunctionPointer(fncptr, GetType(CheckPasswd)), CheckPasswd)

      Dim ret As Integer = checkPasswdFunc(val, key)
      Return ret
    Finally
      ' Runs on every exit path, including the early -4 returns.
      FreeLibrary(hDLL)
    End Try
  End Function

  Public Function vrpCheckPasswd(ByVal isRuntime As Boolean) As Integer
    If isRuntime Then
      Return vrpCheckPasswdCore(PACKAGE_REGKEY_RUNTIME)
    Else
      Return vrpCheckPasswdCore(PACKAGE_REGKEY)
    End If
  End Function

  ''' <summary>
  ''' check Visual R Platform license
  ''' </summary>
  ''' <param name="addonNames">add-on package names</param>
  ''' <param name="msgWindow">message window</param>
  ''' <returns>0: valid license</returns>
  Public Function vrpCheckLicense(ByVal addonNames As String, ByRef msgWindow As Object) As Integer
    ' Names are split on commas and matched exactly without trimming, so in A, B the second name
    ' is " B".
    If addonNames Is Nothing Then Return 999

    Dim addons() As String = addonNames.Split(","c)
    Dim ret As Integer = -1000

    If Array.IndexOf(addons, PACKAGE_NAME) > -1 Then
      ret = vrpCheckPasswd(False)
    End If

    ' The runtime package is tried when the full package is absent or its check failed, since the
    ' -1000 sentinel is negative too.
    If ret < 0 And Array.IndexOf(addons, PACKAGE_NAME_RUNTIME) > -1 Then
      ret = vrpCheckPasswd(True)
    End If

    ' -1000 gives 101, -3 or -4 gives 201 (licence data unavailable), -1 or -2 gives 202 (licence
    ' data invalid), and any non-negative result gives 0.
    Select Case ret
      Case -1000
        showMessage(msgWindow, "実行するには Visual R Platform の利用設定が必要です。")
        Return 101
      Case -4, -3
        showMessage(msgWindow, "Visual R Platform のライセンス情報が取得できませんでした。")
        Return 201
      Case -2, -1
        showMessage(msgWindow, "Visual R Platform のライセンス情報が正しくありません。")
        Return 202
      Case Is >= 0
        Return 0
    End Select

    ' Any other negative code ends up here and returns 999 without a message.
    Return 999
  End Function

End Module
