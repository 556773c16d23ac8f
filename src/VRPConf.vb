Imports System.Collections.Generic
Imports System.IO
Imports System.Xml

''' <summary>
''' VRP configuration class
''' - VRP preference settings are stored in this class
''' </summary>
Public Class VRPConf

  ''' <summary>VRP version</summary>
  Public Const VRP_VERSION As String = "1.4.0"

  ''' <summary>VRP system configuration file</summary>
  Public Const VRP_SYS_CONF_FILE As String = "vrpSysConf.xml"
  ''' <summary>
  ''' Resolved again on every access from RegInfo.getVRPRootDir, so the system and user files always
  ''' sit side by side in that one directory.
  ''' </summary>
  Public Shared ReadOnly Property VRP_SYS_CONF_PATH() As String
    Get
      Dim rootDir As String = RegInfo.getVRPRootDir()
      Return Path.Combine(rootDir, VRP_SYS_CONF_FILE)
    End Get
  End Property

  ''' <summary>VRP user configuration file</summary>
  Public Const VRP_USER_CONF_FILE As String = "vrpUserConf.xml"
  Public Shared ReadOnly Property VRP_USER_CONF_PATH() As String
    Get
      Dim rootDir As String = RegInfo.getVRPRootDir()
      Return Path.Combine(rootDir, VRP_USER_CONF_FILE)
    End Get
  End Property

  ''' <summary>system setting entries</summary>
  Private _mapSys As New Dictionary(Of String, Dictionary(Of String, String))()

  ''' <summary>user setting entries</summary>
  Private _mapUser As New Dictionary(Of String, Dictionary(Of String, String))()

  ''' <summary>
  ''' Set only when the matching file was opened and parsed to the end; if a file is missing or
  ''' malformed, its flag stays False and its map stays empty.
  ''' </summary>
  Private _isSysLoaded As Boolean = False
  Private _isUserLoaded As Boolean = False

  ''' <summary>constructor</summary>
  Public Sub New()

    ' clear
    _mapSys.Clear()
    _mapUser.Clear()

    ' load config file
    Dim rdr As XmlReader = Nothing
    ' Any failure here, such as a missing file, bad XML or a user element without a name
    ' attribute, is swallowed and only leaves _isSysLoaded False; the user file below is still
    ' read.
    Try
      rdr = XmlReader.Create(VRP_SYS_CONF_PATH)
      Dim root As XElement = XElement.Load(rdr)

      ' Each user element holds one child element per setting; the child's element name is the key
      ' and its value attribute is the value.
      For Each user As XElement In root.Elements("user")
        Dim name As String = user.Attribute("name").Value
        ' Only the user named system is kept from this file, so other users in it are ignored and
        ' are dropped when save(True) rewrites the file.
        If Not String.IsNullOrEmpty(name) AndAlso name = "system" Then   ' extract system setting entries
          Dim entry As New Dictionary(Of String, String)()
          For Each elem As XElement In user.Elements()
            Dim key As String = elem.Name.ToString()
            ' A child without a value attribute, or a repeated key, throws inside this Try and is
            ' skipped, so the first occurrence of a key wins.
            Try
              Dim value As String = elem.Attribute("value").Value
              entry.Add(key, value)
            Catch ex As Exception
            End Try
          Next
          ' A second system user element makes this Add throw, which ends the load and leaves
          ' _isSysLoaded False.
          _mapSys.Add(name, entry)
        End If
      Next

      _isSysLoaded = True

    Catch ex As Exception

    Finally
      If rdr IsNot Nothing Then rdr.Close()
    End Try

    ' Reset so that the Finally below does not close the system reader a second time if
    ' XmlReader.Create fails for the user file.
    rdr = Nothing
    Try
      rdr = XmlReader.Create(VRP_USER_CONF_PATH)
      Dim root As XElement = XElement.Load(rdr)

      For Each user As XElement In root.Elements("user")
        Dim name As String = user.Attribute("name").Value
        ' The filter is reversed here: every named user except system is kept, so one user file
        ' holds settings for several accounts, keyed by name.
        If Not String.IsNullOrEmpty(name) AndAlso name <> "system" Then  ' extract user setting entries
          Dim entry As New Dictionary(Of String, String)()
          For Each elem As XElement In user.Elements()
            Dim key As String = elem.Name.ToString()
            Try
              Dim value As String = elem.Attribute("value").Value
              entry.Add(key, value)
            Catch ex As Exception
            End Try
          Next
          _mapUser.Add(name, entry)
        End If
      Next

      _isUserLoaded = True

    Catch ex As Exception

    Finally
      If rdr IsNot Nothing Then rdr.Close()
    End Try
  End Sub

  Public ReadOnly Property isLoaded As Boolean
    Get
      ' True when at least one file was parsed; lookups at the other level still fall back to
      ' defaults.
      Return _isSysLoaded Or _isUserLoaded
    End Get
  End Property

  Public ReadOnly Property isSysLoaded As Boolean
    Get
      Return _isSysLoaded
    End Get
  End Property

  Public ReadOnly Property isUserLoaded As Boolean
    Get
      Return _isUserLoaded
    End Get
  End Property

  ''' <summary>print config entries</summary>
  Public Sub print(Optional ByVal title As String = "")
    If String.IsNullOrEmpty(title) Then
      Console.WriteLine("*** VRPConf contents ***")
    Else
      Console.WriteLine(title)
    End If

    Console.WriteLine("<< system settings >>")
    For Each sys As KeyValuePair(Of String, Dictionary(Of String, String)) In _mapSys
      Console.WriteLine(String.Format("((( {0} )))", sys.Key))
      For Each entry As KeyValuePair(Of String, String) In sys.Value
        Console.WriteLine(vbTab & String.Format("{0} = {1}", entry.Key, entry.Value))
      Next
    Next

    Console.WriteLine("<< user settings >>")
    For Each user As KeyValuePair(Of String, Dictionary(Of String, String)) In _mapUser
      Console.WriteLine(String.Format("((( {0} )))", user.Key))
      For Each entry As KeyValuePair(Of String, String) In user.Value
        Console.WriteLine(vbTab & String.Format("{0} = {1}", entry.Key, entry.Value))
      Next
    Next
  End Sub

  ''' <summary>
  ''' The name system selects _mapSys and any other name selects _mapUser; a missing user, missing
  ''' key or Nothing name raises inside a Try and returns False, leaving value untouched.
  ''' </summary>
  Private Function getEntry(ByVal userName As String, ByVal key As String, ByRef value As String) As Boolean
    Dim targetMap As Dictionary(Of String, String) = Nothing
    If userName = "system" Then
      Try
        targetMap = _mapSys(userName)
      Catch ex As Exception
        Return False
      End Try
    Else
      Try
        targetMap = _mapUser(userName)
      Catch ex As Exception
        Return False
      End Try
    End If

    Try
      value = targetMap(key)
    Catch ex As Exception
      Return False
    End Try

    Return True
  End Function
  ''' <summary>
  ''' User settings are searched before system settings, so a user value overrides a system one:
  ''' with user X=5 and system X=3 the result is 5, and with bSearchUser False it is 3.
  ''' </summary>
  Private Function getEntry(ByVal key As String, ByRef value As String, _
                            ByVal bSearchUser As Boolean, ByVal bSearchSystem As Boolean) As Boolean

    If bSearchUser Then     ' first, try to find the entry with <user name>
      If getEntry(SysUtils.getUserName(), key, value) Then
        Return True
      End If
    End If

    If bSearchSystem Then   ' (next,)try to find the entry with "system" user name
      If getEntry("system", key, value) Then
        Return True
      End If
    End If

    Return False
  End Function

  ''' <summary>
  ''' If the key is found at neither enabled level, defaultValue is returned; with both flags False,
  ''' it is always returned.
  ''' </summary>
  Public Function getStrValue(ByVal key As String, ByVal defaultValue As String, _
                              Optional ByVal bSearchUser As Boolean = True, Optional ByVal bSearchSystem As Boolean = True) As String
    Dim value As String = Nothing
    If Not getEntry(key, value, bSearchUser, bSearchSystem) Then
      value = defaultValue
    End If
    Return value
  End Function

  ''' <summary>
  ''' A value that Integer.Parse rejects falls back like a missing key: 12 gives 12, while abc or
  ''' 1.5 gives defaultValue.
  ''' </summary>
  Public Function getIntValue(ByVal key As String, ByVal defaultValue As Integer, _
                              Optional ByVal bSearchUser As Boolean = True, Optional ByVal bSearchSystem As Boolean = True) As Integer
    Dim ret As Integer
    Dim value As String = Nothing
    If getEntry(key, value, bSearchUser, bSearchSystem) Then
      Try
        ret = Integer.Parse(value)
      Catch ex As Exception
        ret = defaultValue
      End Try
    Else
      ret = defaultValue
    End If

    Return ret
  End Function

  Public Function getDoubleValue(ByVal key As String, ByVal defaultValue As Double, _
                                 Optional ByVal bSearchUser As Boolean = True, Optional ByVal bSearchSystem As Boolean = True) As Double
    Dim ret As Double
    Dim value As String = Nothing
    If getEntry(key, value, bSearchUser, bSearchSystem) Then
      Try
        ret = Double.Parse(value)
      Catch ex As Exception
        ret = defaultValue
      End Try
    Else
      ret = defaultValue
    End If

    Return ret
  End Function

  ''' <summary>
  ''' Boolean.Parse accepts only True or False, in any letter case; text such as 1 or yes yields
  ''' defaultValue.
  ''' </summary>
  Public Function getBoolValue(ByVal key As String, ByVal defaultValue As Boolean, _
                               Optional ByVal bSearchUser As Boolean = True, Optional ByVal bSearchSystem As Boolean = True) As Boolean
    Dim ret As Boolean
    Dim value As String = Nothing
    If getEntry(key, value, bSearchUser, bSearchSystem) Then
      Try
        ret = Boolean.Parse(value)
      Catch ex As Exception
        ret = defaultValue
      End Try
    Else
      ret = defaultValue
    End If

    Return ret
  End Function

  ''' <summary>
  ''' set entry
  ''' </summary>
  ''' <remarks>
  ''' if <paramref name="userName"/> equals "system", set a value as a system level setting 
  ''' </remarks>
  Private Function setEntry(ByVal userName As String, ByVal key As String, ByVal value As String) As Boolean
    ' An empty or Nothing user name or key is refused and nothing changes; the public setters
    ' ignore this result.
    If String.IsNullOrEmpty(userName) OrElse String.IsNullOrEmpty(key) Then
      Return False
    End If
    Dim targetMap As Dictionary(Of String, String) = Nothing
    If userName = "system" Then  ' write to system level setting
      Try
        targetMap = _mapSys(userName)
      Catch ex As Exception
        targetMap = New Dictionary(Of String, String)()
        _mapSys.Add(userName, targetMap)
      End Try
    Else
      Try
        targetMap = _mapUser(userName)
      Catch ex As Exception
        targetMap = New Dictionary(Of String, String)()
        _mapUser.Add(userName, targetMap)
      End Try
    End If

    ' Adds the key or overwrites it, creating the user's map above if needed; the change exists
    ' only in memory until save is called for that level.
    targetMap(key) = value  ' set a value to either（user level OR system level）setting

    Return True
  End Function
  ''' <summary>
  ''' bSetToSystemSetting selects the system level, and otherwise the current user name is used; the
  ''' setters below store their value's ToString text the same way.
  ''' </summary>
  Public Sub setStrValue(ByVal key As String, ByVal value As String, Optional ByVal bSetToSystemSetting As Boolean = False)
    If bSetToSystemSetting Then
      setEntry("system", key, value)
    Else
      setEntry(SysUtils.getUserName(), key, value)
    End If
  End Sub

  Public Sub setIntValue(ByVal key As String, ByVal value As Integer, Optional ByVal bSetToSystemSetting As Boolean = False)
    If bSetToSystemSetting Then
      setEntry("system", key, value.ToString())
    Else
      setEntry(SysUtils.getUserName(), key, value.ToString())
    End If
  End Sub

  Public Sub setDoubleValue(ByVal key As String, ByVal value As Double, Optional ByVal bSetToSystemSetting As Boolean = False)
    If bSetToSystemSetting Then
      setEntry("system", key, value.ToString())
    Else
      setEntry(SysUtils.getUserName(), key, value.ToString())
    End If
  End Sub

  Public Sub setBoolValue(ByVal key As String, ByVal value As Boolean, Optional ByVal bSetToSystemSetting As Boolean = False)
    If bSetToSystemSetting Then
      setEntry("system", key, value.ToString())
    Else
      setEntry(SysUtils.getUserName(), key, value.ToString())
    End If
  End Sub

  ''' <summary>
  ''' If the chosen level has no map, the lookup raises and the error is swallowed, so the call does
  ''' nothing; removal also stays in memory until save.
  ''' </summary>
  Public Sub removeEntry(ByVal key As String, Optional ByVal bRemoveSystemSetting As Boolean = False)
    Dim targetMap As Dictionary(Of String, String) = Nothing
    Try
      If bRemoveSystemSetting Then
        targetMap = _mapSys("system")
      Else
        targetMap = _mapUser(SysUtils.getUserName())
      End If

      If targetMap.ContainsKey(key) Then
        targetMap.Remove(key)
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>save</summary>
  Public Function save(ByVal bSaveSysConf As Boolean) As Boolean
    ' dump
    If bSaveSysConf Then   ' save system config file
      ' Only _mapSys is written, and it replaces the whole system file.
      Dim root As New XElement("vrpConf")
      For Each sys As KeyValuePair(Of String, Dictionary(Of String, String)) In _mapSys
        Dim user As New XElement("user", New XAttribute("name", sys.Key))
        For Each entry As KeyValuePair(Of String, String) In sys.Value
          ' Keys become element names, so each key must be a valid XML name or this construction
          ' throws to the caller.
          user.Add(New XElement(entry.Key, New XAttribute("value", entry.Value)))
        Next
        root.Add(user)
      Next

      Try
        ' A write failure returns False and goes to VRPLog.rsrv, which records it only if its init
        ' found an existing log file.
        root.Save(VRP_SYS_CONF_PATH)
      Catch ex As Exception
        VRPLog.rsrv.errLn(ex.ToString())
        Return False
      End Try

    Else                   ' save user config file
      ' The user file is rewritten with every account loaded from it plus any added since, so
      ' other users' settings survive.
      Dim root As New XElement("vrpConf")
      For Each user As KeyValuePair(Of String, Dictionary(Of String, String)) In _mapUser
        Dim userElem As New XElement("user", New XAttribute("name", user.Key))
        For Each entry As KeyValuePair(Of String, String) In user.Value
          userElem.Add(New XElement(entry.Key, New XAttribute("value", entry.Value)))
        Next
        root.Add(userElem)
      Next

      Try
        root.Save(VRP_USER_CONF_PATH)
      Catch ex As Exception
        VRPLog.rsrv.errLn(ex.ToString())
        Return False
      End Try
    End If

    Return True
  End Function

End Class
