Imports System.Windows.Forms

''' <summary>
''' Writes flow folders as the host exports them, and answers the dialogs that a call opens.
''' </summary>
Public Class Flow

  Public Shared Function icon(ByVal func As String, ByVal ins As String, ByVal outs As String, ParamArray lines() As String) As IFOFile
    Dim ifo As New IFOFile
    ifo.addEntry("function", func)
    ifo.addEntry("入力テーブル名", ins.Split(","c))
    ifo.addEntry("出力テーブル名", outs.Split(","c))
    If lines.Length > 0 Then ifo.addEntry("定義", lines, True)
    Return ifo
  End Function

  Public Shared Sub write(ByVal dir As String, ByVal icons() As String, ByVal links() As String)
    File.WriteAllLines(Path.Combine(dir, "iconNameListFile.txt"), {"name,key,file"}.Concat(icons))
    File.WriteAllLines(Path.Combine(dir, "ListOfIconLinkInfo.txt"), {"fromKey,fromName,toKey,toName"}.Concat(links))
    File.WriteAllText(Path.Combine(dir, "sysProcCallSpec.txt"), "key,spec" & vbCrLf)
  End Sub

  ''' <summary>
  ''' While action runs, the export dialog gets exportDir (and file name "flow.R") and Export is
  ''' pressed; any other window (a message box) is closed and its title kept in shown.
  ''' </summary>
  Public Shared Sub answerDialogs(ByVal exportDir As String, ByVal shown As List(Of String), ByVal action As Action)
    Dim t As New Timer With {.Interval = 300}
    AddHandler t.Tick, Sub()
                         For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                           Dim dlg As RSrcExportForm = TryCast(f, RSrcExportForm)
                           If dlg IsNot Nothing Then
                             dlg.ExportDir = exportDir
                             dlg.ExportFileName = "flow.R"
                             CType(dlg.Controls("btExport"), Button).PerformClick()
                           ElseIf f.Visible Then
                             shown.Add(f.Text)
                             f.Close()
                           End If
                         Next
                       End Sub
    t.Start()
    Try
      action()
    Finally
      t.Dispose()
    End Try
  End Sub

End Class
