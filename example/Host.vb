''' <summary>
''' Stand-in for the host program's object (vmsObj) over a work folder that holds the flow
''' (iconNameListFile.txt, ListOfIconLinkInfo.txt, sysProcCallSpec.txt) and the icons' ifo files.
''' Messages go to the console.
''' </summary>
Public Class Host
  Public Shared ReadOnly FLOW_FILES() As String = {"iconNameListFile.txt", "ListOfIconLinkInfo.txt", "sysProcCallSpec.txt"}

  Private _workDir As String
  Private _key As Short
  Private _icons As New VRPNetIcons()
  Private _links As New VRPNetLinks()

  Public Property runisOK As Boolean

  Public Sub New(ByVal workDir As String, ByVal key As Short)
    _workDir = Path.GetFullPath(workDir)
    _key = key
    _icons.LoadIconInfoFile(Path.Combine(_workDir, FLOW_FILES(0)), Path.Combine(_workDir, FLOW_FILES(2)), _workDir)
    _links.LoadLinkInfoFile(Path.Combine(_workDir, FLOW_FILES(1)))
  End Sub

  Public Function getMyIconKey() As Short
    Return _key
  End Function

  Public Function getMyInfoFile() As String
    Return _icons.GetIconOf(_key).IfoPath
  End Function

  ' per input of this icon, the link from its parent (FromName "" when none)
  Private Function parentLinks() As List(Of VRPNetLink)
    Dim links As New List(Of VRPNetLink)
    For Each name As String In _icons.GetIconOf(_key).GetInputs()
      Dim fromKey As Integer, fromName As String = ""
      _links.GetFromOf(_key, name, fromKey, fromName)
      links.Add(New VRPNetLink(fromKey, fromName, _key, name))
    Next
    Return links
  End Function

  ' per input, the vdt file of the parent output linked to it ("" when none)
  Public Sub getMyInputFiles(ByRef ic As Short, ByRef inputFiles() As String)
    Dim links As List(Of VRPNetLink) = parentLinks()
    ic = CShort(links.Count)
    inputFiles = links.Select(Function(l) If(l.FromName = "", "", _
      Path.Combine(_workDir, String.Format("vdmNode{0}.{1}.vdt", l.FromKey, l.FromName)))).ToArray()
  End Sub

  ' per input, the parent icon's name
  Public Sub getMyParentIconNames(ByRef ic As Short, ByRef parentNames() As String)
    Dim links As List(Of VRPNetLink) = parentLinks()
    ic = CShort(links.Count)
    parentNames = links.Select(Function(l) If(_icons.GetIconOf(l.FromKey) Is Nothing, "", _icons.GetIconOf(l.FromKey).Name)).ToArray()
  End Sub

  Public Function systemRoot() As String
    Return _workDir
  End Function

  Public Function systemUserRoot() As String
    Return _workDir
  End Function

  Public Sub printMsgToVMS(ByVal msg As String)
    Console.WriteLine(msg)
  End Sub

  ' the licence check's message window
  Public Sub prtMessage(ByVal msg As String)
    Console.WriteLine(msg)
  End Sub

  Public Sub setIOInfo_v2(ByVal inCount As Integer, ByVal inNames() As String, ByVal inChangable As Boolean, _
                          ByVal outCount As Integer, ByVal outNames() As String, ByVal outChangable As Boolean, _
                          ByVal imageName As String, ByVal helpContext As String, ByVal helpPath As String)
    Console.WriteLine("in=({0}) out=({1}) image={2} help={3} {4}", String.Join(",", inNames), String.Join(",", outNames), _
                      imageName, helpContext, helpPath)
  End Sub

  ' the flow form of the icon: this object
  Public Function getVmsPrjFlow(ByVal key As Short) As Object
    Return Me
  End Function

  ' copies the flow files and the icons' ifo (and RData) files into folder
  Public Sub mnuPrjFlowExportIcon(ByVal folder As String)
    For Each f As String In FLOW_FILES
      File.Copy(Path.Combine(_workDir, f), Path.Combine(folder, f), True)
    Next
    For i As Integer = 0 To _icons.Count - 1
      Dim ifoPath As String = _icons.GetIconInfo(i).IfoPath
      For Each f As String In {ifoPath, FileUtils.ChangeFileExt(ifoPath, "ifo", "RData")}
        If File.Exists(f) Then File.Copy(f, Path.Combine(folder, Path.GetFileName(f)), True)
      Next
    Next
  End Sub
End Class
