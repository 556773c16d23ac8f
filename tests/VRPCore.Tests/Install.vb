' Builds an install root in a temp folder for the "install" test collection: RServer.exe and
' RServCommon.dll go to Cmd/dataViewer, VRPlib.R goes to Lib, and the ROOTDIR value under both
' registry keys then points at the root. Test parallelization is off because the registry and
' console are process-wide.
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays out a VAP/VRP root in a temp folder (the RServer stand-in and VRPlib.R) and points both
''' ROOTDIR values of Mono's registry at it; Dispose puts the registry back.
''' </summary>
Public Class Install
  Implements IDisposable

  Public Shared ReadOnly KEYS() As String = {
    "HKEY_LOCAL_MACHINE\SOFTWARE\TelsaTec Inc.\Visual Analytics Platform\INFO",
    "HKEY_LOCAL_MACHINE\SOFTWARE\TelsaTec Inc.\Visual R Platform\INFO"}
  Public ReadOnly Root As String = FileUtils.GetOneTempDir("vrproot")
  Private _old As New List(Of Object)

  Public Sub New()
    Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
    Dim srvDir As String = Directory.CreateDirectory(Path.Combine(Root, "Cmd", "dataViewer")).FullName
    For Each f As String In {"RServer.exe", "RServCommon.dll"}
      File.Copy(Path.Combine(bin, f), Path.Combine(srvDir, f))
    Next
    File.Copy(Path.Combine(bin, "VRPlib.R"), Path.Combine(Directory.CreateDirectory(Path.Combine(Root, "Lib")).FullName, "VRPlib.R"))
    For Each k As String In KEYS
      ' GetValue returns Nothing for a missing key or value, and that entry makes Dispose delete
      ' the value rather than restore it.
      _old.Add(Registry.GetValue(k, "ROOTDIR", Nothing))
      Registry.SetValue(k, "ROOTDIR", Root)
    Next
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    For i As Integer = 0 To KEYS.Length - 1
      If _old(i) Is Nothing Then
        ' The subkey path is the key name without its hive; DeleteValue with False ignores a value
        ' that is already gone.
        Registry.LocalMachine.CreateSubKey(KEYS(i).Substring("HKEY_LOCAL_MACHINE\".Length)).DeleteValue("ROOTDIR", False)
      Else
        Registry.SetValue(KEYS(i), "ROOTDIR", _old(i))
      End If
    Next
    Directory.Delete(Root, True)
  End Sub
End Class

<CollectionDefinition("install")>
Public Class InstallCollection
  Implements ICollectionFixture(Of Install)
End Class
