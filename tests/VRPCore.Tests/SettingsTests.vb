' Tests registry lookups, the system and user configuration levels, and the log, using the install
' fixture's root. Configuration files go to VRPConf's fixed paths, and Dispose deletes both so no
' test sees another's settings.
Imports Microsoft.Win32

<Collection("install")>
Public Class SettingsTests
  Implements IDisposable

  Private _install As Install

  Public Sub New(ByVal install As Install)
    _install = install
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    File.Delete(VRPConf.VRP_SYS_CONF_PATH)
    File.Delete(VRPConf.VRP_USER_CONF_PATH)
  End Sub

  Private Sub writeConf(ByVal path As String, ByVal user As String, ByVal entries As String)
    File.WriteAllText(path, String.Format("<vrpConf><user name=""{0}"">{1}</user></vrpConf>", user, entries))
  End Sub

  <Fact>
  Public Sub RegInfoGivesInstallFolders()
    Assert.Equal(_install.Root, RegInfo.getVRPRootDir())
    Assert.True(File.Exists(New RServConnector().getRServerPath()))
    Assert.True(File.Exists(Path.Combine(RegInfo.getVRPLibDir(), "VRPlib.R")))
    ' an empty value falls back to the Wow6432Node key
    Assert.Equal(_install.Root, RegInfo.getValue("HKEY_LOCAL_MACHINE\SOFTWARE\none", Install.KEYS(1), "ROOTDIR"))
  End Sub

  <Fact>
  Public Sub ConfPrefersUserValuesAndSavesBothLevels()
    writeConf(VRPConf.VRP_SYS_CONF_PATH, "system", "<X value=""3"" /><B value=""yes"" />")
    writeConf(VRPConf.VRP_USER_CONF_PATH, SysUtils.getUserName(), "<X value=""5"" />")
    Dim conf As New VRPConf()
    Assert.True(conf.isSysLoaded AndAlso conf.isUserLoaded)
    ' User 5 wins over system 3 unless the last argument asks for the system level.
    Assert.Equal(5, conf.getIntValue("X", 0))
    Assert.Equal(3, conf.getIntValue("X", 0, False, True))
    Assert.True(conf.getBoolValue("B", True))
    Assert.Equal("d", conf.getStrValue("none", "d"))

    conf.setStrValue("Y", "u")
    conf.setIntValue("Z", 9, True)
    ' Y goes to the user level, Z with True to the system level, and X leaves the user level, so
    ' back reads the system value 3.
    conf.removeEntry("X")
    Assert.True(conf.save(False))
    Assert.True(conf.save(True))
    Dim back As New VRPConf()
    Assert.Equal(3, back.getIntValue("X", 0))
    Assert.Equal("u", back.getStrValue("Y", ""))
    Assert.Equal(9, back.getIntValue("Z", 0, False, True))

    ' Malformed XML leaves the system level unloaded.
    File.WriteAllText(VRPConf.VRP_SYS_CONF_PATH, "<vrpConf><user")
    Assert.False(New VRPConf().isSysLoaded)
  End Sub

  <Fact>
  Public Sub LogWritesOnlyIntoAnExistingFile()
    Dim logDir As String = FileUtils.GetOneTempDir("vrplog")
    Try
      writeConf(VRPConf.VRP_SYS_CONF_PATH, "system", String.Format(
                "<VRP_LOG_DIR_AUTO value=""False"" /><VRP_LOG_DIR value=""{0}"" /><VRP_LOG_DEBUG value=""True"" />", logDir))
      Dim log As New VRPLog(VRPLog.VRP_LOG_FILE_NAME)
      log.init()
      ' The log file does not exist yet, so this line is dropped and no file is created.
      log.printLn("lost")
      Dim logPath As String = Path.Combine(logDir, VRPLog.VRP_LOG_FILE_NAME)
      Assert.False(File.Exists(logPath))

      File.WriteAllText(logPath, "")
      ' init runs again once the file exists; error lines carry [ERROR], debug lines no tag, and
      ' the dropped line stays gone.
      log.init()
      Assert.True(log.debugOn)
      log.errLn("bad")
      log.debugLn("dbg")
      Dim lines() As String = File.ReadAllLines(logPath)
      Assert.Equal(2, lines.Length)
      Assert.EndsWith("] [ERROR] bad", lines(0))
      Assert.EndsWith("] dbg", lines(1))
    Finally
      Directory.Delete(logDir, True)
    End Try
  End Sub

End Class
