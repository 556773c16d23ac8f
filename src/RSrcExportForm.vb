''' <summary>
''' Collects an export folder and file name for generated R source and remembers them between runs.
''' Init must be called first: it stores the preferences path and fills both text boxes with
''' defaults or previously saved values. The browse buttons write their results back into the same
''' text boxes, and ExportDir and ExportFileName read those boxes directly. Export writes both
''' values to the preferences file and closes the dialog with OK, while Cancel closes it without
''' saving.
''' </summary>
Public Class RSrcExportForm
    ''' <summary>
    ''' Keys under which the two values are stored; Init reads and btExport_Click writes the same
    ''' keys, so they must stay equal.
    ''' </summary>
    Private Const RSRC_EXPORT_DIR = "RSRC_EXPORT_DIR"
    Private Const RSRC_EXPORT_FILE = "RSRC_EXPORT_FILE"

    ''' <summary>
    ''' Set only by Init and used by btExport_Click when saving, so Init has to run before Export is
    ''' pressed.
    ''' </summary>
    Private _userPrefPath As String

#Region "Public properties"

    Public Property ExportDir() As String
        Get
            Return Me.txtExportDir.Text
        End Get
        Set(ByVal value As String)
            Me.txtExportDir.Text = value
        End Set
    End Property

    Public Property ExportFileName() As String
        Get
            Return Me.txtExportFile.Text
        End Get
        Set(ByVal value As String)
            Me.txtExportFile.Text = value
        End Set
    End Property

#End Region

#Region "Constructors/Destructors"

    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

    End Sub

#End Region

#Region "Public methods"

    Public Sub Init(ByVal userPrefPath As String)
        Me._userPrefPath = userPrefPath

        ' 初期設定値をセット
        ' デフォルト出力フォルダは[デスクトップ/VrpExpYYMMDD]
        Dim exportDir As String = _
            System.IO.Path.Combine( _
                Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), _
                String.Format("VrpExp{0}", DateTime.Now.ToString("yyMMdd")))
        ' デフォルトファイルは[out.R]
        Dim exportFile As String = "out.R"

        ' 前回指定したフォルダ／ファイルがあればそれを補正
        Dim ifo As New IFOFile
        Dim ifoValues As IFOValues
        ' If the file fails to load, or a key is missing or has no values, the desktop folder and
        ' out.R defaults stay in place; only the first stored value of each key is used.
        If ifo.load(userPrefPath) = True Then
            ifoValues = ifo.getValues(RSRC_EXPORT_DIR, False)
            If Not ifoValues Is Nothing AndAlso 0 < ifoValues.count Then
                exportDir = ifoValues.item(0, False)
            End If

            ifoValues = ifo.getValues(RSRC_EXPORT_FILE, False)
            If Not ifoValues Is Nothing AndAlso 0 < ifoValues.count Then
                exportFile = ifoValues.item(0, False)
            End If
        End If

        ' 書き込み出力
        Me.txtExportDir.Text = exportDir
        Me.txtExportFile.Text = exportFile
    End Sub

#End Region

#Region "Private methods"

    Private Sub btSelectExportDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSelectExportDir.Click
        If Me.FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.txtExportDir.Text = Me.FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    Private Sub btSelectExportFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSelectExportFile.Click
        ' The dialog opens at the current folder with the current name, and on OK the chosen path
        ' is split back into folder and file name.
        Me.OpenFileDialog1.InitialDirectory = Me.txtExportDir.Text
        Me.OpenFileDialog1.FileName = Me.txtExportFile.Text
        If Me.OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim exportDir As String = System.IO.Path.GetDirectoryName(Me.OpenFileDialog1.FileName)
            Dim exportFilename As String = System.IO.Path.GetFileName(Me.OpenFileDialog1.FileName)
            Me.txtExportDir.Text = exportDir
            Me.txtExportFile.Text = exportFilename
        End If
    End Sub

    Private Sub btExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btExport.Click
        Dim ifo As New IFOFile
        ifo.addEntry(RSRC_EXPORT_DIR, Me.txtExportDir.Text, False, False)
        ifo.addEntry(RSRC_EXPORT_FILE, Me.txtExportFile.Text, False, False)
        ifo.save(Me._userPrefPath, "")

        ' Setting DialogResult on a modal form closes it, after the preferences have already been
        ' written.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

#End Region

#Region "Private eventHandlers"

    Private Sub RSrcExportForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' Selecting the file name first lets typing replace it straight away.
        Me.txtExportFile.SelectAll()
        Me.txtExportFile.Focus()
    End Sub

#End Region

End Class
