' Reads CSV lists of business contacts into the SQLite work table t_data, builds a search URL for
' rows without a fax, lets a pool of WebClientEx clients fetch those URLs, stores the fax numbers
' or mail addresses they report, and writes the rows back out as CSV. A row's status moves from 1
' (queued) to 2 (assigned to a client, with date_start) to 3 (finished), while 0 keeps a row
' without searching it; t_browser holds a matching status per client id. The Load handler starts
' bwStartup for the license check and client creation, and btnExec_Click then reads the files or
' resumes. It starts tmTimer1, which hands rows to idle clients and collects their replies, and
' tmTimer2, which ends the run through complete. bStop, bPause, bIsWorking, nTarget and nComplete
' are the state these handlers share, and the button captions themselves decide what btnExec and
' btnExit do.
Imports System.Data.OleDb
Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports LumenWorks.Framework.IO.Csv

Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Win32 call used after the external merge program exits, to bring this form back to the front
    ''' (see the Finally block in btnExec_Click).
    ''' </summary>
    <DllImport("user32.dll")> Private Shared _
    Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化処理を追加します。

    End Sub

#Region " 変数の宣言 "
    ''' <summary>
    ''' Product ids: getLicenseInfo counts an id from MIN_ID_PRODUCT to MAX_ID_PRODUCT as
    ''' registered, and setTitle names MIN_ID_PRODUCT the registered free edition and MAX_ID_PRODUCT
    ''' the paid one. ID_OEM is where failed license checks and failed registrations fall back, and
    ''' it counts as unregistered. Many checks below test "nRegistered = REGISTERED AndAlso
    ''' productId = MAX_ID_PRODUCT" to mean the paid edition.
    ''' </summary>
    Const ID_OEM As Integer = 0
    Const MIN_ID_PRODUCT As Integer = 5
    Const MAX_ID_PRODUCT As Integer = 6

    Const NOT_REGISTERED As Integer = 0
    Const REGISTERED As Integer = 1

    ''' <summary>
    ''' GAP goes unchanged into each WebClientEx constructor. INTERVAL is the tmTimer1 interval in
    ''' milliseconds for paid runs and for the first 31 completions (getInterval). It is also the
    ''' row count up to which non-paid runs get the two-step URL from makeUrl_NP, matching the
    ''' 50-row notice in btnExec_Click. TIMEOUT_SEC times license.rate is how many seconds an
    ''' assigned row may stay in status 2 before tmTimer1 takes it back; with rate 3 that is 30
    ''' seconds.
    ''' </summary>
    Const GAP As Long = 1000000
    Const INTERVAL As Integer = 50
    Const TIMEOUT_SEC As Integer = 10

    ''' <summary>
    ''' The client array is declared with upper bound MAX_WEBCLIENTS, so it holds 12 elements with
    ''' indices 0 to 11. redimWebClient(MAX_WEBCLIENTS) keeps that size, and btnExec_Click switches
    ''' off t_browser rows with a higher id.
    ''' </summary>
    Const MAX_WEBCLIENTS As Integer = 11

    ''' <summary>
    ''' Registration state is set by getLicenseInfo and the registration buttons, and nIdProduct is
    ''' passed only to the message rotator. fPercent is the progress bar value: 0 to 10 while files
    ''' are read, plus 70/nTarget per finished row in tmTimer1, and 95 to 100 while complete writes
    ''' per-source files.
    ''' </summary>
    Dim nRegistered As Integer = NOT_REGISTERED
    Dim nIdProduct As Integer = MIN_ID_PRODUCT
    Dim fPercent As Single = 0.0
    ''' <summary>
    ''' Run flags shared by the handlers: bStop asks tmTimer2 to end the run and the reading loop to
    ''' stop, and bPause makes tmTimer1 return at once. bIsWorking is true from the start of a run
    ''' until enableForm or tmTimer1 clears it, which tmTimer2 takes as a finished search.
    ''' </summary>
    Dim bStop As Boolean = False
    Dim bPause As Boolean = False
    Dim bIsWorking As Boolean = False
    Dim dsFormTable As DataSet
    Dim dsCSVTable As DataSet
    Dim bContainFax As Boolean = True
    ''' <summary>
    ''' nTarget counts rows waiting to be searched and is set by copyFile2Mdb or, on resume, by
    ''' isResume; nComplete counts finished rows, and tmTimer1 keeps it no larger than nTarget.
    ''' </summary>
    Dim nTarget As Integer = 0
    Dim nComplete As Integer = 0
    ''' <summary>
    ''' Created only in bwStartup_RunWorkerCompleted, so code that can run earlier, such as
    ''' disableForm from the Load handler, tests it for Nothing or wraps its use in Try.
    ''' </summary>
    Dim llrLinkLabel As LinkedLabelRotate
    ''' <summary>
    ''' The running external merge program, if any; the stop branch of btnExec_Click asks it to
    ''' close its main window.
    ''' </summary>
    Dim hProcess As Process
    ''' <summary>
    ''' Settings and counters filled by mli in getLicenseInfo: output format, merge and output
    ''' options, rate, daily query count and its start time, product id, key and SaveComplete.
    ''' </summary>
    Friend license As New LicenseInfo2
    Dim mli As ManipulateLicenseInfoEx
    Dim frmConfirm As New ConfirmForm
    ''' <summary>
    ''' Path of the SQLite work file, chosen in checkCaller; bNoSave makes complete write nothing,
    ''' so the rows stay in the work file for a later resume.
    ''' </summary>
    Dim sFileMdb As String
    Dim bNoSave As Boolean

    ''' <summary>
    ''' Each client's index equals the id it was built with, which is also its id_browser in
    ''' t_browser; tmTimer1 looks clients up by that id, so index and id must stay equal.
    ''' </summary>
    Dim wcWebClient(MAX_WEBCLIENTS) As WebClientEx
    ''' <summary>
    ''' Counts tmTimer1 ticks; the timeout check runs on ticks where the count is a multiple of the
    ''' client count, every 12th tick with 12 clients.
    ''' </summary>
    Dim nTickCount As Integer = 0

    ''' <summary>
    ''' Set by checkCaller for the /town argument; it changes the resume question in isResume and
    ''' makes complete exit the application instead of saving.
    ''' </summary>
    Dim bIsCalledKG_Town As Boolean = False

#End Region

    ''' <summary>
    ''' Carries what searchOneRow needs, since searchOneRow is Shared and runs on a thread-pool
    ''' thread without access to the form's fields.
    ''' </summary>
    Private Class TaskInfo
        Public wcWebClient As WebClientEx
        Public license As LicenseInfo2
        Public nRegistered As Integer
        Public bGetMail As Boolean
        Public sFileMdb As String
        ''' <summary>
        ''' Builds a separate WebClientEx for the task from the id, gap and paid flag. It takes the
        ''' registration state, mail option, license and work-file path as they stand when the task
        ''' is made, since searchOneRow reads only these.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal gap As Long, ByVal commercial As Boolean, ByVal regist As Integer, ByVal getmail As Boolean, ByRef li As LicenseInfo2, ByVal db As String)
            Me.wcWebClient = New WebClientEx(id, gap, commercial)
            Me.nRegistered = regist
            Me.bGetMail = getmail
            Me.license = li
            Me.sFileMdb = db
        End Sub
    End Class

#Region " 初期化 "

    ''' <summary>
    ''' Wraps HttpUtility.UrlEncode with a named encoding; makeUrl and makeUrl_NP both pass UTF-8,
    ''' so a space becomes "+" and characters outside the unreserved set become %XX escapes of their
    ''' UTF-8 bytes.
    ''' </summary>
    Private Function UrlEncode(ByVal str As String, Optional ByVal encode As String = "UTF-8") As String
        Return System.Web.HttpUtility.UrlEncode(str, System.Text.Encoding.GetEncoding(encode))
    End Function

    ''' <summary>
    ''' Runs once at start-up: registers the form in MyModule, restores saved settings into the
    ''' controls, shows the daily query count, starts bwStartup and builds the edition table. The
    ''' form stays disabled until bwStartup_RunWorkerCompleted.
    ''' </summary>
    Private Sub GetFaxForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        MyModule.frmMain = Me

        ' mli works on the license object; it is created here, before bwStartup, because
        ' getLicenseInfo on the worker thread uses it.
        mli = New ManipulateLicenseInfoEx(license, license.GetType(), ".gf.bin")

        ' At least one output radio button must be on, so settings with neither fall back to a
        ' single output file.
        If Not license.toOneFile AndAlso Not license.toOriginal Then license.toOneFile = True

        ' Appending an empty string turns Nothing into an empty string, so an unset path also gets
        ' the executable's folder.
        If license.PathDelDupe & "" = "" Then license.PathDelDupe = Path.GetDirectoryName(Application.ExecutablePath)

        cmbFormat.SelectedIndex = license.format
        chkDelDupe.Checked = license.deldupe
        rbToOneFile.Checked = license.toOneFile
        rbToOriginal.Checked = license.toOriginal

        ' Both sides are formatted as fixed-width "yyyy/MM/dd HH:mm:ss" strings, so comparing them
        ' as text orders them like the dates. When more than 24 hours have passed since startTime,
        ' the count is shown as reset to 0; otherwise the label also shows when it resets.
        If license.startTime.AddHours(24).ToString("yyyy/MM/dd HH:mm:ss") < Now.ToString("yyyy/MM/dd HH:mm:ss") Then
            license.numOfQuery = 0
            lblCount.Text = String.Format("{0:#,##0}/50,000", license.numOfQuery)
        Else
            lblCount.Text = String.Format("{0:#,##0}/50,000 （{1}にリセット）", license.numOfQuery, license.startTime.AddHours(24).ToString("M/d HH:mm"))
        End If

        ' The license check and client creation run on the worker thread; the controls are set up
        ' afterwards in bwStartup_RunWorkerCompleted on the UI thread.
        bwStartup.RunWorkerAsync()

        disableForm()

        lblVersion.Text = "Ver." & Application.ProductVersion

        ' Set after disableForm, which would otherwise leave the caption "中止(&S)"; enableForm
        ' later sets "実行(&G)", the caption btnExec_Click tests to start a run.
        btnExec.Text = "準備中..."
        btnExec.Enabled = False

        stStatus.Text = " 少々お待ちください..."
        llbMessage.Text = "プログラムの準備中です。少々お待ちください..."
        llbMessage.Links.Clear()


        '製品ラインナップ表作成
        Dim ds As New DataSet("顧客激増 FAX検索")
        ' A fixed three-row table comparing the editions, shown read-only in DataGrid1.
        Dim dt As DataTable
        dt = ds.Tables.Add("製品ラインナップ")
        dt.Columns.Add("タイプ")
        dt.Columns.Add("検索速度")
        dt.Columns.Add("高精度検索")
        dt.Columns.Add("ﾒｰﾙ検索")
        dt.Columns.Add("価格")
        dt.Rows.Add(New Object() {"無料(未登録)", "600件/時", "×", "×", "0円"})
        dt.Rows.Add(New Object() {"無料(登録済)", "600件/時", "△", "○", "0円"})
        dt.Rows.Add(New Object() {"有料版", "5,000件/時", "○", "○", "18,900円"})

        DataGrid1.Enabled = False
        DataGrid1.SetDataBinding(dt.DefaultView, "")
        Dim gs As New DataGridTableStyle
        gs.MappingName = "製品ラインナップ"
        ' The style is added after SetDataBinding and carries the table's name, so the grid fills
        ' it with one column style per column. The width and alignment lines below look those
        ' styles up by column name and fail if a name differs from the Columns.Add calls above.
        DataGrid1.TableStyles.Add(gs)
        DataGrid1.TableStyles("製品ラインナップ").GridColumnStyles("タイプ").Width = 80
        DataGrid1.TableStyles("製品ラインナップ").GridColumnStyles("検索速度").Width = 74
        DataGrid1.TableStyles("製品ラインナップ").GridColumnStyles("高精度検索").Width = 75
        DataGrid1.TableStyles("製品ラインナップ").GridColumnStyles("ﾒｰﾙ検索").Width = 60
        DataGrid1.TableStyles("製品ラインナップ").GridColumnStyles("価格").Width = 55

        DirectCast(gs.GridColumnStyles("タイプ"), DataGridTextBoxColumn).Alignment = HorizontalAlignment.Center
        DirectCast(gs.GridColumnStyles("検索速度"), DataGridTextBoxColumn).Alignment = HorizontalAlignment.Center
        DirectCast(gs.GridColumnStyles("高精度検索"), DataGridTextBoxColumn).Alignment = HorizontalAlignment.Center
        DirectCast(gs.GridColumnStyles("ﾒｰﾙ検索"), DataGridTextBoxColumn).Alignment = HorizontalAlignment.Center
        DirectCast(gs.GridColumnStyles("価格"), DataGridTextBoxColumn).Alignment = HorizontalAlignment.Center

        gs.AllowSorting = False
        gs.AlternatingBackColor = Color.White
        gs.ForeColor = Color.DarkSlateGray
        gs.GridLineColor = Color.DarkGray
        gs.HeaderBackColor = Color.DarkGreen
        gs.HeaderFont = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        gs.HeaderForeColor = Color.White
        gs.LinkColor = Color.DarkGreen
        gs.ReadOnly = True
        gs.RowHeadersVisible = False
        gs.SelectionBackColor = Color.White
        gs.SelectionForeColor = Color.Black

    End Sub

    ''' <summary>
    ''' Runs on the background worker: reads and checks the license, picks the product id for the
    ''' message rotator and creates the 12 clients.
    ''' </summary>
    Private Sub bwStartup_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwStartup.DoWork
        getLicenseInfo()

        ' nIdProduct only chooses what the rotator shows. An unregistered user sees the free
        ' registered edition's messages, while license.productId stays as getLicenseInfo left it.
        If nRegistered = REGISTERED Then
            nIdProduct = license.productId
        Else
            nIdProduct = MIN_ID_PRODUCT
        End If

        redimWebClient(MAX_WEBCLIENTS)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread when the startup work ends: sets the title, creates the message
    ''' rotator, fills the registration panel, restores the rate and check boxes and enables the
    ''' form.
    ''' </summary>
    Private Sub bwStartup_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwStartup.RunWorkerCompleted
        setTitle(license.productId)
        llrLinkLabel = New LinkedLabelRotate(llbMessage, nRegistered + 2, nIdProduct, "設定ファイルの読み込み中")
        enablePanel()

        Try
            ' A saved rate outside the track bar's range makes the Value setter throw; the rate
            ' then falls back to 1.
            tbarRate.Value = license.rate
        Catch ex As Exception
            license.rate = 1
            tbarRate.Value = license.rate
        End Try

        ' The rotator reports a web error it met while loading. Without one its rotation timer is
        ' started; with one the error is shown and the rotation is not started.
        Dim we As System.Net.WebException = llrLinkLabel.getWebException
        If we Is Nothing Then
            llrLinkLabel.startTimer(5000, 0)
            llrLinkLabel.resetPeriod(7000)
        Else
            MessageBox.Show(Me, "以下のエラーが発生しました。" & vbNewLine & vbNewLine & we.Message & vbNewLine & "（ステータスコードは" & we.Status & "です）" & vbNewLine & vbNewLine & "何度再起動しても同じエラーが発生する場合、このエラーメッセージを support@vendor.example 宛にご連絡ください。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        enableForm()
        ' checkCaller comes after enableForm because it disables the file list and output options
        ' for a command-line start, which enableForm would otherwise turn back on.
        checkCaller()

        chkGetMail.Checked = license.getmail
        chkDouble.Checked = license.hispeed

        btnExec.Enabled = True
        stStatus.Text = " お待たせしました。"
        ' Sleep blocks the UI thread for 1.5 seconds before the status text changes to the first
        ' instruction.
        Thread.Sleep(1500)

        stStatus.Text = " No.1から順に操作してください"
    End Sub

#End Region

    ''' <summary>
    ''' Chooses the work file and prepares it. With any command-line argument the file list and
    ''' output options are locked; with "/town" (any case) a fixed temp file is used, and its rows
    ''' are queued again with fresh URLs. Otherwise the work file is kggf3.tmp in the temp folder. A
    ''' missing or empty work file is replaced by a copy of kggf.bin from the program folder.
    ''' </summary>
    Private Sub checkCaller()
        sFileMdb = ""
        Dim strArray As String() = Environment.GetCommandLineArgs()
        If 1 < strArray.Length Then
            listBoxFiles.Items.Add("")
            listBoxFiles.Items.Add(" FAX検索の条件を指定して「実行」ボタンをクリックしてください")
            listBoxFiles.Enabled = False
            btnReset.Enabled = False
            cmbFormat.Enabled = False
            llbDelDupe.Enabled = False
            chkDelDupe.Enabled = False
            rbToOneFile.Enabled = False
            rbToOriginal.Enabled = False

            If strArray(1).ToLower = "/town" Then
                MessageBox.Show(Me, "FAX検索の条件を指定して「実行」ボタンをクリックしてください。" & vbNewLine & "処理が終わると自動的にプログラムは終了します。「顧客激増 タウン検索」はそれまで終了しないでください。", "操作の確認", MessageBoxButtons.OK, MessageBoxIcon.Information)

                bIsCalledKG_Town = True

                sFileMdb = Path.GetTempPath() & "~DE626D.tmp"

                '３段階FAX検索 再計算
                Dim co As New System.Data.SQLite.SQLiteConnection
                Dim cm As New System.Data.SQLite.SQLiteCommand
                Dim cm_upd As New System.Data.SQLite.SQLiteCommand
                Dim sql_str As String
                Try
                    dbCommon.setDBObjects(co, cm, sFileMdb)
                    Dim tx As System.Data.SQLite.SQLiteTransaction = co.BeginTransaction
                    Try
                        ' Three statements in one command. Every row is reset to has_fax=0 and
                        ' status=0, and rows with a non-empty fax get has_fax=1 (fax>'' fails for
                        ' NULL and empty text). Rows still without a fax that are flagged for
                        ' saving then become status 1, queued, so a row with an empty fax and
                        ' flag_save=1 ends as has_fax=0, status=1.
                        cm.CommandText = "update t_data set has_fax=0, status=0; update t_data set has_fax=1 where fax>''; update t_data set status=1 where has_fax=0 and status=0 and flag_save=1;"
                        cm.ExecuteNonQuery()
                        ' Only the rows just queued get a new URL. The update runs through its own
                        ' command on the same connection, because cm is busy with the open reader.
                        cm.CommandText = "select id_data, name, tel, fax, mail from t_data where has_fax=0 and status=1"
                        Dim dr As System.Data.SQLite.SQLiteDataReader = cm.ExecuteReader()

                        cm_upd.Connection = co
                        cm_upd.CommandText = "update t_data set url=@url where id_data=@id_data"
                        cm_upd.Parameters.Add(New SQLiteParameter("@url", ""))
                        cm_upd.Parameters.Add(New SQLiteParameter("@id_data", ""))
                        While dr.Read()
                            ' The mail option counts only for registered users; makeUrl returns an
                            ' empty string for rows it will not search.
                            sql_str = makeUrl(dbCommon.getStringFromReader(dr("name")), dbCommon.getStringFromReader(dr("tel")), dbCommon.getStringFromReader(dr("fax")), dbCommon.getStringFromReader(dr("mail")), chkGetMail.Checked AndAlso nRegistered = REGISTERED)
                            If 0 < cmbFormat.SelectedIndex Then
                                ' For input formats other than the full-field one, the URL is
                                ' wrapped into the two-step request: for the paid edition, and for
                                ' other editions while nTarget is under INTERVAL. nTarget is still
                                ' 0 at start-up, so that test passes for each row here.
                                If (license.productId < MAX_ID_PRODUCT AndAlso nTarget < INTERVAL) OrElse (nRegistered = REGISTERED AndAlso license.productId = MAX_ID_PRODUCT) Then sql_str = makeUrl_NP(dbCommon.getStringFromReader(dr("tel")), sql_str)
                            End If
                            cm_upd.Parameters("@url").Value = sql_str
                            cm_upd.Parameters("@id_data").Value = dr("id_data")
                            cm_upd.ExecuteNonQuery()
                        End While

                        ' Any failure rolls back the status recalculation and every URL together,
                        ' and shows the error.
                        tx.Commit()
                    Catch ex As Exception
                        tx.Rollback()
                        MessageBox.Show(ex.Message & vbNewLine & ex.StackTrace)
                    Finally
                        tx.Dispose()
                        tx = Nothing
                    End Try
                    dbCommon.cleanUpDBObjects(co, cm)
                Catch ex As Exception
                    MessageBox.Show(ex.Message & vbNewLine & ex.StackTrace)
                End Try

            End If

        End If

        ' Reached on every start: a command-line start without "/town" leaves sFileMdb empty, so
        ' it also gets the default temp file.
        If sFileMdb = "" Then sFileMdb = Path.GetTempPath() & "kggf3.tmp"

        Dim fi As New System.IO.FileInfo(sFileMdb)
        ' OrElse stops before fi.Length when the file is missing, so Length is read only for an
        ' existing file. An existing empty file is treated as missing and overwritten from the
        ' template.
        If (Not File.Exists(sFileMdb)) OrElse fi.Length = 0 Then
            File.Copy(Path.GetDirectoryName(Application.ExecutablePath) & "\kggf.bin", sFileMdb, True)
        End If

    End Sub

    ''' <summary>
    ''' Loads the saved license, checks it with the server and sets nRegistered from the resulting
    ''' product id; it runs on the startup worker.
    ''' </summary>
    Private Sub getLicenseInfo()
        mli.loadUserInfoFromFile(license, license.GetType(), "")

        ' Server results 3 and 4 keep the product id loaded from the file. Every other result sets
        ' ID_OEM, which the range test below turns into NOT_REGISTERED.
        Select Case mli.checkWithServer(MIN_ID_PRODUCT, MAX_ID_PRODUCT, license.productId, 0)
            Case 1
                license.productId = ID_OEM
            Case 0
                license.productId = ID_OEM
            Case 2
                license.productId = ID_OEM
            Case 3
            Case 4
            Case 5
                license.productId = ID_OEM
            Case Else
                license.productId = ID_OEM
        End Select

        If MIN_ID_PRODUCT <= license.productId AndAlso license.productId <= MAX_ID_PRODUCT Then
            nRegistered = REGISTERED
        Else
            nRegistered = NOT_REGISTERED
        End If
    End Sub

    ''' <summary>
    ''' Decides whether the run continues from the work file instead of reading new files, and fills
    ''' the caller's counters for the progress display. It returns True when the user agrees to
    ''' finish an unfinished search or to save finished results that were not saved. In every other
    ''' case, including a refused error retry, it returns False.
    ''' </summary>
    Private Function isResume(ByRef NumOfTotal As Integer, ByRef NumOfTarget As Integer, ByRef NumOfComplete As Integer) As Boolean
        Dim co As New System.Data.SQLite.SQLiteConnection
        Dim cm As New System.Data.SQLite.SQLiteCommand

        Try
            dbCommon.setDBObjects(co, cm, sFileMdb)

            ' Unfinished means rows without a fax, flagged for saving, that are still queued (1)
            ' or assigned (2).
            cm.CommandText = "select count(*) from t_data where has_fax=0 and status between 1 and 2 and flag_save=1"
            If 0 < cm.ExecuteScalar() Then
                Dim msg As String
                If bIsCalledKG_Town Then
                    msg = "対象件数が多い場合、完了までに時間がかかります。" & vbNewLine & "検索を開始してよろしいですか？"
                Else
                    msg = "前回の検索が完了していません。続きから検索しますか？"
                End If

                If MessageBox.Show(Me, msg, "操作の確認", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.Yes Then
                    'status=2 をstatus=1にする
                    cm.CommandText = "update t_data set status=1 where status=2"
                    cm.ExecuteNonQuery()

                    ' On resume nTarget counts finished rows too, so progress continues where it
                    ' stopped: 200 searchable rows of which 150 are done show as 150/200, and the
                    ' run searches the remaining 50.
                    cm.CommandText = "select count(*) from t_data where status between 1 and 3"
                    NumOfTotal = cm.ExecuteScalar()

                    cm.CommandText = "select count(*) from t_data where has_fax=0 and status between 1 and 3"
                    NumOfTarget = cm.ExecuteScalar()

                    cm.CommandText = "select count(*) from t_data where status=3"
                    NumOfComplete = cm.ExecuteScalar()

                    Return True
                Else
                    Return False
                End If
            Else
                ' Nothing is unfinished, but the run can still resume just to save, when finished
                ' rows exist and the last save did not end. With neither, the function falls
                ' through and returns False.
                cm.CommandText = "select count(*) from t_data where status=3"
                ' Finished rows exist but the last save did not complete; saveDataToFileSQLite sets
                ' SaveComplete only after writing.
                If 0 < cm.ExecuteScalar() AndAlso Not license.SaveComplete Then
                    If MessageBox.Show(Me, "前回の検索が保存されていません。保存しますか？", "操作の確認", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.Yes Then

                        ' The counts mirror the resume branch, with status<>0 standing for every
                        ' row that took part in the search.
                        cm.CommandText = "select count(*) from t_data where status<>0"
                        NumOfTotal = cm.ExecuteScalar()

                        cm.CommandText = "select count(*) from t_data where status<>0 and has_fax=0"
                        NumOfTarget = cm.ExecuteScalar()

                        cm.CommandText = "select count(*) from t_data where status=3"
                        NumOfComplete = cm.ExecuteScalar()

                        Return True
                    Else
                        Return False
                    End If
                End If
            End If

        Catch ex As Exception
            ' Retry runs the whole check again, questions included; otherwise the function ends
            ' with its default False.
            If errorMessage(ex) = DialogResult.Retry Then Return isResume(NumOfTotal, NumOfTarget, NumOfComplete)
        Finally
            dbCommon.cleanUpDBObjects(co, cm)
        End Try
    End Function

    ''' <summary>
    ''' The suffix depends only on the product id, not on nRegistered.
    ''' </summary>
    Private Sub setTitle(ByVal n As Integer)
        Text = "顧客激増 FAX検索 V3 - "
        Select Case n
            Case MAX_ID_PRODUCT
                Text &= "有料版"
            Case MIN_ID_PRODUCT
                Text &= "無料版（登録済）"
            Case Else
                Text &= "無料版（未登録）"
        End Select
    End Sub

    ''' <summary>
    ''' True when no row without a fax is queued or assigned, so nothing is left to search.
    ''' </summary>
    Private Function isNoData() As Boolean
        Dim co As New System.Data.SQLite.SQLiteConnection
        Dim cm As New System.Data.SQLite.SQLiteCommand
        Dim dr As SQLiteDataReader = Nothing
        Dim ret As Boolean = False

        dbCommon.setDBObjects(co, cm, sFileMdb)

        cm.CommandText = "select count(*) from t_data where (status=1 or status=2) and has_fax=0"
        If CInt(cm.ExecuteScalar()) = 0 Then ret = True

        dbCommon.cleanUpDBObjects(co, cm, dr)

        Return ret
    End Function

    ''' <summary>
    ''' Both drop handlers forward to the shared helpers below.
    ''' </summary>
    Private Sub listBoxFiles_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles listBoxFiles.DragEnter
        Me.listBox_DragEnter(sender, e)
    End Sub

    Private Sub listBoxFiles_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles listBoxFiles.DragDrop
        Me.listBox_DragDrop(listBoxFiles, sender, e)
    End Sub
    Private Sub btnReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReset.Click
        listBoxFiles.Items.Clear()
    End Sub

#Region " 顧客激増 本体 "
    ''' <summary>
    ''' The caption decides the role: "実行(&amp;G)" starts or resumes a run, and any other caption
    ''' (the "中止(&amp;S)" that disableForm sets) asks how to stop the running one.
    ''' </summary>
    Private Sub btnExec_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExec.Click
        Dim bIsResume As Boolean
        Dim nCount1, nCount2 As Integer
        nCount1 = 0
        nCount2 = 0

        If btnExec.Text = "実行(&G)" Then

            disableForm()
            nTarget = 0
            nComplete = 0
            nCount2 = 0
            bNoSave = False
            bStop = False
            bPause = False

            Dim co As New System.Data.SQLite.SQLiteConnection
            Dim cm As New System.Data.SQLite.SQLiteCommand

            ' Asked before the file list is checked, so a resume runs even with no files dropped.
            ' nCount2 receives the total here, but a fresh run overwrites it with the file count.
            bIsResume = isResume(nCount2, nTarget, nComplete)

            If listBoxFiles.Items.Count = 0 AndAlso Not bIsResume Then
                stStatus.Text = " ファイルをドロップして下さい"
                enableForm()
                Exit Sub
            End If

            ' A resume skips the edition notices and keeps the rows in t_data.
            If bIsResume Then
            Else
                Dim msg_title As String
                Dim msg_main As String
                If nRegistered = REGISTERED AndAlso license.productId = MAX_ID_PRODUCT Then
                    msg_title = "取得を開始します"
                    msg_main = "データ量が多い場合は取得に時間がかかることがあります。"
                Else
                    msg_title = "無料版のご利用ありがとうございます"
                    msg_main = "最初の30件のみ有料版と同じ速度で検索します。"
                End If

                If MessageBox.Show(Me, msg_main, msg_title, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = DialogResult.Cancel Then
                    enableForm()
                    stStatus.Text = " No.1から順に操作してください"
                    Exit Sub
                Else
                    If nRegistered = REGISTERED AndAlso license.productId = MAX_ID_PRODUCT Then
                    Else
                        ' Non-paid users with a format other than the full-field one are told that
                        ' only the first INTERVAL rows get the two-step search.
                        If 0 < cmbFormat.SelectedIndex Then
                            MessageBox.Show(Me, "また、最初の50件のみ２段階FAX検索を行います。" & vbNewLine & "２段階FAX検索の説明は「お知らせ」のリンクをクリックしてください。", "無料版のご利用ありがとうございます", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    End If
                End If
            End If

            stStatus.Text = " 準備中..."
            ' Every client is reset before the run, because tmTimer1 collects from any idle client
            ' that still holds a URL.
            For i As Integer = 0 To wcWebClient.Length() - 1
                wcWebClient(i).reset()
            Next

            Try
                dbCommon.setDBObjects(co, cm, sFileMdb)

                If Not bIsResume Then
                    ' A fresh run empties the work table; a resume keeps it.
                    cm.CommandText = "delete from t_data"
                    cm.ExecuteNonQuery()
                End If

                ' All client rows are marked idle (1), then rows with an id above the last array
                ' index are switched off (0), so tmTimer1 assigns rows only to ids 0 to 11.
                cm.CommandText = String.Format("update t_browser set status=1, date_last_update='{0}'", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"))
                cm.ExecuteNonQuery()

                cm.CommandText = String.Format("update t_browser set status=0, date_last_update='{0}' where id_browser>{1}", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), wcWebClient.Length() - 1)
                cm.ExecuteNonQuery()

            Catch ex As Exception
                ' Retry leaves the handler; Cancel closes the application.
                If errorMessage(ex) = DialogResult.Retry Then
                    Exit Sub
                Else
                    Application.Exit()
                End If
            Finally
                dbCommon.cleanUpDBObjects(co, cm)
            End Try

            ' Set before reading so the reading loop and tmTimer2 see an active run; enableForm
            ' clears it, which also ends the loop in copyFile2Mdb.
            bIsWorking = True

            If Not bIsResume Then
                stStatus.Text = " ファイルを読み込み中です..."

                ' nCount2 now holds the file count and gives reading its 10 percent: with 4 files
                ' fPercent is 0, 2.5, 5 and 7.5 before each one.
                nCount2 = listBoxFiles.Items.Count
                Dim stCounter As New StopWatch("readData")

                Dim strFile As String
                ' Stops between files when bIsWorking was cleared or bStop was set; DoEvents lets
                ' a click on the stop button be handled while reading.
                For Each strFile In listBoxFiles.Items
                    If Not bIsWorking Then
                        Exit Sub
                    Else
                        fPercent = nCount1 / nCount2 * 10.0
                    End If
                    copyFile2Mdb(strFile)
                    nCount1 += 1
                    If bStop Then Exit For
                    Application.DoEvents()
                Next

                stCounter.stopCounter()
            End If

            ' A stop during reading runs tmTimer2 through DoEvents, and tmTimer2 sets " 中断しました";
            ' this text test and nTarget decide whether the search starts.
            If 0 < nTarget AndAlso Not stStatus.Text = " 中断しました" Then
                ' Merging runs only for the full-field format, on a fresh run, with the check box
                ' set. executeProgram returns Nothing when the program is not started, and the
                ' search then goes on unmerged.
                If chkDelDupe.Checked AndAlso cmbFormat.SelectedIndex = 0 AndAlso Not bIsResume Then
                    '名寄せ処理
                    stStatus.Text = " 名寄せしています..."
                    ' A missing KG-DelDupe.exe asks for its folder (kept in PathDelDupe), opens the
                    ' help page, or searches without merging.
                    hProcess = executeProgram(license.PathDelDupe, "KG-DelDupe.exe", "名寄せプログラム（KG-DelDupe.exe）が見つかりませんでした。" & vbNewLine & vbNewLine & "　は　い　：インストールしたフォルダを選択します。" & vbNewLine & "　いいえ　：名寄せの説明ページを開きます。" & vbNewLine & "キャンセル：名寄せせずに検索します。", "http://www.vendor.example/81.html", "/gf")
                    If Not hProcess Is Nothing Then
                        Me.Enabled = False
                        ' Polls every 800 ms with DoEvents while the form is disabled, until the
                        ' merge program exits.
                        Do While Not hProcess Is Nothing AndAlso Not hProcess.HasExited
                            Application.DoEvents()
                            Thread.Sleep(800)
                        Loop
                        hProcess.Close()
                        hProcess.Dispose()
                        hProcess = Nothing

                        Try
                            dbCommon.setDBObjects(co, cm, sFileMdb)
                            Try
                                ' After merging, rows that hold a fax but still have has_fax=0 are
                                ' taken off the queue as status 0 with has_fax=1, so they are not
                                ' searched.
                                cm.CommandText = "UPDATE t_data set status=0, has_fax=1 where id_data in ( SELECT id_data FROM t_data WHERE has_fax=0 AND fax<>'' )"
                                cm.ExecuteNonQuery()
                            Catch ex As Exception
                                If errorMessage(ex) = DialogResult.Retry Then
                                    Exit Sub
                                Else
                                    Application.Exit()
                                End If
                            End Try
                        Catch ex As Exception
                            If errorMessage(ex) = DialogResult.Retry Then
                                Exit Sub
                            Else
                                Application.Exit()
                            End If
                        Finally
                            Me.Enabled = True
                            ' Runs on every path through the merge update and gives the form back
                            ' input and focus.
                            SetForegroundWindow(Me.Handle)
                            dbCommon.cleanUpDBObjects(co, cm)
                        End Try
                    End If
                End If

                If 0 < nTarget Then
                    stStatus.Text = " FAX番号を検索しています..."
                Else
                    stStatus.Text = ""
                End If

                ' getInterval gives 50 ms at first. Each tick sets the interval again, so the pace
                ' changes after 31 completions for non-paid runs.
                tmTimer1.Interval = getInterval()
                tmTimer1.Start()

                ' tmTimer2 watches bIsWorking and bStop and ends the run.
                tmTimer2.Start()
            Else
                ' There is nothing to search, or the run was stopped while reading. bStop makes
                ' tmTimer2 end the run on its next tick, saving rows when nTarget is above 0.
                bStop = True
                bPause = False
                tmTimer2.Start()
            End If

        Else
            ' Yes sets bNoSave so the rows stay for a resume, and No saves what was found. Cancel
            ' sets nothing, and the search continues.
            Select Case MessageBox.Show(Me, "今の続きから再開できるようにしておきますか？" & vbNewLine & vbNewLine & "　は　い　：再開できるようにして中断します。" & vbNewLine & "　いいえ　：これまでの結果をファイルに保存して中止します。" & vbNewLine & "キャンセル：検索を続けます。", "中止の確認", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
                Case DialogResult.OK, DialogResult.Yes
                    bNoSave = True
                    bStop = True
                Case DialogResult.No
                    bNoSave = False
                    bStop = True
                Case DialogResult.Cancel
                Case Else
            End Select

            ' tmTimer2 then sees bStop and finishes the run. After Cancel the search goes on, as the
            ' question says, so the search timer keeps running.
            If bStop Then tmTimer1.Stop()
            tmTimer2.Start()

            Try
                ' Errors are ignored, since the program may exit between the HasExited test and
                ' the call.
                If Not hProcess Is Nothing AndAlso Not hProcess.HasExited Then
                    hProcess.CloseMainWindow()
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Starts folder\program with args when both exist and returns its Process; otherwise it asks
    ''' the user. Yes lets them pick a folder, stored back through the ByRef folder, and tries
    ''' again; a cancelled folder dialog gives an empty folder, so the question comes back. No opens
    ''' the help page and Cancel gives up, and both return Nothing.
    ''' </summary>
    Private Function executeProgram(ByRef folder As String, ByVal program As String, ByVal message As String, ByVal url As String, Optional ByVal args As String = "") As Process
        Dim ret As Process = Nothing
        If Directory.Exists(folder) AndAlso File.Exists(folder & "\" & program) Then
            Return Process.Start(folder & "\" & program, args)
        Else
            Select Case MessageBox.Show(Me, message, "外部プログラムが見つかりませんでした", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Information)
                Case DialogResult.Yes
                    folder = getPath(folder)
                    Return executeProgram(folder, program, message, url, args)
                Case DialogResult.No
                    llrLinkLabel.clickLabel(url)
                Case DialogResult.Cancel
                Case DialogResult.Abort
                Case DialogResult.Retry
                Case DialogResult.Ignore
            End Select
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the chosen folder, or an empty string when the dialog is cancelled or throws.
    ''' </summary>
    Private Function getPath(Optional ByVal folder As String = "") As String
        Dim fd As New FolderBrowserDialog

        Try
            With fd
                .ShowNewFolderButton = False
                .SelectedPath = folder
                .Description = "プログラムをインストールしたフォルダを選択してください"
                If .ShowDialog(Me) = DialogResult.OK Then
                    Return .SelectedPath
                Else
                    Return ""
                End If
            End With
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' One button has three roles, chosen by its caption. "終了(&amp;X)" exits, and "ポーズ(&amp;P)"
    ''' (set by disableForm during a run) stops both timers. "再開(&amp;R)" restarts them, and
    ''' tmTimer1 also returns at once while bPause is set.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Dim s As String

        s = btnExit.Text
        If s = "終了(&X)" Then
            bStop = True
            Application.Exit()
        ElseIf s = "ポーズ(&P)" Then
            bPause = True
            tmTimer1.Stop()
            tmTimer2.Stop()
            btnExit.Text = "再開(&R)"
        ElseIf s = "再開(&R)" Then
            bPause = False
            tmTimer1.Start()
            tmTimer2.Start()
            btnExit.Text = "ポーズ(&P)"
        End If
    End Sub

    '
    '   ファイルをデータベースに保存
    '
    Private Function copyFile2Mdb(ByVal sFilename As String) As Boolean
        ' Reads one CSV file without a header row into t_data, in one transaction per file, and
        ' counts searchable rows in nTarget. The Abort and Ignore exits, and a failed insert, return
        ' False.
        Dim cm As New System.Data.SQLite.SQLiteCommand
        Dim co As New System.Data.SQLite.SQLiteConnection
        Dim strName, strTel, strDenryaku, strFax, strZip, strAddress As String
        Dim strITP_URL, strShopURL, strMail, strComment As String
        Dim strGenre, strMapURL, strOthers, strURL As String
        Dim sbOthers As System.Text.StringBuilder
        Dim nStatus As Integer
        Dim nHasFax As String
        Dim nReadCount As Integer = 0
        Dim nTargetBefore As Integer = nTarget

        Dim oReader As LumenWorks.Framework.IO.Csv.CsvReader = Nothing
        Dim sr As System.IO.StreamReader
        Try
            ' The input is read as Shift_JIS, and the CsvReader gets hasHeaders False, so the
            ' first line is data.
            sr = New IO.StreamReader(sFilename, System.Text.Encoding.GetEncoding("Shift_JIS"))
            oReader = New LumenWorks.Framework.IO.Csv.CsvReader(sr, False)
            ' Short records give empty strings instead of an error, and a quoted field may not
            ' span lines.
            oReader.MissingFieldAction = MissingFieldAction.ReplaceByEmpty
            oReader.SupportsMultiline = False
        Catch ex As Exception
            ' A message that does not start with the exclusive-lock text gets the file-in-use
            ' prompt: Retry reads again, Ignore skips the file, and Abort stops the run. A message
            ' that does start with it goes through errorMessage, where Retry reads again and
            ' Cancel stops.
            If Not ex.Message.IndexOf("ほかのユーザーが排他的に開いているか") = 0 Then
                Select Case MessageBox.Show(Me, sFilename & "が Excelなどで使用中の可能性があります。" & vbLf & "使用中のファイルを閉じて[再試行]ボタンをクリックしてください。" & vbLf & "[無視]ボタンをクリックするとこのファイルを読み飛ばします。", "リストの読み込みに失敗しました", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Exclamation)
                    Case DialogResult.Abort
                        bStop = True
                        Exit Function
                    Case DialogResult.Retry
                        Return copyFile2Mdb(sFilename)
                    Case DialogResult.Ignore
                        Exit Function
                End Select
            Else
                bStop = (errorMessage(ex) = DialogResult.Cancel)
                If Not bStop Then
                    Return copyFile2Mdb(sFilename)
                Else
                    Exit Function
                End If
            End If
        End Try

        ' One command with named parameters is prepared once and reused for every record of the
        ' file.
        dbCommon.setDBObjects(co, cm, sFileMdb)
        cm.CommandText = "insert into t_data (name, tel, denryaku, fax, zip, address, itp_url, shop_url, mail, comment, genre, MapURL, others, filename, flag_save, url, status, has_fax, date_insert) values (@name, @tel, @denryaku, @fax, @zip, @address, @itp_url, @shop_url, @mail, @comment, @genre, @MapURL, @others, @filename, @flag_save, @url, @status, @has_fax, @date_insert)"
        cm.Parameters.Add(New SQLiteParameter("@name", ""))
        cm.Parameters.Add(New SQLiteParameter("@tel", ""))
        cm.Parameters.Add(New SQLiteParameter("@denryaku", ""))
        cm.Parameters.Add(New SQLiteParameter("@fax", ""))
        cm.Parameters.Add(New SQLiteParameter("@zip", ""))
        cm.Parameters.Add(New SQLiteParameter("@address", ""))
        cm.Parameters.Add(New SQLiteParameter("@itp_url", ""))
        cm.Parameters.Add(New SQLiteParameter("@shop_url", ""))
        cm.Parameters.Add(New SQLiteParameter("@mail", ""))
        cm.Parameters.Add(New SQLiteParameter("@comment", ""))
        cm.Parameters.Add(New SQLiteParameter("@genre", ""))
        cm.Parameters.Add(New SQLiteParameter("@MapURL", ""))
        ' @others is typed as binary. It gets the code page 932 bytes of the tab-joined extra
        ' fields, and saveDataToFileSQLite decodes them with the same code page.
        cm.Parameters.Add(New SQLiteParameter("@others", DbType.Binary))
        cm.Parameters.Add(New SQLiteParameter("@filename", ""))
        cm.Parameters.Add(New SQLiteParameter("@flag_save", ""))
        cm.Parameters.Add(New SQLiteParameter("@url", ""))
        cm.Parameters.Add(New SQLiteParameter("@status", ""))
        cm.Parameters.Add(New SQLiteParameter("@has_fax", ""))
        cm.Parameters.Add(New SQLiteParameter("@date_insert", ""))

        ' A failure rolls back every row of this file, takes them out of nTarget again and shows
        ' the error: Retry reads the file again, Cancel stops the run and returns False. Exits for
        ' a stop, the free limit or a closed form still commit the rows read so far.
        Dim tran As SQLiteTransaction = co.BeginTransaction

        Try
            With oReader
                While .ReadNextRecord()
                    ' nReadCount numbers records from 1 for the error message; a record read after
                    ' bStop is counted but not stored.
                    nReadCount += 1
                    strName = ""
                    strTel = ""
                    strDenryaku = ""
                    strFax = ""
                    strZip = ""
                    strAddress = ""
                    strITP_URL = ""
                    strShopURL = ""
                    strMail = ""
                    strComment = ""
                    strGenre = ""
                    strMapURL = ""
                    strOthers = ""
                    strURL = ""

                    nHasFax = 0
                    ' Each record starts as queued (status 1) without a fax; the checks below may
                    ' turn it to status 0.
                    nStatus = 1

                    If bStop Then Exit While

                    If cmbFormat.SelectedIndex = 0 Then
                        'ファイルがすべてのフィールドを含む場合
                        '[0] name
                        '[1] tel
                        '[2] denryaku
                        '[3] fax
                        '[4] zip
                        '[5] address
                        '[6] itp_url
                        '[7] shop_url
                        '[8] mail
                        '[9] comment
                        '[10]genre
                        '[11]mapurl
                        '[12-]others
                        Try
                            ' In the full-field format the field count chooses the layout. 2
                            ' fields are name and phone, and 11 fields lack a fax column, with
                            ' field 2 saying how field 1 is used. 12 fields are the full layout,
                            ' and 13 or more are the full layout plus extra fields. 3 to 10 fields
                            ' set nothing, so the row is stored with an empty phone and status 0.
                            Select Case .FieldCount
                                Case 2
                                    strName = .Item(0)
                                    strTel = .Item(1)
                                Case 11
                                    strName = .Item(0)
                                    strDenryaku = .Item(2)
                                    strZip = .Item(3)
                                    strAddress = .Item(4)
                                    strITP_URL = .Item(5)
                                    strShopURL = .Item(6)
                                    strMail = .Item(7)
                                    strComment = .Item(8)
                                    strGenre = .Item(9)
                                    strMapURL = .Item(10)
                                    If strDenryaku = "" Then
                                        strTel = .Item(1)
                                        strFax = ""
                                    Else
                                        ' For example, "FAX専用" in field 2 puts field 1 into the
                                        ' fax only, so the row already has a fax and is not
                                        ' searched; "FAX兼用" puts it into both phone and fax.
                                        Select Case strDenryaku
                                            Case "FAX専用", "ファックス専用"
                                                strTel = ""
                                                strFax = .Item(1)
                                            Case "FAX兼用", "ファックス兼用"
                                                strTel = .Item(1)
                                                strFax = .Item(1)
                                            Case Else
                                                strTel = .Item(1)
                                                strFax = ""
                                        End Select
                                    End If
                                Case 12
                                    strName = .Item(0)
                                    strTel = .Item(1)
                                    strDenryaku = .Item(2)
                                    strFax = .Item(3)
                                    strZip = .Item(4)
                                    strAddress = .Item(5)
                                    strITP_URL = .Item(6)
                                    strShopURL = .Item(7)
                                    strMail = .Item(8)
                                    strComment = .Item(9)
                                    strGenre = .Item(10)
                                    strMapURL = .Item(11)
                                Case Else
                                    If 10 < .FieldCount Then
                                        strName = .Item(0)
                                        strTel = .Item(1)
                                        strDenryaku = .Item(2)
                                        strFax = .Item(3)
                                        strZip = .Item(4)
                                        strAddress = .Item(5)
                                        strITP_URL = .Item(6)
                                        strShopURL = .Item(7)
                                        strMail = .Item(8)
                                        strComment = .Item(9)
                                        strGenre = .Item(10)
                                        strMapURL = .Item(11)
                                    End If
                                    If 11 < .FieldCount Then
                                        sbOthers = New System.Text.StringBuilder
                                        ' Fields from 12 on are joined with tabs and the trailing
                                        ' tab trimmed: 14 fields give fields 12 and 13 separated
                                        ' by one tab.
                                        For i As Integer = 12 To .FieldCount - 1
                                            sbOthers.Append(.Item(i) & vbTab)
                                        Next
                                        strOthers = sbOthers.ToString.TrimEnd(vbTab)
                                    End If
                            End Select
                        Catch ex As Exception
                            ' No stops the whole run through bStop; the message uses the 1-based
                            ' nReadCount as the line number.
                            If MessageBox.Show(Me, String.Format("{0}の{1:#,##}行目の読み込み中にエラーが発生しました。{2}データが抜けているなど、他の行と異なるフォーマットになっていないかご確認ください。{2}{2}この行を読み飛ばしますか？（「はい」→無視して次の行を読みます：「いいえ」→検索を中止します）", sFilename, nReadCount, vbNewLine), "申し訳ございません", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.No Then
                                bStop = True
                                Exit While
                            End If
                        End Try
                    ElseIf cmbFormat.SelectedIndex = 1 Then
                        '[0] name
                        '[1] tel
                        '[2-]others
                        Try
                            ' Format 1: name, phone, then any extra fields joined with tabs.
                            strName = .Item(0)
                            strTel = .Item(1)
                            If 2 < .FieldCount Then
                                sbOthers = New System.Text.StringBuilder
                                For i As Integer = 2 To .FieldCount - 1
                                    sbOthers.Append(.Item(i) & vbTab)
                                Next
                                strOthers = sbOthers.ToString.TrimEnd(vbTab)
                            End If
                        Catch ex As Exception
                            If MessageBox.Show(Me, String.Format("{0}の{1:#,##}行目の読み込み中にエラーが発生しました。{2}データが抜けているなど、他の行と異なるフォーマットになっていないかご確認ください。{2}{2}この行を読み飛ばしますか？（「はい」→無視して次の行を読みます：「いいえ」→検索を中止します）", sFilename, nReadCount, vbNewLine), "申し訳ございません", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.No Then
                                bStop = True
                                Exit While
                            End If
                        End Try
                    Else
                        '[0] tel
                        '[1-]others
                        Try
                            ' Other formats: the phone first, then any extra fields.
                            strTel = .Item(0)
                            If 1 < .FieldCount Then
                                sbOthers = New System.Text.StringBuilder
                                For i As Integer = 1 To .FieldCount - 1
                                    sbOthers.Append(.Item(i) & vbTab)
                                Next
                                strOthers = sbOthers.ToString.TrimEnd(vbTab)
                            End If
                        Catch ex As Exception
                            If MessageBox.Show(Me, String.Format("{0}の{1:#,##}行目の読み込み中にエラーが発生しました。{2}データが抜けているなど、他の行と異なるフォーマットになっていないかご確認ください。{2}{2}この行を読み飛ばしますか？（「はい」→無視して次の行を読みます：「いいえ」→検索を中止します）", sFilename, nReadCount, vbNewLine), "申し訳ございません", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.No Then
                                bStop = True
                                Exit While
                            End If
                        End Try
                    End If

                    If strGenre <> "" Then strGenre = strGenre.Replace("'", "")

                    ' A fax from the file marks the row as having one and is cut to 14 characters.
                    If Not strFax = "" Then
                        nHasFax = 1

                        If 14 < strFax.Length Then strFax = strFax.Substring(0, 14)
                    End If

                    ' Built for every row. makeUrl gives an empty string when the row has a fax or
                    ' no phone (outside mail mode), and such a row is not counted in nTarget.
                    strURL = makeUrl(strName, strTel, strFax, strMail, (chkGetMail.Checked AndAlso nRegistered = REGISTERED))

                    ' Files with fewer than five fields get the two-step URL: for the paid edition
                    ' on every row, and for other editions only while nTarget is under INTERVAL. A
                    ' free user with 60 searchable rows gets it for the first 50.
                    If .FieldCount < 5 Then
                        If (license.productId < MAX_ID_PRODUCT AndAlso nTarget < INTERVAL) OrElse (nRegistered = REGISTERED AndAlso license.productId = MAX_ID_PRODUCT) Then strURL = makeUrl_NP(strTel, strURL)
                    End If

                    ' Unregistered runs stop at 500 searchable rows. Once nTarget is 500 the
                    ' record is dropped and reading of this file ends, and since nTarget carries
                    ' over, each later file ends at its first record.
                    If nRegistered = NOT_REGISTERED AndAlso 499 < nTarget Then
                        strURL = ""
                        nStatus = 0
                        Exit While
                    End If

                    ' A phone that is not numeric once hyphens are removed keeps the row but takes
                    ' it out of the search: "12-34" passes, while "12-AB" gives status 0. The
                    ' phone is cut to 14 characters after the URL was built, so the URL uses the
                    ' full value.
                    If Not IsNumeric(strTel.Replace("-", "")) Then nStatus = 0
                    If 14 < strTel.Length Then strTel = strTel.Substring(0, 14)

                    cm.Parameters("@name").Value = strName
                    cm.Parameters("@tel").Value = strTel
                    cm.Parameters("@denryaku").Value = strDenryaku
                    cm.Parameters("@fax").Value = strFax
                    cm.Parameters("@zip").Value = strZip
                    cm.Parameters("@address").Value = strAddress
                    cm.Parameters("@itp_url").Value = strITP_URL
                    cm.Parameters("@shop_url").Value = strShopURL
                    cm.Parameters("@mail").Value = strMail
                    cm.Parameters("@comment").Value = strComment
                    cm.Parameters("@genre").Value = strGenre
                    cm.Parameters("@MapURL").Value = strMapURL
                    cm.Parameters("@others").Value = Encoding.GetEncoding(932).GetBytes(strOthers)
                    cm.Parameters("@filename").Value = sFilename
                    cm.Parameters("@flag_save").Value = 1
                    cm.Parameters("@url").Value = strURL
                    cm.Parameters("@status").Value = nStatus
                    cm.Parameters("@has_fax").Value = nHasFax
                    cm.Parameters("@date_insert").Value = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")

                    cm.ExecuteNonQuery()
                    ' Only queued rows without a fax and with a URL count as targets.
                    If nStatus = 1 AndAlso nHasFax = 0 AndAlso Not strURL = "" Then nTarget += 1

                    ' DoEvents keeps the form responsive during long files and lets stop, pause
                    ' and exit clicks run. When enableForm clears bIsWorking, the loop ends and
                    ' the rows read so far are committed.
                    stStatus.Text = String.Format(" 読み込み中 ({0:#,##0}件)", nTarget)
                    Application.DoEvents()

                    If Not bIsWorking Then Exit While

                End While
                tran.Commit()
            End With
        Catch ex As Exception
            tran.Rollback()
            nTarget = nTargetBefore
            bStop = (errorMessage(ex) = DialogResult.Cancel)
            If Not bStop Then Return copyFile2Mdb(sFilename)
            Return False
        Finally
            tran.Dispose()

            tran = Nothing

            oReader.Dispose()

            dbCommon.cleanUpDBObjects(co, cm)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' DBNull becomes an empty string; any other value is converted to String.
    ''' </summary>
    Private Function getStringFromReader(ByVal obj As Object) As String
        Dim strValue As String

        If IsDBNull(obj) Then
            strValue = ""
        Else
            strValue = obj
        End If

        Return strValue
    End Function

#End Region

    ''' <summary>
    ''' Only file drops are accepted; otherwise the status bar tells the user.
    ''' </summary>
    Private Sub listBox_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
            stStatus.Text = ""
        Else
            e.Effect = DragDropEffects.None
            stStatus.Text = " ファイルのみドロップできます"
        End If
    End Sub

    ''' <summary>
    ''' Adds each dropped file whose extension is csv or txt (in any case) and that is not already
    ''' listed; other files leave a message in the status bar. BeginUpdate and EndUpdate make the
    ''' list redraw once.
    ''' </summary>
    Private Sub listBox_DragDrop(ByRef lb As ListBox, ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim aryFiles As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop, False), String())
        Dim strFile As String

        lb.BeginUpdate()
        For Each strFile In aryFiles
            If getFileType(strFile) = "csv" OrElse getFileType(strFile) = "txt" Then
                If lb.Items.IndexOf(strFile) < 0 Then
                    lb.Items.Add(strFile)
                    stStatus.Text = ""
                End If
            Else
                stStatus.Text = " CSV以外はドロップできません"
            End If
        Next
        lb.EndUpdate()
    End Sub

    ''' <summary>
    ''' Returns the lowercased text after the last dot, with "htm" mapped to "html": "List.CSV"
    ''' gives "csv". A name without a dot gives the whole name lowercased, since LastIndexOf returns
    ''' -1.
    ''' </summary>
    Private Function getFileType(ByVal sFilename As String) As String
        Dim sType As String = sFilename.Substring(sFilename.LastIndexOf(".") + 1).ToLower()
        If sType = "htm" Then sType = "html"
        Return sType
    End Function

    ''' <summary>
    ''' Writes into the folder of sFilename itself.
    ''' </summary>
    Private Sub saveDataToFileSQLite(ByVal sFilename As String, ByVal bAppend As Boolean, ByVal bOnlyThisFile As Boolean)
        saveDataToFileSQLite(sFilename, Path.GetDirectoryName(sFilename), bAppend, bOnlyThisFile)
    End Sub

    ''' <summary>
    ''' Writes every row flagged for saving, in id_data order, as a quoted CSV line into sFolder
    ''' under the file name of sFilename, optionally only the rows that came from sFilename. A
    ''' failed write asks the user and tries again until it succeeds or the user cancels.
    ''' SaveComplete is False while writing and True after the loop, whether the file was written or
    ''' the save was given up; isResume reads it.
    ''' </summary>
    Private Sub saveDataToFileSQLite(ByVal sFilename As String, ByVal sFolder As String, ByVal bAppend As Boolean, ByVal bOnlyThisFile As Boolean)
        Dim bIsDone As Boolean = False
        Dim whereClause, firstColumnOnly As String
        Dim cmSelect, cmInsert As New System.Data.SQLite.SQLiteCommand
        Dim co, co2 As New System.Data.SQLite.SQLiteConnection
        Dim dr As SQLiteDataReader = Nothing

        license.SaveComplete = False

        Dim sw As System.IO.StreamWriter = Nothing

        dbCommon.setDBObjects(co, cmSelect, sFileMdb)
        ' co2 is the same connection object as co, so both commands share one connection.
        co2 = co
        cmInsert = co2.CreateCommand()

        Do
            ' Parameters are cleared on each attempt, so a retry does not add @filename twice.
            cmSelect.Parameters.Clear()
            If bOnlyThisFile Then
                whereClause = " and filename=@filename"
                cmSelect.Parameters.Add(New SQLiteParameter("@filename", sFilename))
            Else
                whereClause = ""
            End If
            whereClause &= " order by id_data"

            Try
                ' Encoding.Default is the system ANSI code page, not the explicit Shift_JIS used for
                ' reading. The file is opened in each try, so a retry without bAppend writes it anew.
                sw = New System.IO.StreamWriter(Path.Combine(sFolder, Path.GetFileName(sFilename)), bAppend, System.Text.Encoding.Default)
                '基本はCSVファイル
                cmSelect.CommandText = "SELECT * FROM t_data WHERE flag_save=1" & whereClause

                dr = cmSelect.ExecuteReader()
                While dr.Read()
                    firstColumnOnly = ""
                    Select Case cmbFormat.SelectedIndex
                        Case 0
                            'すべてのフィールドを含む
                            Dim sb As New System.Text.StringBuilder
                            ' Full-field format: the twelve stored columns, each in double quotes,
                            ' then each extra field.
                            sb.AppendFormat("""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}"",""{6}"",""{7}"",""{8}"",""{9}"",""{10}"",""{11}""", _
                                getStringFromReader(dr("name")), _
                                getStringFromReader(dr("tel")), _
                                getStringFromReader(dr("denryaku")), _
                                getStringFromReader(dr("fax")), _
                                getStringFromReader(dr("zip")), _
                                getStringFromReader(dr("address")), _
                                getStringFromReader(dr("itp_url")), _
                                getStringFromReader(dr("shop_url")), _
                                getStringFromReader(dr("mail")), _
                                getStringFromReader(dr("comment")), _
                                getStringFromReader(dr("genre")), _
                                getStringFromReader(dr("MapURL")))
                            ' Extra fields were stored as code page 932 bytes joined by tabs, and
                            ' each one becomes its own quoted column: "a", tab, "b" adds ,"a","b".
                            If Not Encoding.GetEncoding(932).GetString(dr("others")) = "" Then
                                For Each others As String In Encoding.GetEncoding(932).GetString(dr("others")).Split(vbTab)
                                    sb.AppendFormat(",""{0}""", others)
                                Next
                            End If
                            firstColumnOnly = sb.ToString
                        ' Format 1: name, phone and fax, plus mail for registered users with the
                        ' mail option, then the extra fields. DBNull values format as empty text.
                        Case 1
                            If chkGetMail.Checked AndAlso nRegistered = REGISTERED Then
                                firstColumnOnly = firstColumnOnly & String.Format("""{0}"",""{1}"",""{2}"",""{3}""", dr("name"), dr("tel"), dr("fax"), dr("mail"))
                            Else
                                firstColumnOnly = firstColumnOnly & String.Format("""{0}"",""{1}"",""{2}""", dr("name"), dr("tel"), dr("fax"))
                            End If
                            If Not Encoding.GetEncoding(932).GetString(dr("others")) = "" Then
                                For Each others As String In Encoding.GetEncoding(932).GetString(dr("others")).Split(vbTab)
                                    firstColumnOnly = firstColumnOnly & ",""" & others & """"
                                Next
                            End If
                        ' Other formats: phone and fax, plus mail under the same condition, then
                        ' the extra fields.
                        Case Else
                            If chkGetMail.Checked AndAlso nRegistered = REGISTERED Then
                                firstColumnOnly = firstColumnOnly & String.Format("""{0}"",""{1}"",""{2}""", dr("tel"), dr("fax"), dr("mail"))
                            Else
                                firstColumnOnly = firstColumnOnly & String.Format("""{0}"",""{1}""", dr("tel"), dr("fax"))
                            End If
                            If Not Encoding.GetEncoding(932).GetString(dr("others")) = "" Then
                                For Each others As String In Encoding.GetEncoding(932).GetString(dr("others")).Split(vbTab)
                                    firstColumnOnly = firstColumnOnly & ",""" & others & """"
                                Next
                            End If
                    End Select

                    sw.WriteLine(firstColumnOnly)
                    Application.DoEvents()
                End While
                dr.Close()
                sw.Close()
                bIsDone = True
            Catch ex As Exception
                ' The reader and the file are closed; OK tries the write again, Cancel gives up the
                ' save.
                If dr IsNot Nothing Then dr.Close()
                If sw IsNot Nothing Then sw.Close()
                ' OK asks for another attempt; only Cancel sets bIsDone and ends the loop without
                ' a written file.
                bIsDone = (Windows.Forms.DialogResult.Cancel = MessageBox.Show(Me, sFilename & "と同じ名前のものが使用中の可能性があります。" & vbLf & "使用中のファイルを閉じて[OK]ボタンをクリックしてください。" & vbLf & "[キャンセル]ボタンをクリックすると保存しません。", "保存に失敗しました", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation))
            End Try
        Loop While Not bIsDone

        dbCommon.cleanUpDBObjects(co, cmSelect, dr)
        dbCommon.cleanUpDBObjects(co2, cmInsert)

        license.SaveComplete = True
    End Sub

    ''' <summary>
    ''' Asks for the output file and whether to append. It returns DialogResult.OK with sFilename
    ''' and bAppend set, or another result with sFilename empty. OverwritePrompt is off because an
    ''' existing file gets its own append-or-overwrite question.
    ''' </summary>
    Private Function setFilenameForSaving(ByRef sFilename As String, ByRef bAppend As Boolean) As Integer
        ' The loop repeats until the dialog returns a result. Cancel in the append-or-overwrite
        ' question sets it back to None and shows the dialog again.
        Dim ret As Integer = DialogResult.None
        Dim sd As SaveFileDialog = Me.SaveFileDialog1

        With sd
            .RestoreDirectory = True
            .OverwritePrompt = False
            .FileName = sFilename
            .Filter = "CSVファイル(*.csv)|*.csv|全てのファイル(*.*)|*.*"
        End With

        While ret = DialogResult.None
            Try
                ' When ShowDialog throws, ret stays None and the loop shows the dialog again,
                ' starting in the Documents folder.
                ret = sd.ShowDialog(Me)
            Catch ex As Exception
                'Desktop　の既定などあり得ない場合の例外処理
                Me.SaveFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End Try

            ' Any result other than OK clears the outputs and ends the loop.
            If Not ret = DialogResult.OK Then
                sFilename = ""
                bAppend = False
            Else
                ' Dir returns the file's name when it exists, and appending an empty string guards
                ' against Nothing.
                If Not (Dir(sd.FileName) & "") = "" Then
                    Select Case MessageBox.Show(Me, "既に同名のファイルが存在します。このファイルにデータを追加しますか？" & vbNewLine & "（「はい」→追記：「いいえ」→上書き）", "保存方法の確認", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
                        Case DialogResult.Yes
                            sFilename = sd.FileName
                            bAppend = True
                        Case DialogResult.No
                            sFilename = sd.FileName
                            bAppend = False
                        Case DialogResult.Cancel
                            ret = DialogResult.None
                            sFilename = ""
                        Case DialogResult.Abort
                        Case DialogResult.Retry
                        Case DialogResult.Ignore
                    End Select
                Else
                    sFilename = sd.FileName
                    bAppend = False
                End If
            End If
        End While

        sd = Nothing

        Return ret
    End Function

    ''' <summary>
    ''' Paid runs, and the first 31 completions of other runs, tick every INTERVAL ms. After that
    ''' the interval is nTarget/1.2 ms with a floor of 1500 ms: 1200 targets give 1000, which is
    ''' raised to 1500, and 3000 targets give 2500 ms.
    ''' </summary>
    Private Function getInterval() As Integer
        If (license.productId = MAX_ID_PRODUCT AndAlso nRegistered = REGISTERED) OrElse nComplete < 31 Then
            Return INTERVAL
        Else
            'データ数9600の場合
            '9600 / 1.2 = 8000ミリ秒間隔
            Dim nRet As Integer = nTarget / 1.2
            If nRet < 1500 Then nRet = 1500
            Return nRet
        End If
    End Function

    ''' <summary>
    ''' Runs one dispatch cycle in a single transaction. It collects replies from idle clients into
    ''' t_data, puts timed-out rows back on every 12th tick and hands queued rows to idle clients.
    ''' It then updates the counts and restarts itself with a fresh interval unless the run was
    ''' stopped.
    ''' </summary>
    Private Sub tmTimer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmTimer1.Tick
        Dim nRet As Integer
        Dim co As New System.Data.SQLite.SQLiteConnection
        Dim cm_call As New System.Data.SQLite.SQLiteCommand
        Dim cm_resp As New System.Data.SQLite.SQLiteCommand
        Dim cm As New System.Data.SQLite.SQLiteCommand
        Dim dr_br As SQLiteDataReader = Nothing
        Dim dr_tg As SQLiteDataReader = Nothing
        Dim nCompBuff As Integer = 0

        ' Stopped first so message boxes and DoEvents inside the tick cannot start it again; the
        ' Finally block below restarts it.
        tmTimer1.Stop()

        ' Leaving here keeps the timer stopped; the resume branch of btnExit_Click starts it
        ' again.
        If bStop Then Exit Sub
        If bPause Then Exit Sub

        Try
            dbCommon.setDBObjects(co, cm_call, sFileMdb)
            cm_resp = co.CreateCommand()
            cm = co.CreateCommand()
        Catch ex As Exception
            dbCommon.cleanUpDBObjects(co, cm)
            dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
            dbCommon.cleanUpDBObjects(co, cm_call, dr_br)
            If errorMessage(ex) = Windows.Forms.DialogResult.Retry Then
                tmTimer1.Start()
                tmTimer2.Start()
                Exit Sub
            Else
                bStop = True
                Application.Exit()
            End If
        End Try

        Dim tx As System.Data.SQLite.SQLiteTransaction = co.BeginTransaction
        Dim i As Integer
        i = nTickCount Mod wcWebClient.Length()
        nTickCount += 1
        For i = 0 To wcWebClient.Length() - 1
            ' A client is collected when it is idle and still holds a URL. The updates below
            ' require status=2, so once a row is finished (3), collecting the same idle client
            ' again changes nothing.
            If Not wcWebClient(i).isBusy AndAlso Not wcWebClient(i).getUrl = "" Then

                ' A client that reached the search limit halts the whole run. If the run is
                ' already paused (the button reads 再開), the tick closes the database and returns
                ' with the timers stopped.
                If wcWebClient(i).bIsLimitExceeded Then
                    If btnExit.Text = "再開(&R)" Then
                        dbCommon.cleanUpDBObjects(co, cm)
                        dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
                        dbCommon.cleanUpDBObjects(co, cm_call, dr_br)
                        Exit Sub
                    End If

                    tmTimer1.Stop()
                    tmTimer2.Stop()

                    dbCommon.cleanUpDBObjects(co, cm)
                    dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
                    dbCommon.cleanUpDBObjects(co, cm_call, dr_br)

                    ' Yes pauses: the timers are already stopped, and the caption becomes "再開(&R)"
                    ' so btnExit restarts them later. No asks whether to keep the rows for a
                    ' resume (bNoSave) or to save, and tmTimer2 then ends the run.
                    If MessageBox.Show(Me, "検索回数が上限に達しました。検索回数がリセットされるまで一時停止しますか？" & vbNewLine & "（" & license.startTime.AddHours(24).ToString("M/d HH:mm") & "以降に再開できます）" & vbNewLine & vbNewLine & "　は　い　：一時停止" & vbNewLine & "　いいえ ：中止", "申し訳ございません", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                        btnExit.Text = "再開(&R)"
                    Else
                        Select Case MessageBox.Show(Me, "今の続きから再開できるようにしておきますか？" & vbNewLine & vbNewLine & "　は　い　：再開できるようにして中断します。" & vbNewLine & "　いいえ　：これまでの結果をファイルに保存して中止します。", "中止の確認", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                            Case DialogResult.OK, DialogResult.Yes
                                bNoSave = True
                                bStop = True
                            Case DialogResult.No
                                bNoSave = False
                                bStop = True
                        End Select

                        tmTimer2.Start()
                    End If
                    Exit Sub
                End If

                Try
                    Dim bIsRetryCall As Boolean = True
                    While bIsRetryCall
                        Try
                            ' With the mail option, a reply that has a mail address fills fax and
                            ' mail, but only for a row with no mail yet. When that changes
                            ' nothing, the second update stores the fax alone.
                            If chkGetMail.Checked AndAlso Not wcWebClient(i).sMail = "" AndAlso nRegistered = REGISTERED Then
                                cm_call.CommandText = "update t_data set fax=@fax, mail=@mail, status=3, date_complete=@date, date_last_update=@date where id_data=@id_data and status=2 and (mail='' or mail is NULL)"
                                cm_call.Parameters.Add(New SQLiteParameter("@fax", wcWebClient(i).sFax))
                                cm_call.Parameters.Add(New SQLiteParameter("@mail", wcWebClient(i).sMail))
                                cm_call.Parameters.Add(New SQLiteParameter("@date", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")))
                                cm_call.Parameters.Add(New SQLiteParameter("@id_data", wcWebClient(i).idUrl))
                                nRet = cm_call.ExecuteNonQuery()
                                cm_call.Parameters.Clear()
                            Else
                                nRet = 0
                            End If
                            If nRet = 0 Then
                                cm_call.CommandText = "update t_data set fax=@fax, status=3, date_complete=@date, date_last_update=@date where id_data=@id_data and status=2"
                                cm_call.Parameters.Add(New SQLiteParameter("@fax", wcWebClient(i).sFax))
                                cm_call.Parameters.Add(New SQLiteParameter("@date", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")))
                                cm_call.Parameters.Add(New SQLiteParameter("@id_data", wcWebClient(i).idUrl))
                                nRet = cm_call.ExecuteNonQuery()
                                cm_call.Parameters.Clear()
                            End If

                            ' The page address is kept only where the row had no shop_url.
                            If 0 < nRet Then
                                cm_call.CommandText = "update t_data set shop_url=@shop_url, date_last_update=@date_last_update where id_data=@id_data and (shop_url='' or shop_url is NULL)"
                                cm_call.Parameters.Add(New SQLiteParameter("@shop_url", wcWebClient(i).sUrl))
                                cm_call.Parameters.Add(New SQLiteParameter("@date_last_update", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")))
                                cm_call.Parameters.Add(New SQLiteParameter("@id_data", wcWebClient(i).idUrl))
                                cm_call.ExecuteNonQuery()
                                cm_call.Parameters.Clear()
                            End If
                            ' nCompBuff counts rows finished this tick and is added to nComplete
                            ' in the Finally block.
                            nCompBuff += nRet

                            ' This branch handles the first stage of the two-step search: a
                            ' request to the host built by makeUrl_NP that returned no fax but a
                            ' follow-up URL. The row goes back to status 1 with that URL for a
                            ' second request. Its completion is subtracted again from nCompBuff,
                            ' since the row is not finished. Only the tick that completed the row
                            ' (nRet) sends it on: an idle client keeps its last reply, and later
                            ' ticks would otherwise send the row round again.
                            If 0 < nRet AndAlso wcWebClient(i).getUrl.IndexOf("http://203.0.113.10") = 0 AndAlso wcWebClient(i).sFax = "" AndAlso Not wcWebClient(i).sNextUrl = "" Then
                                cm_call.CommandText = "update t_data set url=@url, status=1, date_last_update=@date where id_data=@id_data"
                                cm_call.Parameters.Add(New SQLiteParameter("@url", wcWebClient(i).sNextUrl))
                                cm_call.Parameters.Add(New SQLiteParameter("@date", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")))
                                cm_call.Parameters.Add(New SQLiteParameter("@id_data", wcWebClient(i).idUrl))
                                cm_call.ExecuteNonQuery()
                                cm_call.Parameters.Clear()
                                nCompBuff -= nRet
                            End If

                            ' Unregistered runs use all clients only for the first 30 completions.
                            ' Once nComplete plus this tick's count passes 30, each client but id
                            ' 0 is set to status 0 when it reports, so only client 0 gets new
                            ' rows. With nComplete 28 and 3 finished now, 31 passes 30.
                            If nRegistered = NOT_REGISTERED AndAlso (30 < nComplete + nCompBuff AndAlso 0 < wcWebClient(i).idClient) Then
                                cm_call.CommandText = String.Format("update t_browser set status=0, date_last_update='{0}' where id_browser={1}", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), wcWebClient(i).idClient)
                            Else
                                cm_call.CommandText = String.Format("update t_browser set status=1, date_last_update='{0}' where id_browser={1}", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), wcWebClient(i).idClient)
                            End If
                            cm_call.ExecuteNonQuery()

                            bIsRetryCall = False

                        Catch ex As Exception
                            dbCommon.cleanUpDBObjects(co, cm)
                            dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
                            dbCommon.cleanUpDBObjects(co, cm_call, dr_br)

                            If ex.Message = "現在ロックされているので、更新できませんでした。" Then
                                If errorMessage(ex) = Windows.Forms.DialogResult.Retry Then
                                    tmTimer1.Start()
                                    tmTimer2.Start()
                                    Exit Sub
                                Else
                                    bStop = True
                                    Application.Exit()
                                    Exit Sub
                                End If
                            Else
                                If errorMessage(ex) = Windows.Forms.DialogResult.Retry Then
                                    tmTimer1.Start()
                                    tmTimer2.Start()
                                    Exit Sub
                                Else
                                    bStop = True
                                    Application.Exit()
                                    Exit Sub
                                End If
                            End If
                        End Try
                    End While
                Catch ex As Exception
                    dbCommon.cleanUpDBObjects(co, cm)
                    dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
                    dbCommon.cleanUpDBObjects(co, cm_call, dr_br)
                    If errorMessage(ex) = Windows.Forms.DialogResult.Retry Then
                        tmTimer1.Start()
                        tmTimer2.Start()
                        Exit Sub
                    Else
                        bStop = True
                        Application.Exit()
                        Exit Sub
                    End If
                End Try
            End If
        Next

        Try
            Try
                'タイムアウトチェック＞「ディスパッチャー」の役割
                If nTickCount Mod wcWebClient.Length() = 0 Then
                    ' Every 12th tick, rows assigned longer than TIMEOUT_SEC times rate seconds
                    ' are taken back. Their client is disposed and rebuilt with the same id, its
                    ' t_browser row set idle, and the data row queued again. The dates compare as
                    ' fixed-width text.
                    cm_call.CommandText = String.Format("select id_browser, id_data from t_data where status=2 and date_start<'{0}'", DateTime.Now.AddSeconds(0 - TIMEOUT_SEC * license.rate).ToString("yyyy/MM/dd HH:mm:ss"))
                    dr_br = cm_call.ExecuteReader()
                    If dr_br.HasRows Then
                        While dr_br.Read()
                            wcWebClient(dr_br(0)).Dispose()
                            wcWebClient(dr_br(0)) = Nothing
                            wcWebClient(dr_br(0)) = New WebClientEx(dr_br(0), GAP, (license.productId = MAX_ID_PRODUCT AndAlso nRegistered = REGISTERED))
                            wcWebClient(dr_br(0)).setVisible(True)
                            cm.CommandText = String.Format("update t_browser set status=1 where id_browser={0};update t_data set status=1 where id_data={1}", CInt(dr_br(0)), CInt(dr_br(1)))
                            cm.ExecuteNonQuery()
                        End While
                        ' The requeue is committed and a new transaction opened before
                        ' dispatching.
                        tx.Commit()
                        tx = co.BeginTransaction
                    End If
                    dr_br.Close()
                End If

                ' Idle clients are those with status 1 in t_browser.
                cm_call.CommandText = "select id_browser from t_browser where status=1"
                dr_br = cm_call.ExecuteReader()
                ' Without idle clients the tick ends here. Exit Sub inside Try still runs Finally,
                ' which commits, updates progress and restarts the timer.
                If Not dr_br.HasRows Then
                    dr_br.Close()
                    Exit Sub
                End If
                Dim strIdBrowser As String = ""
                Dim arrIdBrowser As String() = Nothing
                While dr_br.Read()
                    strIdBrowser &= dr_br(0) & ","
                End While
                dr_br.Close()
                If 1 < strIdBrowser.Length Then
                    strIdBrowser = strIdBrowser.TrimEnd(",")
                    arrIdBrowser = strIdBrowser.Split(",")
                End If

                If arrIdBrowser.Length = 0 Then Exit Sub

                ' At most one queued row per idle client is read.
                cm_resp.CommandText = String.Format("select id_data, url from t_data where status=1 and flag_save=1 and has_fax=0 limit {0}", arrIdBrowser.Length)
                dr_tg = cm_resp.ExecuteReader()

                ' With no queued rows, the run ends only when the status text no longer shows
                ' reading or the search start and nothing is still queued or assigned. Then
                ' bIsWorking is cleared, and tmTimer2 completes the run. The first tick after
                ' start still shows " FAX番号を検索しています...", so it does not end the run; Finally then
                ' replaces that text with the counts.
                If Not dr_tg.HasRows Then
                    '残データを再チェック
                    If Not (stStatus.Text = " ファイルを読み込み中です..." OrElse stStatus.Text = " FAX番号を検索しています...") Then
                        cm.CommandText = "select count(*) from t_data where has_fax=0 and flag_save=1 and status between 1 and 2"
                        If 0 < CInt(cm.ExecuteScalar()) Then
                            Exit Sub
                        Else
                            Thread.Sleep(2000)
                            bIsWorking = False
                        End If
                    Else
                        Exit Sub
                    End If
                End If

                ' Idle clients and queued rows are paired in order. The client becomes busy (2),
                ' and the row becomes assigned (2) with its client id and date_start, which the
                ' timeout check reads.
                For i = 0 To arrIdBrowser.Length - 1
                    If dr_tg.Read() Then
                        cm.CommandText = String.Format("update t_browser set status={0}, date_last_update='{1}' where id_browser={2}", 2, DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), arrIdBrowser(i))
                        cm.ExecuteNonQuery()
                        cm.CommandText = String.Format("update t_data set id_browser={0}, status={1}, date_start='{2}' where id_data={3}", arrIdBrowser(i), 2, DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), dr_tg(0))
                        cm.ExecuteNonQuery()
                        ' Daily count: once 24 hours have passed since startTime, a new window
                        ' starts now at 1. Otherwise only URLs starting with the search API prefix
                        ' that makeUrl uses are counted, so two-step requests are not.
                        If license.startTime.AddHours(24).ToString("yyyy/MM/dd HH:mm:ss") < Now.ToString("yyyy/MM/dd HH:mm:ss") Then
                            license.startTime = Now
                            license.numOfQuery = 1
                        Else
                            If dbCommon.getStringFromReader(dr_tg(1)).IndexOf("http://api.search.yahoo.co.jp") = 0 Then
                                license.numOfQuery += 1
                            End If
                        End If
                        lblCount.Text = String.Format("{0:#,##0}/50,000 （{1}にリセット）", license.numOfQuery, license.startTime.AddHours(24).ToString("M/d HH:mm"))
                        wcWebClient(arrIdBrowser(i)).reset()
                        ' The row id is appended after "+-npid="; the collection step matches rows
                        ' by the client's idUrl.
                        wcWebClient(arrIdBrowser(i)).openUrl(dr_tg(1) + "+-npid=" + CStr(dr_tg(0)), True)

                    End If
                Next
                dr_tg.Close()
            Catch ex As Exception
                If errorMessage(ex) = Windows.Forms.DialogResult.Retry Then
                    tmTimer1.Start()
                    tmTimer2.Start()
                    Exit Sub
                Else
                    bStop = True
                    Application.Exit()
                End If
            End Try
        Catch ex As Exception
            If errorMessage(ex) = Windows.Forms.DialogResult.Retry Then
                tmTimer1.Start()
                tmTimer2.Start()
                Exit Sub
            Else
                bStop = True
                Application.Exit()
            End If
        Finally
            ' Runs on each exit from this Try, including the error paths and the early Exit Sub,
            ' so dispatch changes are committed and the timer restarts unless bStop is set.
            tx.Commit()
            tx.Dispose()
            tx = Nothing
            dbCommon.cleanUpDBObjects(co, cm)
            dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
            dbCommon.cleanUpDBObjects(co, cm_call, dr_br)
            ' Each finished row adds 70/nTarget percent: with 200 targets, 4 finished rows add
            ' 1.4.
            fPercent = fPercent + nCompBuff / nTarget * 70.0
            nComplete += nCompBuff
            If nTarget < nComplete Then nComplete = nTarget

            ' While files are still being read, the reading message stays. Otherwise the text
            ' shows the counts, which also lets the end-of-queue check above end the run.
            If stStatus.Text = " ファイルを読み込み中です..." Then
            Else
                stStatus.Text = String.Format(" {0:#,##0}／{1:#,##0} 完了しました", nComplete, nTarget)
            End If
            tmTimer1.Interval = getInterval()
            If Not bStop Then tmTimer1.Start()
        End Try
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Builds the search API URL for one row, or returns an empty string for a row not to search.
    ''' Outside mail mode a row needs a phone and no fax; with the mail option on and no mail yet, a
    ''' URL is built whatever the phone and fax. The phone, or the fax in mail mode when there is no
    ''' phone, goes into the query with hyphens turned to spaces, and license.rate is used as the
    ''' results count.
    ''' </summary>
    Private Function makeUrl(ByVal name As String, ByVal tel As String, ByVal fax As String, ByVal mail As String, ByVal getMail As Boolean) As String
        Dim url As String

        If getMail AndAlso mail = "" Then
        ElseIf tel = "" OrElse Not fax = "" Then
            Return ""
        End If

        name = name.Replace("株式会社", "")
        name = name.Replace("（株）", "")
        name = name.Replace("(株)", "")
        name = name.Replace("㈱", "")

        name = name.Replace("有限会社", "")
        name = name.Replace("（有）", "")
        name = name.Replace("(有)", "")
        name = name.Replace("㈲", "")

        name = name.Replace("合資会社", "")
        name = name.Replace("（資）", "")
        name = name.Replace("(資)", "")

        name = name.Replace("合名会社", "")
        name = name.Replace("（合）", "")
        name = name.Replace("(合)", "")

        name = name.Replace("・", " ")

        If 0 < name.IndexOf("／") Then
            name = name.Substring(0, name.IndexOf("／"))
        End If
        ' Example: the phone "12-34" becomes "12 34" and is URL-encoded as "12+34".
        If getMail AndAlso tel = "" Then
            fax = fax.Replace("-", " ")
            url = String.Format("http://api.search.yahoo.co.jp/WebSearchService/V1/webSearch?appid=YOUR_APP_ID&results={1}&format=html&similar_ok=0&language=ja&query=%22{0}%22+mail+OR+%83%81%81%5b%83%8b+-phonebook.yahoo.co.jp+-navikana.com+-navitokyo.com+-sainavi.com+-navisai.com+-navichiba.com+-naviosaka.com", UrlEncode(fax, "UTF-8"), license.rate)
        Else
            tel = tel.Replace("-", " ")
            url = String.Format("http://api.search.yahoo.co.jp/WebSearchService/V1/webSearch?appid=YOUR_APP_ID&results={1}&format=html&similar_ok=0&language=ja&query=%22{0}%22+FAX+OR+%83t%83@%83b%83N%83X+-phonebook.yahoo.co.jp+-navikana.com+-navitokyo.com+-sainavi.com+-navisai.com+-navichiba.com+-naviosaka.com", UrlEncode(tel, "UTF-8"), license.rate)
        End If


        Return url
    End Function

    ''' <summary>
    ''' Wraps a search URL into a request to the two-step host. The request carries the phone, the
    ''' id and password, and a session value from mli.getMD5 over the phone's last character, the
    ''' password and the id's last character. It also carries the whole search URL, encoded, as the
    ''' option. tmTimer1 recognises replies from this host by URL prefix and queues the row again
    ''' with the next URL the host returns.
    ''' </summary>
    Private Function makeUrl_NP(ByVal tel As String, ByVal next_url As String) As String
        Dim id_dec As String = "getfax"
        Dim pw_dec As String = "YOUR_PASSWORD"

        Dim session As String = mli.getMD5(Strings.Right(tel, 1) & pw_dec & Strings.Right(id_dec, 1))
        Dim url_fmt As String = "http://203.0.113.10/getfax.php?tel={0}&id={1}&password={2}&session={3}&option={4}"
        Dim strUrl As String = String.Format(url_fmt, tel, id_dec, pw_dec, session, UrlEncode(next_url, "UTF-8"))

        Return strUrl
    End Function

    ''' <summary>
    ''' Ends runs and moves the progress bar. A cleared bIsWorking means the queue is empty, so
    ''' results are saved and the form is enabled. A set bStop means a stop: bIsWorking is cleared,
    ''' and results are saved when there were targets, except for per-source output while files were
    ''' still being read.
    ''' </summary>
    Private Sub tmTimer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmTimer2.Tick


        If Not bIsWorking Then
            ' bStop is cleared first so the stop block below does not run for a completed search.
            bStop = False
            tmTimer1.Stop()
            tmTimer2.Stop()
            complete()
            fPercent = 0.0!
            stStatus.Text = " 完了しました"
            enableForm()
        ElseIf 99.0! < fPercent Then
            fPercent = 100.0!
        End If

        If bStop Then
            bIsWorking = False
            tmTimer1.Stop()
            tmTimer2.Stop()
            If 0 < nTarget Then
                If Not (rbToOriginal.Checked AndAlso stStatus.Text = " ファイルを読み込み中です...") Then complete()
            End If
            fPercent = 0.0!
            stStatus.Text = " 中断しました"
            enableForm()
            bStop = False
        End If

        pbProgress.Value = fPercent

    End Sub

    ''' <summary>
    ''' Writes the results unless bNoSave keeps them for a resume, and a /town start exits the
    ''' application instead, leaving the rows in the work file. One-file output asks for a file and
    ''' writes all rows. Per-source output asks for a folder and writes one file per source file
    ''' name into it, overwriting rather than appending, while the bar moves from 95 to 100.
    ''' </summary>
    Private Sub complete()
        Dim bAppend As Boolean
        Dim nOriginal As Integer
        Dim nCount As Integer

        If bNoSave Then Exit Sub

        If bIsCalledKG_Town Then
            Application.Exit()
            Exit Sub
        End If

        stStatus.Text = " 結果を出力しています..."

        Dim sFilename As String = ""
        Dim nRet As Integer

        nCount = 0

        If rbToOneFile.Checked Then
            nRet = setFilenameForSaving(sFilename, bAppend)
            If nRet = DialogResult.OK Then saveDataToFileSQLite(sFilename, bAppend, False)
        Else
            Dim co As New System.Data.SQLite.SQLiteConnection
            Dim cm As New System.Data.SQLite.SQLiteCommand
            Dim dr As SQLiteDataReader
            Dim nFileNum As Integer
            Dim strFolder As String

            Try
                dbCommon.setDBObjects(co, cm, sFileMdb)

                cm.CommandText = "select count(*) from (select distinct filename from t_data)"
                ' The leading "0" turns an empty result into 0; "0" & "3" converts to 3.
                nFileNum = "0" & dbCommon.getStringFromReader(cm.ExecuteScalar)

                cm.CommandText = "select distinct filename from t_data"
                FolderBrowserDialog1.Description = "保存先フォルダ" & vbNewLine & "（元のファイルと同じフォルダを指定した場合、ファイルは上書きされます）"
                ' ExecuteScalar returns the first distinct file name, whose folder becomes the
                ' dialog's start. Errors here are ignored, and the dialog still opens.
                FolderBrowserDialog1.SelectedPath = System.IO.Path.GetDirectoryName(dbCommon.getStringFromReader(cm.ExecuteScalar))

            Catch ex As Exception
            Finally
                dr = Nothing
                dbCommon.cleanUpDBObjects(co, cm, dr)
            End Try

            nRet = FolderBrowserDialog1.ShowDialog(Me)
            strFolder = FolderBrowserDialog1.SelectedPath

            If nRet = DialogResult.OK Then
                Try
                    dbCommon.setDBObjects(co, cm, sFileMdb)

                    cm.CommandText = "select distinct filename from t_data"
                    dr = cm.ExecuteReader

                    While dr.Read()
                        ' Example: with 4 source files the bar reads 95, 96.25, 97.5 and 98.75
                        ' before each file.
                        fPercent = 95.0 + nCount / nFileNum * 5.0
                        pbProgress.Value = fPercent

                        sFilename = dbCommon.getStringFromReader(dr(0))

                        ' Each source file is written with only its own rows, with bAppend False.
                        saveDataToFileSQLite(sFilename, strFolder, False, True)

                        nOriginal += 1
                        nCount = nCount + 1

                        Application.DoEvents()
                    End While
                    dr.Close()
                Catch ex As Exception
                    MessageBox.Show(Me, ex.Message, "保存に失敗しました", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Finally
                    dr = Nothing
                    dbCommon.cleanUpDBObjects(co, cm, dr)
                End Try
            End If
        End If
    End Sub

#Region " 件数判断 "
    ''' <summary>
    ''' Merging is offered only for the full-field format.
    ''' </summary>
    Private Sub cmbFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFormat.SelectedIndexChanged
        If cmbFormat.SelectedIndex = 0 Then
            chkDelDupe.Enabled = True
            llbDelDupe.Enabled = True
        Else
            chkDelDupe.Enabled = False
            llbDelDupe.Enabled = False
        End If
    End Sub
#End Region

#Region " リンク "
    ''' <summary>
    ''' The link handlers open pages through the message rotator.
    ''' </summary>
    Private Sub llbDelDupe_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbDelDupe.LinkClicked
        llrLinkLabel.clickLabel("http://www.vendor.example/81.html")
    End Sub

    Private Sub llbMessage_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbMessage.LinkClicked
        llbMessage.LinkVisited = True
        llrLinkLabel.clickLabel(e.Link.LinkData)
    End Sub
#End Region

#Region "ユーザー登録開始"
    ''' <summary>
    ''' disableForm(True) only disables controls and btnExec, leaving captions and bIsWorking alone;
    ''' llbClose reverses it with enableForm(True).
    ''' </summary>
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        disableForm(True)
        smoothOpen(pnlRegist)
    End Sub

    Private Sub llbClose_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbClose.LinkClicked
        smoothClose(pnlRegist)
        enableForm(True)
    End Sub

    Private Sub llbLicense_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbLicense.LinkClicked
        llrLinkLabel.clickLabel("http://www.vendor.example/80.html")
    End Sub

    Private Sub llbTRUSTe_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbTRUSTe.LinkClicked
        llrLinkLabel.clickLabel("http://www.vendor.example/48.html")
    End Sub

    Private Sub pbTRUSTe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbTRUSTe.Click
        llrLinkLabel.clickLabel("http://www.vendor.example/48.html")
    End Sub

    ''' <summary>
    ''' The caption "無料ユーザー登録(&amp;F)" registers the typed mail address after the confirmation
    ''' dialog. Any other caption (the "再登録(&amp;R)" from enablePanel) unlocks the mail box and
    ''' restores the register caption. On success the user counts as registered with the free
    ''' product id.
    ''' </summary>
    Private Sub btnRegistFree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegistFree.Click
        If btnRegistFree.Text = "無料ユーザー登録(&F)" Then

            If tbMail.Text = "" Then
                MessageBox.Show(Me, "メールアドレスを入力してから [無料ユーザー登録] ボタンをクリックしてください。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                frmConfirm.Owner = Me
                If frmConfirm.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    disablePanel()
                    license.mail = tbMail.Text
                    license.productId = MIN_ID_PRODUCT
                    ' The free product id is set before the call; when the server does not return
                    ' 1, the key is cleared and the id falls back to ID_OEM.
                    Dim nRet As Integer = mli.registLicenseToServer(license.name, license.mail, Nothing)
                    If nRet = 1 Then
                        MessageBox.Show(Me, "登録が正常に完了しました。", "ありがとうございました", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        nRegistered = REGISTERED
                    Else
                        license.key = ""
                        license.productId = ID_OEM
                        MessageBox.Show(Me, "何らかの理由により、登録ができませんでした。" & vbNewLine & "しばらく経ってお試しいただいても同じメッセージが表示される場合は" & vbNewLine & "ベンダー(株) 03-0000-0000 または info@vendor.example宛にご連絡ください。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    setTitle(license.productId)
                    enablePanel()
                End If
            End If
        Else
            tbMail.Enabled = True
            btnRegistFree.Text = "無料ユーザー登録(&F)"
            btnRegistFree.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The key and the paid product id are written into the license before registLicenseToServer is
    ''' called. Result 1 is a new registration and 2 an existing one, 3 offers to move the license
    ''' to this PC through resetLicenseToServer, and any other result rejects the key. Success
    ''' switches each client to paid mode through setCommercial.
    ''' </summary>
    Private Sub btnRegistUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegistUser.Click
        If btnRegistUser.Text = "有料版登録(&R)" Then
            Dim nLastProductId As Integer = license.productId
            license.key = tbKey.Text
            license.oemId = ID_OEM
            license.productId = MAX_ID_PRODUCT

            disablePanel()
            Select Case mli.registLicenseToServer(Nothing)
                Case 1
                    MessageBox.Show(Me, "登録が正常に完了しました。", "ありがとうございました", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    nRegistered = REGISTERED
                    setCommercial()
                Case 2
                    MessageBox.Show(Me, "既にご登録いただいています。", "ありがとうございました", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    nRegistered = REGISTERED
                    setCommercial()
                Case 3
                    If Windows.Forms.DialogResult.Yes = MessageBox.Show(Me, "このPCでお使いいただけるよう、ライセンス情報をリセットします。" & vbNewLine & "よろしいですか？", "登録情報のリセット", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) Then
                        Dim result As Integer = mli.resetLicenseToServer(Nothing)
                        If result = 1 Then
                            MessageBox.Show(Me, "登録が正常に完了しました。", "ありがとうございました", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            nRegistered = REGISTERED
                            setCommercial()
                        Else
                            MessageBox.Show(Me, "登録に失敗しました。恐れ入りますが info@vendor.example 宛にメールでご連絡ください。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            license.key = ""
                        End If
                    End If
                Case Else
                    MessageBox.Show(Me, "登録キーは32桁の英数字で、顧客激増 タウン検索とは別に発行されたものになります。" & vbNewLine & "ご確認の上、再度入力してください。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    license.key = ""
                    ' A refused key leaves the product as it was, as the free registration does.
                    license.productId = nLastProductId
            End Select
            setTitle(license.productId)
            enablePanel()
        Else
            tbKey.Enabled = True
            btnRegistUser.Text = "有料版登録(&R)"
            btnRegistUser.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Errors are swallowed, which covers slots that are still Nothing before bwStartup has built
    ''' the clients.
    ''' </summary>
    Private Sub setCommercial()
        Try
            For i As Integer = 0 To wcWebClient.Length() - 1
                wcWebClient(i).setCommercial(True)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Grows the control in 20 steps from 1x1 to its full size while its right and bottom edges
    ''' stay put: a 200x100 panel is 50x25 at step 5, moved right by 150 and down by 75. obj is
    ''' late-bound, so any control with Size and Location works.
    ''' </summary>
    Public Sub smoothOpen(ByVal obj)
        Dim sOriginalSize As Size = obj.Size
        Dim pOriginalLocation As Point = obj.Location
        obj.Width = 1
        obj.height = 1
        obj.Visible = True
        For i As Integer = 1 To 20
            obj.Width = sOriginalSize.Width / 20 * i
            obj.Height = sOriginalSize.Height / 20 * i
            obj.Location = New Point(pOriginalLocation.X + sOriginalSize.Width - obj.Width, pOriginalLocation.Y + sOriginalSize.Height - obj.Height)
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Shrinks in the reverse order, then hides the control and restores its size and location for
    ''' the next smoothOpen.
    ''' </summary>
    Public Sub smoothClose(ByVal obj)
        Dim sOriginalSize As Size = obj.Size
        Dim pOriginalLocation As Point = obj.Location
        For i As Integer = 20 To 1 Step -1
            obj.Width = sOriginalSize.Width / 20 * i
            obj.Height = sOriginalSize.Height / 20 * i
            obj.Location = New Point(pOriginalLocation.X + sOriginalSize.Width - obj.Width, pOriginalLocation.Y + sOriginalSize.Height - obj.Height)
            Application.DoEvents()
        Next
        obj.Visible = False
        obj.Width = sOriginalSize.Width
        obj.height = sOriginalSize.Height
        obj.Location = pOriginalLocation

    End Sub

#End Region

    ''' <summary>
    ''' bDispPanel False ends a run: bIsWorking is cleared, which stops the loop in copyFile2Mdb and
    ''' lets tmTimer2 finish, and btnExit is enabled. True follows the registration panel and only
    ''' re-enables btnExec. Both restore the start and exit captions that the button handlers
    ''' dispatch on.
    ''' </summary>
    Private Sub enableForm(Optional ByVal bDispPanel As Boolean = False)
        If Not bDispPanel Then
            bIsWorking = False
            btnExit.Enabled = True
            Me.Cursor = System.Windows.Forms.Cursors.Default
        Else
            btnExec.Enabled = True
        End If

        ' The mail option stays disabled for unregistered users.
        If nRegistered = REGISTERED Then chkGetMail.Enabled = True

        chkDouble.Enabled = True
        tbarRate.Enabled = True
        listBoxFiles.Enabled = True
        chkDelDupe.Enabled = (cmbFormat.SelectedIndex = 0)
        llbDelDupe.Enabled = (cmbFormat.SelectedIndex = 0)
        rbToOneFile.Enabled = True
        rbToOriginal.Enabled = True
        btnExec.Text = "実行(&G)"
        btnExit.Text = "終了(&X)"
        btnReset.Enabled = True
        cmbFormat.Enabled = True
        btnOpen.Enabled = True

        Try
            ' Starts the message rotation again; the Try covers a call made before the rotator
            ' exists.
            llrLinkLabel.setInterval(10)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' bDispPanel False starts a run: the captions become stop and pause, which btnExec_Click and
    ''' btnExit_Click dispatch on, and the cursor shows waiting. True opens the registration panel
    ''' and only disables btnExec. The settings controls are locked in both cases, and the message
    ''' rotation is halted.
    ''' </summary>
    Private Sub disableForm(Optional ByVal bDispPanel As Boolean = False)
        If Not bDispPanel Then
            btnExec.Text = "中止(&S)"
            btnExit.Text = "ポーズ(&P)"
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Else
            btnExec.Enabled = False
        End If
        chkGetMail.Enabled = False
        listBoxFiles.Enabled = False
        chkDelDupe.Enabled = False
        llbDelDupe.Enabled = False
        rbToOneFile.Enabled = False
        rbToOriginal.Enabled = False
        btnReset.Enabled = False
        tbarRate.Enabled = False
        cmbFormat.Enabled = False
        btnExec.Cursor = System.Windows.Forms.Cursors.Arrow
        btnExit.Cursor = System.Windows.Forms.Cursors.Arrow
        btnOpen.Enabled = False
        chkDouble.Enabled = False
        Try
            If Not llrLinkLabel Is Nothing Then llrLinkLabel.setInterval(0)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlocks the registration panel, then locks what the current registration fixes. The paid
    ''' edition shows its key read-only, and a registered free edition shows its mail read-only. The
    ''' button for the held registration reads "再登録(&amp;R)", and its click unlocks the box again.
    ''' </summary>
    Private Sub enablePanel()
        btnRegistUser.Enabled = True
        btnRegistFree.Enabled = True
        tbKey.Enabled = True
        tbMail.Enabled = True
        llbClose.Enabled = True

        If Not nRegistered = NOT_REGISTERED Then
            If license.productId = MAX_ID_PRODUCT Then
                btnRegistFree.Enabled = False
                tbMail.Enabled = False
                tbKey.Text = license.key
                tbKey.Enabled = False
                btnRegistUser.Text = "再登録(&R)"
            Else
                btnRegistFree.Enabled = True
                tbMail.Text = license.mail
                tbMail.Enabled = False
                btnRegistFree.Text = "再登録(&R)"
            End If
        End If
    End Sub

    Private Sub disablePanel()
        btnRegistFree.Enabled = False
        btnRegistUser.Enabled = False
        tbMail.Enabled = False
        tbKey.Enabled = False
        llbClose.Enabled = False
    End Sub

    ''' <summary>
    ''' An exception with the generic unspecified-error text is retried silently after 2 seconds.
    ''' Any other exception stops both timers and asks Retry or Cancel; callers restart the timers
    ''' on Retry and decide what Cancel means.
    ''' </summary>
    Private Function errorMessage(ByVal ex As Exception) As DialogResult
        If ex.Message = "エラーを特定できません" Then
            Thread.Sleep(2000)
            Return DialogResult.Retry
        End If
        tmTimer1.Stop()
        tmTimer2.Stop()
        Return MessageBox.Show(Me, "以下のエラーが発生しました。" & vbNewLine & "お手数ですが info@vendor.exampleまでご連絡ください。" & vbNewLine & "（[キャンセル]ボタンをクリックするとプログラムが終了します）" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, "申し訳ございません", MessageBoxButtons.RetryCancel, MessageBoxIcon.Information)
    End Function

    ''' <summary>
    ''' Only the paid edition may keep the fast mode checked.
    ''' </summary>
    Private Sub chkDouble_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDouble.CheckedChanged
        If chkDouble.Checked Then
            If Not (nRegistered = REGISTERED AndAlso license.productId = MAX_ID_PRODUCT) Then
                MessageBox.Show(Me, "高速 5,000件/時検索は有料版のみご利用いただけます。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                chkDouble.Checked = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' With a size, builds size+1 clients with ids 0 to size, each opening a start page and shown,
    ''' so redimWebClient(11) gives 12. Without one, it disposes every client but the first and
    ''' shrinks the array to that one.
    ''' </summary>
    Private Sub redimWebClient(Optional ByVal size As Integer = 0)
        If 0 < size Then
            ReDim wcWebClient(size)
            For i As Integer = 0 To wcWebClient.Length() - 1
                If Not wcWebClient(i) Is Nothing Then
                    wcWebClient(i).Dispose()
                    wcWebClient(i) = Nothing
                End If
                wcWebClient(i) = New WebClientEx(i, GAP, license.productId = MAX_ID_PRODUCT AndAlso nRegistered = REGISTERED)
                wcWebClient(i).openUrl("http://www.vendor.example/53.html", True)
                wcWebClient(i).setVisible(True)
            Next
        Else
            For i As Integer = 1 To wcWebClient.Length() - 1
                If Not wcWebClient(i) Is Nothing Then
                    wcWebClient(i).Dispose()
                    wcWebClient(i) = Nothing
                End If
            Next
            ReDim Preserve wcWebClient(0)
        End If
    End Sub

    Private Sub llbCount_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbCount.LinkClicked
        MessageBox.Show(Me, "「顧客激増 FAX検索」では、1日の検索可能件数を50,000件としております" & vbNewLine & "（有料版の「3倍速モード」利用時のみ、この上限に達することがあります）。" & vbNewLine & vbNewLine & "このカウントは1回目の検索から24時間後にリセットされますが、カウントの" & vbNewLine & "保存に失敗した場合など、実際に検索した回数と表示とに差違が出る" & vbNewLine & "場合がありますことをご了承ください。", "検索数カウントについて", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Caps the rate by edition: unregistered users stay at 1 and registered free users at 5, while
    ''' the paid edition is limited only by the bar. The rate is the results count in makeUrl and
    ''' the timeout multiplier, so 0 is raised to 1. Example: an unregistered user dragging to 3
    ''' gets a message and the value 1.
    ''' </summary>
    Private Sub tbarRate_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbarRate.Scroll
        Select Case nRegistered
            Case NOT_REGISTERED
                If 1 < tbarRate.Value Then
                    MessageBox.Show(Me, "さらに高精度な検索は無料登録版・有料版のみご利用いただけます。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    tbarRate.Value = 1
                End If
            Case REGISTERED
                Select Case license.productId
                    Case MIN_ID_PRODUCT
                        If 5 < tbarRate.Value Then
                            MessageBox.Show(Me, "さらに高精度な検索は無料登録版・有料版のみご利用いただけます。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            tbarRate.Value = 5
                        End If
                    Case MAX_ID_PRODUCT
                End Select
        End Select

        license.rate = tbarRate.Value
        If license.rate = 0 Then license.rate = 1
    End Sub

    ''' <summary>
    ''' Queues ten searchOneRow work items on the thread pool, passing the loop index as state.
    ''' </summary>
    Private Sub queueSearchOneRow()
        For i As Integer = 0 To 9
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf searchOneRow, i)
        Next
    End Sub

    ''' <summary>
    ''' A single-row form of the tmTimer1 cycle for thread-pool use. It claims one queued row for
    ''' the task's client, counts the query and closes the connection. It then fetches the URL
    ''' synchronously with openUrl_SingleThread and writes the reply back on a new connection with
    ''' the same updates tmTimer1 uses. Statements run without a transaction, errors are swallowed,
    ''' and the finished count stays local.
    ''' </summary>
    Private Shared Sub searchOneRow(ByVal state As Object)
        Dim nRet As Integer
        Dim co As New System.Data.SQLite.SQLiteConnection
        Dim cm_call As New System.Data.SQLite.SQLiteCommand
        Dim cm_resp As New System.Data.SQLite.SQLiteCommand
        Dim cm As New System.Data.SQLite.SQLiteCommand
        Dim ti As TaskInfo = CType(state, TaskInfo)
        Dim idData As Integer
        Dim nCompBuff As Integer = 0
        Dim dr_br As SQLiteDataReader = Nothing
        Dim dr_tg As SQLiteDataReader = Nothing

        Try
            dbCommon.setDBObjects(co, cm_call, ti.sFileMdb)
            cm_resp = co.CreateCommand()
            cm = co.CreateCommand()
        Catch ex As Exception
            dbCommon.cleanUpDBObjects(co, cm)
            dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
            dbCommon.cleanUpDBObjects(co, cm_call, dr_br)
        End Try

        idData = 0
        Dim s As String = ""
        Try
            Try
                cm_resp.CommandText = "select id_data, url from t_data where status=1 and flag_save=1 and has_fax=0 limit 1"
                dr_tg = cm_resp.ExecuteReader()
                ' With nothing queued the task ends; Finally still closes the connection.
                If Not dr_tg.HasRows Then
                    Exit Sub
                End If
                dr_tg.Read()

                idData = dr_tg(0)
                s = dbCommon.getStringFromReader(dr_tg(1))
                dr_tg.Close()

                cm.CommandText = String.Format("update t_browser set status={0}, date_last_update='{1}' where id_browser={2}", 2, DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), ti.wcWebClient.idClient)
                cm.ExecuteNonQuery()
                cm.CommandText = String.Format("update t_data set id_browser={0}, status={1}, date_start='{2}' where id_data={3}", ti.wcWebClient.idClient, 2, DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), idData)
                cm.ExecuteNonQuery()
                ' Same daily counting as tmTimer1, on the license held by the task.
                If ti.license.startTime.AddHours(24).ToString("yyyy/MM/dd HH:mm:ss") < Now.ToString("yyyy/MM/dd HH:mm:ss") Then
                    ti.license.startTime = Now
                    ti.license.numOfQuery = 1
                Else
                    If s.IndexOf("http://api.search.yahoo.co.jp") = 0 Then
                        ti.license.numOfQuery += 1
                    End If
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
        Finally
            dbCommon.cleanUpDBObjects(co, cm)
            dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
            dbCommon.cleanUpDBObjects(co, cm_call, dr_br)
        End Try

        ' s is set only when a row was claimed.
        If Not s = "" Then
            dbCommon.setDBObjects(co, cm_call, ti.sFileMdb)
            cm_resp = co.CreateCommand()
            cm = co.CreateCommand()

            ti.wcWebClient.reset()
            ti.wcWebClient.openUrl_SingleThread(s + "+-npid=" + CStr(idData), True)
            If ti.wcWebClient.bIsLimitExceeded Then
                dbCommon.cleanUpDBObjects(co, cm)
                dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
                dbCommon.cleanUpDBObjects(co, cm_call, dr_br)
            End If

            Try
                Try
                    If ti.bGetMail AndAlso Not ti.wcWebClient.sMail = "" AndAlso ti.nRegistered = REGISTERED Then
                        cm_call.CommandText = "update t_data set fax=@fax, mail=@mail, status=3, date_complete=@date, date_last_update=@date where id_data=@id_data and status=2 and (mail='' or mail is NULL)"
                        cm_call.Parameters.Add(New SQLiteParameter("@fax", ti.wcWebClient.sFax))
                        cm_call.Parameters.Add(New SQLiteParameter("@mail", ti.wcWebClient.sMail))
                        cm_call.Parameters.Add(New SQLiteParameter("@date", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")))
                        cm_call.Parameters.Add(New SQLiteParameter("@id_data", ti.wcWebClient.idUrl))
                        nRet = cm_call.ExecuteNonQuery()
                        cm_call.Parameters.Clear()
                    Else
                        nRet = 0
                    End If

                    If nRet = 0 Then
                        cm_call.CommandText = "update t_data set fax=@fax, status=3, date_complete=@date, date_last_update=@date where id_data=@id_data and status=2"
                        cm_call.Parameters.Add(New SQLiteParameter("@fax", ti.wcWebClient.sFax))
                        cm_call.Parameters.Add(New SQLiteParameter("@date", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")))
                        cm_call.Parameters.Add(New SQLiteParameter("@id_data", ti.wcWebClient.idUrl))
                        nRet = cm_call.ExecuteNonQuery()
                        cm_call.Parameters.Clear()
                    End If

                    If 0 < nRet Then
                        cm_call.CommandText = "update t_data set shop_url=@shop_url, date_last_update=@date_last_update where id_data=@id_data and (shop_url='' or shop_url is NULL)"
                        cm_call.Parameters.Add(New SQLiteParameter("@shop_url", ti.wcWebClient.sUrl))
                        cm_call.Parameters.Add(New SQLiteParameter("@date_last_update", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")))
                        cm_call.Parameters.Add(New SQLiteParameter("@id_data", ti.wcWebClient.idUrl))
                        cm_call.ExecuteNonQuery()
                        cm_call.Parameters.Clear()
                    End If
                    nCompBuff += nRet

                    If ti.wcWebClient.getUrl.IndexOf("http://203.0.113.10") = 0 AndAlso ti.wcWebClient.sFax = "" AndAlso Not ti.wcWebClient.sNextUrl = "" Then
                        cm_call.CommandText = "update t_data set url=@url, status=1, date_last_update=@date where id_data=@id_data"
                        cm_call.Parameters.Add(New SQLiteParameter("@url", ti.wcWebClient.sNextUrl))
                        cm_call.Parameters.Add(New SQLiteParameter("@date", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")))
                        cm_call.Parameters.Add(New SQLiteParameter("@id_data", ti.wcWebClient.idUrl))
                        cm_call.ExecuteNonQuery()
                        cm_call.Parameters.Clear()
                        nCompBuff -= nRet
                    End If

                    ' Reaching this point sets the client idle; the 30-completion rule of tmTimer1
                    ' does not apply here.
                    cm_call.CommandText = String.Format("update t_browser set status=1, date_last_update='{0}' where id_browser={1}", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), ti.wcWebClient.idClient)
                    cm_call.ExecuteNonQuery()

                Catch ex As Exception
                    dbCommon.cleanUpDBObjects(co, cm)
                    dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
                    dbCommon.cleanUpDBObjects(co, cm_call, dr_br)
                End Try

            Catch ex As Exception
                dbCommon.cleanUpDBObjects(co, cm)
                dbCommon.cleanUpDBObjects(co, cm_resp, dr_tg)
                dbCommon.cleanUpDBObjects(co, cm_call, dr_br)
            End Try
        End If

        System.GC.Collect()
    End Sub
End Class
