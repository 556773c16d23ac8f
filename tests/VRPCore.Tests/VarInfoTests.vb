''' <summary>
''' Checks derived names: output objects are vrp&lt;RID&gt;[["name"]], an input's rdataPath swaps
''' the vdt extension for rdata, and GenFilePathFromOutVarName builds
''' vdmNode&lt;key&gt;.&lt;name&gt; paths in a folder. The IconVars copy keeps paths but resets
''' parentRID to 0.
''' </summary>
Public Class VarInfoTests

  <Fact>
  Public Sub IconVarsNameRObjectsAndDataFiles()
    Dim vars As New IconVars()
    vars.setDefaultVaules()
    vars.RID = 7
    Assert.Equal("vrp7[[""result""]]", vars.RObjOutVarName(0))
    Assert.Equal("", vars(1))

    Dim v As VarInfo = vars.i.var(0)
    v.parentRID = 5
    v.parentOutVarName = "df"
    Assert.Equal("vrp5[[""df""]]", v.parentRObjOutVarName)
    v.vdtPath = "d/vdmNode5.df.VDT"
    Assert.Equal("d/vdmNode5.df.rdata", v.rdataPath)
    Assert.False(v.rdataExists)

    Dim o As VarInfo = vars.o.var(0)
    o.GenFilePathFromOutVarName("w", 7)
    Assert.Equal(Path.Combine("w", "vdmNode7.result.vdt"), o.vdtPath)
    Assert.Equal(Path.Combine("w", "vdmNode7.result.RData"), o.rdataPath)
    Assert.Null(vars.o.var(1))

    Dim copy As New IconVars(vars)
    Assert.Equal(0, copy.i.var(0).parentRID)
    Assert.Equal("d/vdmNode5.df.VDT", copy.i.var(0).vdtPath)
    Assert.Contains("parentRID       (5)", vars.ToString())
  End Sub

End Class
