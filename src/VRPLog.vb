Imports System.IO

''' <summary>
''' VRP log class
''' - for debug log, error log etc.
''' </summary>
Public Class VRPLog

  ''' <summary>normal log file</summary>
  Public Const VRP_LOG_FILE_NAME As String = "__vrpLog.txt"

  ''' <summary>R server log file</summary>
  Public Const VRP_RSRV_LOG_FILE_NAME As String = "__vrpRSrvLog.txt"

  ''' <summary>normal log object</summary>
  Public Shared file As New VRPLog(VRP_LOG_FILE_NAME)

  ''' <summary>R server （NOT VRP main Excel process）log</summary>
  Public Shared rsrv As New VRPLog(VRP_RSRV_LOG_FILE_NAME)

  Private _bLogFileExists As Boolean = False
  Private _logFile As String
  Private _logPath As String

  Private _debugOn As Boolean

  ''' <param name="logFile">log file name</param>
  Public Sub New(ByVal logFile As String)
    _logFile = logFile
  End Sub

  ''' <summary>initialization
  ''' - read VRP conf and determine log file settings</summary>
  Public Overridable Sub init()
    ' Both flags are reset first, so a failure below leaves logging and debug output off until
    ' init runs again.
    _bLogFileExists = False
    _debugOn = False
    Try
      Dim v As New VRPConf()
      ' determine log file path
      Dim bUserDocumentDir As Boolean = v.getBoolValue("VRP_LOG_DIR_AUTO", True, True, True)
      Dim logDir As String
      ' VRP_LOG_DIR_AUTO defaults to True, which selects the Documents folder; when it is False,
      ' VRP_LOG_DIR is used, and an empty directory turns logging off.
      If bUserDocumentDir Then
        logDir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
      Else
        logDir = v.getStrValue("VRP_LOG_DIR", "", True, True) ' look for user conf && system conf only
      End If

      If String.IsNullOrEmpty(logDir) Then
        Return
      Else
        _logPath = Path.Combine(logDir, _logFile)
        ' Logging needs the file to exist at this point. If VRP_LOG_DEBUG is neither True nor
        ' False, the CBool on the next line throws into the Catch, leaving logging on and debug
        ' off.
        _bLogFileExists = System.IO.File.Exists(_logPath)

        ' debug on?
        _debugOn = CBool(v.getStrValue("VRP_LOG_DEBUG", CStr(False), True, True))
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <deprecated>use init() instead of init(ByRef vmsObj As Object)</deprecated>
  Public Overridable Sub init(ByRef vmsObj As Object)
    ' The argument is ignored.
    init()
  End Sub

  Public ReadOnly Property debugOn As Boolean
    Get
      Return _debugOn
    End Get
  End Property

  ''' <summary>
  ''' [[print]]
  ''' </summary>
  Public Sub print(ByVal msg As String)
    If Not _bLogFileExists Then Return
    Dim w As StreamWriter = Nothing
    Try
      ' Each call reopens the file for append with code page 932 and closes it again, and any
      ' write error is swallowed.
      w = New StreamWriter(_logPath, True, System.Text.Encoding.GetEncoding(932))
      Dim d As DateTime = DateTime.Now
      ' Each call adds its own timestamp and no line break; printLn appends CRLF.
      msg = String.Format("[{0}] {1}", d.ToString(), msg)
      w.Write(msg)
    Catch ex As Exception
    Finally
      If w IsNot Nothing Then w.Close()
    End Try
  End Sub

  ''' <summary>
  ''' [[printLn]]
  ''' </summary>
  Public Sub printLn(ByVal msg As String)
    print(msg & vbCrLf)
  End Sub

  ''' <summary>
  ''' [[debug]]
  ''' </summary>
  Public Sub debug(ByVal msg As String)
    If _debugOn Then print(msg)
  End Sub

  ''' <summary>
  ''' [[debugLn]]
  ''' </summary>
  Public Sub debugLn(ByVal msg As String)
    If _debugOn Then printLn(msg)
  End Sub

  ''' <summary>
  ''' [[err]]
  ''' </summary>
  Public Sub err(ByVal msg As String)
    ' Error output reads as the timestamp, then [ERROR], then the message.
    print("[ERROR] " & msg)
  End Sub

  ''' <summary>
  ''' [[errLn]]
  ''' </summary>
  Public Sub errLn(ByVal msg As String)
    err(msg & vbCrLf)
  End Sub
End Class
