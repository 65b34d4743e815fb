' Loads the CSV or text files dropped on the list into the SQLite table t_data, removes rows that
' share the checked key columns, and writes the remaining rows back out as quoted CSV. The output
' goes either into one chosen file or into one file per source in a chosen folder. btnExec_Click
' drives the run: copyFile2Mdb fills t_data and counts rows in nTarget, cleanData merges each
' group of duplicates into one row whose flag_save is 1, and saveDataToFileSQLite writes the rows
' with flag_save=1. Form fields carry state between these steps: bStop asks loops to end,
' bIsWorking and nPercent drive the progress bar, and sFileMdb, set in DelDupeForm_Shown, is the
' database path every method opens. When started with /town or /gf the form only runs cleanData on
' that shared database and exits, and with no key column checked the files are just concatenated.
Option Explicit On

Imports System.Drawing.Printing
Imports System.ComponentModel
Imports System.Threading
Imports LumenWorks.Framework.IO.Csv
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Data
Imports System.Data.SQLite
Imports System.Net

Public Class DelDupeForm
    ' 変数定義
    Dim nPercent As Integer = 0 ' 進捗率
    ''' <summary>
    ''' Set by the Stop click, by Exit and by Abort or Cancel in error dialogs, read at the top of
    ''' each record in copyFile2Mdb, and cleared again at the end of btnExec_Click.
    ''' </summary>
    Dim bStop As Boolean = False ' 実行を中止するかを表すフラグ
    ''' <summary>
    ''' True only during the database path of btnExec_Click. While it is False the timer resets the
    ''' bar to 0 and stops itself, and the row loop in copyFile2Mdb ends when it turns False.
    ''' </summary>
    Dim bIsWorking As Boolean = False ' 処理中かを表すフラグ
    ''' <summary>
    ''' After saving, this holds the written path: one entry in one-file mode, or one entry per
    ''' source file, combined with the chosen folder, in per-file mode.
    ''' </summary>
    Dim asFileChecked As String() ' 処理されたファイル名
    Dim bContainFax As Boolean = True ' FAXを含む条件を指定されている場合Trueになる
    ''' <summary>
    ''' Running count of rows inserted into t_data across all files of a run. copyFile2Mdb puts it
    ''' back to its value before a file when that file is rolled back. A value of 0 after reading
    ''' skips cleaning and output, and -1 ends the read loop.
    ''' </summary>
    Dim nTarget As Integer = 0
    Dim llrLinkLabel As LinkedLabelRotate

    Dim bDontRemove As Boolean = False
    ''' <summary>
    ''' Set in DelDupeForm_Shown for the /town and /gf switches. btnExec_Click then only cleans the
    ''' shared database and exits, and the template copy into sFileMdb is skipped so the data placed
    ''' there by the caller is kept.
    ''' </summary>
    Dim bIsCalledGetFax As Boolean = False ' kgget.exe などから呼ばれたかを表すフラグ
    ''' <summary>
    ''' Path of the SQLite file that copyFile2Mdb, cleanData and saveDataToFileSQLite all open. It
    ''' is always inside the temp folder, and its name depends on the command-line switch.
    ''' </summary>
    Dim sFileMdb As String = "" ' kgget.exe と共有するデータベースファイル名
    Dim msSetting As New MySettings
    Dim muiManipulateUserInfo As UserInfo.ManipulateUserInfo

    ' ウィンドウが表示されたときの処理
    Private Sub DelDupeForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' 初期フォームをセット
        muiManipulateUserInfo = New UserInfo.ManipulateUserInfo(msSetting, msSetting.GetType(), ".dd.bin")
        ' When both toOriginal and delAllDupe are False in the stored settings, a fixed default is
        ' forced before the controls are filled: one output file, name and address as the key, and
        ' deletion across all files.
        If Not msSetting.toOriginal AndAlso Not msSetting.delAllDupe Then
            msSetting.toOneFile = True
            msSetting.name = True
            msSetting.address = True
            msSetting.delAllDupe = True
        End If
        chkName.Checked = msSetting.name
        chkAddress.Checked = msSetting.address
        chkTel.Checked = msSetting.tel
        chkFax.Checked = msSetting.fax
        chkMail.Checked = msSetting.mail
        rbToOneFile.Checked = msSetting.toOneFile
        rbToOriginal.Checked = msSetting.toOriginal
        chkDelAllDupe.Checked = msSetting.delAllDupe

        lblVersion.Text = "Ver." & Application.ProductVersion

        ' Assigning the index raises cmbFormat_SelectedIndexChanged, which for index 0 enables all
        ' five key check boxes.
        cmbFormat.SelectedIndex = 0 ' 既定値（タウン検索）をセット
        ' This is a foreground thread, so the process stays alive until ThreadMethod returns.
        ' llrLinkLabel is assigned on this thread and can still be Nothing while the form is
        ' already in use; its users check for that.
        Dim oThread As New Thread(AddressOf ThreadMethod) ' ネット上の設定ファイルを読み込む別スレッドを開始
        oThread.Start()
    End Sub

    ' フォームが表示し終わった後、kgget.exeからコマンドラインで実行されていないかチェック
    Private Sub DelDupeForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Detaching the handler keeps the command-line check from running a second time.
        RemoveHandler Me.Shown, AddressOf DelDupeForm_Shown
        sFileMdb = ""

        ' Element 0 is the program path, so a length above 1 means at least one argument was
        ' passed.
        Dim asArgs As String() = Environment.GetCommandLineArgs
        If 1 < asArgs.Length Then
            ' These two items are messages, not paths. The list is disabled so nothing can be
            ' dropped on them, and in called mode btnExec_Click exits before it would read the
            ' list as files.
            listBoxFiles.Items.Add("") ' 軽微なエラーが出て都合がよいため追加する
            listBoxFiles.Items.Add("　重複とみなす条件を指定して「実行」ボタンをクリックしてください")
            listBoxFiles.Enabled = False
            btnReset.Enabled = False
            cmbFormat.Enabled = False
            rbToOneFile.Enabled = False
            rbToOriginal.Enabled = False
            chkDelAllDupe.Enabled = False

            ' Only the first argument is examined. It is lowercased, so "/TOWN" matches too, and
            ' any other value clears the messages and re-enables the form.
            Select Case asArgs(1).ToLower
                Case "/town"
                    bIsCalledGetFax = True
                    ' The database path is fixed per switch, so the calling program and this form
                    ' meet on the same file name in the temp folder.
                    sFileMdb = Path.GetTempPath() & "~DE626D.tmp"
                    MessageBox.Show(Me, "重複とみなす条件を指定して「実行」ボタンをクリックしてください。" & ControlChars.CrLf & _
                        "処理が終わると自動的にプログラムは終了します。「顧客激増 タウン検索」はそれまで終了しないでください。", _
                        "操作の確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case "/gf"
                    bIsCalledGetFax = True
                    sFileMdb = Path.GetTempPath() & "kggf3.tmp"
                    MessageBox.Show(Me, "重複とみなす条件を指定して「実行」ボタンをクリックしてください。" & ControlChars.CrLf & _
                        "処理が終わると自動的にプログラムは終了します。「顧客激増 FAX検索」はそれまで終了しないでください。", _
                        "操作の確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case Else
                    listBoxFiles.Items.Clear() ' kggf3.exe からの指示ではない場合、軽微なエラーメッセージをクリア
                    enableForm()
            End Select
        End If
        ' Without a recognised switch a private temp file is used; btnExec_Click copies the
        ' template database over it before each run.
        If sFileMdb = "" Then   ' デバッグじや kggf3.exe 以外から呼ばれたとき
            sFileMdb = Path.GetTempPath() & "kgdd.tmp"
        End If
    End Sub

    ' リンクラベルの初期設定
    ' ※初期設定のみなので、後は真っ白な表示になる事により、何かエラーが起きても大丈夫にしたため、
    '   この中で思いっきり例外を起こしてもよい
    Private Sub ThreadMethod()
        ' Runs on the start-up worker thread. getWebException is checked right after construction,
        ' and only when it returns Nothing are the label's timers started (5000 then a period of
        ' 7000); otherwise the error message and status are shown.
        llrLinkLabel = New LinkedLabelRotate(llbMessage, 3, 0, _
            "設定ファイルの読み込み中")
        Dim wexLastError As WebException = llrLinkLabel.getWebException()
        If wexLastError Is Nothing Then
            llrLinkLabel.startTimer(5000, 0)
            llrLinkLabel.resetPeriod(7000)
        Else
            MessageBox.Show(Me, "以下のエラーが発生しました。" & ControlChars.CrLf & ControlChars.CrLf & _
                wexLastError.Message & ControlChars.CrLf & "（ステータスコードは" & _
                wexLastError.Status & "です）" & ControlChars.CrLf & ControlChars.CrLf & _
                "何度再起動しても同じエラーが発生する場合、このエラーメッセージを support@vendor.example 宛にご連絡ください。", _
                "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ' 「元のファイルに反映する」がチェックされたとき、
    ' 他のファイルと統合するかのオプションを選択不可にする
    Private Sub rbToOriginal_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbToOriginal.CheckedChanged
        ' The delete-across-files option matters only for per-file output, because
        ' getDupeCondition adds filename to the key only when rbToOriginal is checked and
        ' chkDelAllDupe is not.
        chkDelAllDupe.Enabled = rbToOriginal.Checked
    End Sub

    ' リセットをクリックした時の処理（ファイル一覧をクリア）
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ' Only the list of files is cleared; the database file and the stored settings are left as
        ' they are.
        listBoxFiles.Items.Clear()
    End Sub

    ' 実行をクリックした時の処理（重複削除処理を実行）
    Private Sub btnExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExec.Click
        Dim sFilenameToSave As String = ""
        Dim bAppend As Boolean
        Dim swCount As StopWatch
        Dim nProcessed As Integer = 0
        Dim nTotal As Integer = 0
        Dim nResult As Integer
        Dim nIndex As Integer = 0

        ' One button serves as Exec and Stop: disableForm changes its text, so any click while the
        ' text differs from the Exec label only raises bStop. Running loops notice it through
        ' their Application.DoEvents calls.
        If "実行(&G)" <> btnExec.Text Then
            bStop = True
            Return
        End If
        disableForm()
        ' In called mode cleanData runs only when at least one key is checked, because with none
        ' getDupeCondition returns "" and the group by clause would be empty. The program exits
        ' either way.
        If bIsCalledGetFax Then
            stStatus.Text = " 重複チェック中です..."
            If chkName.Checked OrElse chkAddress.Checked OrElse chkTel.Checked OrElse _
                chkFax.Checked OrElse chkMail.Checked Then
                cleanData()
            End If
            Application.Exit()
            Return  ' 以後の処理は行わない
        End If

        If 0 < listBoxFiles.Items.Count Then
            ' まとめる場合
            If Not chkName.Checked AndAlso _
                Not chkAddress.Checked AndAlso _
                Not chkTel.Checked AndAlso _
                Not chkFax.Checked AndAlso _
                Not chkMail.Checked Then
                swCount = New StopWatch("ALL")
                If rbToOneFile.Checked Then
                    ' The last dropped file is offered as the default name. setFilenameForSaving
                    ' returns DialogResult.OK only when a name was chosen.
                    sFilenameToSave = CStr(listBoxFiles.Items(listBoxFiles.Items.Count - 1))
                    nResult = setFilenameForSaving(sFilenameToSave, bAppend)
                    If DialogResult.OK = nResult Then
                        Dim swReadData As New StopWatch("readData")
                        ' 各ファイルの内容をそのまま連結して保存する
                        Try
                            ' Sources are copied byte for byte in list order, so their encoding
                            ' and line endings are kept. An error stops the remaining copies and
                            ' shows errorMessage, whose answer is not used here.
                            Using fsOut As New FileStream(sFilenameToSave, If(bAppend, FileMode.Append, FileMode.Create), FileAccess.Write)
                                For Each sSource As String In listBoxFiles.Items
                                    Using fsIn As New FileStream(sSource, FileMode.Open, FileAccess.Read)
                                        fsIn.CopyTo(fsOut)
                                    End Using
                                Next
                            End Using
                        Catch ex As System.Exception
                            errorMessage(ex)
                        End Try
                        swReadData.stopCounter()
                    End If
                End If
            Else
                ' kggf3.exe から呼ばれていないなら、初期化は済ませていない
                If Not bIsCalledGetFax Then
                    ' Overwrites the temp database with the template beside the executable, so
                    ' each run starts from the template's content rather than from rows left by an
                    ' earlier run.
                    File.Copy( _
                        Path.GetDirectoryName(Application.ExecutablePath) & "\kgdd.bin", _
                        sFileMdb, True)
                End If
                ' bIsWorking is set before the timer starts, since a tick that sees it False
                ' resets the bar and disables the timer again.
                bIsWorking = True
                tmTimer1.Enabled = True

                swCount = New StopWatch("ALL")
                stStatus.Text = " ファイルを読み込み中です..."
                nTotal = listBoxFiles.Items.Count
                ' Stays 0 when no row is inserted, which later skips cleaning and output.
                nTarget = 0

                ' データ読み込み開始
                Dim swReadData As New StopWatch("readData")
                Dim oSQLiteConnection As New SQLiteConnection
                Dim oSQLiteCommand As New SQLiteCommand

                Try
                    oSQLiteConnection.ConnectionString = dbCommon.getConnectionString(sFileMdb)
                    oSQLiteConnection.Open()
                    oSQLiteCommand = oSQLiteConnection.CreateCommand
                Catch ex As System.Exception

                Finally
                    oSQLiteCommand.Dispose()
                    oSQLiteConnection.Close()
                    oSQLiteConnection.Dispose()
                End Try

                ' sFilenameToSave is reused as the loop variable, so after the loop it holds the
                ' last file's path. The single-file save dialog below offers that path as the
                ' default name.
                For Each sFilenameToSave In listBoxFiles.Items
                    ' For example, with 4 files the bar reads CInt(2 / 4 * 30) = 15 before the
                    ' third file.
                    nPercent = CInt(nProcessed / nTotal * 30)
                    copyFile2Mdb(sFilenameToSave)
                    ' A value of -1 ends reading early and is reset to 0, so the check below skips
                    ' cleaning and output.
                    If -1 = nTarget Then
                        nTarget = 0
                        Exit For
                    End If
                    nProcessed = nProcessed + 1
                    ' Lets the Stop click and the timer run between files.
                    Application.DoEvents()
                Next
                swReadData.stopCounter()

                ' bStop is not checked here. After a stop, the rows already committed are still
                ' cleaned and offered for saving, while each remaining file adds no rows because
                ' its row loop exits at the first record.
                If 0 <> nTarget Then
                    ' ここに重複チェックの処理など
                    stStatus.Text = " 重複チェック中です..."
                    Dim swCleanData As New StopWatch("cleanData")
                    cleanData()
                    swCleanData.stopCounter()

                    stStatus.Text = " 結果を出力しています..."
                    Dim swSaveData As New StopWatch("saveData")
                    nProcessed = 0
                    If rbToOneFile.Checked Then
                        ' 1つのファイルにまとめる場合
                        nResult = setFilenameForSaving(sFilenameToSave, bAppend)
                        If DialogResult.OK = nResult Then
                            saveDataToFileSQLite(sFilenameToSave, bAppend, False)
                            ReDim asFileChecked(0)
                            asFileChecked(0) = sFilenameToSave
                        End If
                    Else
                        ' 元のファイルに付加する場合
                        FolderBrowserDialog1.Description = _
                            "保存先フォルダ" & ControlChars.CrLf & _
                            "（元のファイルと同じフォルダを指定した場合、ファイルは上書きされます）"
                        ' The folder dialog opens at the first file's folder; choosing that folder
                        ' makes each output replace its source file.
                        FolderBrowserDialog1.SelectedPath = _
                            Path.GetDirectoryName(CStr(listBoxFiles.Items(0)))
                        nResult = FolderBrowserDialog1.ShowDialog(Me)
                        Dim sDirectoryToSave As String = FolderBrowserDialog1.SelectedPath
                        If DialogResult.OK = nResult Then
                            ReDim asFileChecked(listBoxFiles.Items.Count - 1)
                            For Each sFilenameToSave In listBoxFiles.Items
                                ' For example, with 4 files the bar reads CInt(80 + 2 / 4 * 18) =
                                ' 89 while the third file is written.
                                nPercent = CInt(80 + nProcessed / nTotal * 18)
                                ' bOnlyThisFile True restricts output to rows whose filename
                                ' column equals this source path, so each source gets back only
                                ' its own surviving rows. bAppend False replaces an existing file
                                ' of that name in the folder.
                                saveDataToFileSQLite(sFilenameToSave, sDirectoryToSave, False, True)
                                asFileChecked(nIndex) = _
                                    Path.Combine(sDirectoryToSave, Path.GetFileName(sFilenameToSave))
                                nIndex = nIndex + 1
                                nProcessed = nProcessed + 1
                                Application.DoEvents()
                            Next
                        End If
                    End If
                End If
            End If
            nPercent = 100

            If bStop Then
                stStatus.Text = " 中断しました"
            Else
                stStatus.Text = " 完了しました"
            End If
            ' With bIsWorking False, the next timer tick resets the bar to 0 and disables the
            ' timer.
            bStop = False
            bIsWorking = False
            swCount.stopCounter()
        Else
            stStatus.Text = " ファイルをドロップして下さい"
        End If
        ' Runs after a finished, stopped or empty run alike, restoring the Exec label and the
        ' controls.
        enableForm()
    End Sub

    ' 終了ボタンをクリックされたときの処理
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        ' bStop is raised before exiting so that loops still running notice it when they next
        ' check.
        bStop = True
        Application.Exit()
    End Sub

    ' 進行状況を表すプログレスバーを動かす
    ' （実際はファイル数による進捗率を秒数による進捗率に偽装している）
    Private Sub tmTimer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmTimer1.Tick
        ' Each tick copies nPercent to the bar. The percentages only change between files, so the
        ' bar moves in steps rather than smoothly.
        If Not bIsWorking Then  ' 処理が完了しているとき、
            tmTimer1.Enabled = False    ' 進捗率がまた戻ってしまう事のないようにタイマーを止める
            nPercent = 0
        ElseIf 99 < nPercent Then
            nPercent = 100
        End If
        pbProgress.Value = nPercent
    End Sub

    ' リンクラベルがクリックされた時の処理（Webページを開く）
    Private Sub llbMessage_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbMessage.LinkClicked
        llbMessage.LinkVisited = True
        ' The start-up thread may not have made llrLinkLabel yet.
        If Not llrLinkLabel Is Nothing Then llrLinkLabel.clickLabel(CStr(e.Link.LinkData))
    End Sub

    ' ファイルの中身を1行ずつSQLiteに書く
    Private Function copyFile2Mdb(ByVal sFilename As String) As Boolean
        Dim oReader As CsvReader = Nothing
        Try
            ' False tells the reader there is no header row, so the first line is treated as data.
            oReader = New CsvReader( _
                New System.IO.StreamReader( _
                sFilename, Encoding.GetEncoding("Shift_JIS")), False)
            ' ReplaceByEmpty makes a missing field read as "" instead of raising an error. With
            ' SupportsMultiline False a quoted field cannot span lines.
            oReader.MissingFieldAction = MissingFieldAction.ReplaceByEmpty
            oReader.SupportsMultiline = False
        Catch ex As System.Exception
            ' The lock is recognised by searching the exception text, so this branch depends on
            ' the message being in that language. Retry calls this function again, Ignore skips
            ' the file, and Abort sets bStop.
            If -1 < ex.Message.IndexOf("ほかのユーザーが排他的に開いているか") Then
                Select Case MessageBox.Show(Me, sFilename & _
                    "が Excelなどで使用中の可能性があります。" & ControlChars.Lf & _
                    "使用中のファイルを閉じて[再試行]ボタンをクリックしてください。" & ControlChars.Lf & _
                    "[無視]ボタンをクリックするとこのファイルを読み飛ばします。", _
                    "リストの読み込みに失敗しました", _
                    MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Warning)
                    Case DialogResult.Abort
                        bStop = True
                        Return False
                    Case DialogResult.Retry
                        Return copyFile2Mdb(sFilename)
                    Case DialogResult.Ignore
                        Return False
                End Select
            End If
            ' 読み込みに失敗した場合の例外処理
            bStop = (errorMessage(ex) = DialogResult.Cancel)
            If Not bStop Then
                Return copyFile2Mdb(sFilename)
            Else
                Return False
            End If
        End Try

        Dim oSQLiteConnection As New SQLiteConnection
        Dim oSQLiteCommand As New SQLiteCommand
        ' setDBObjects must leave the connection open, since a transaction is begun on it below.
        dbCommon.setDBObjects(oSQLiteConnection, oSQLiteCommand, sFileMdb, Nothing)

        ' The named parameters are added once with empty values and reassigned for every record,
        ' so one statement text serves the whole file.
        oSQLiteCommand.CommandText = _
            "insert into t_data (name, tel, denryaku, fax, zip, " & _
            "address, itp_url, shop_url, mail, comment, genre, " & _
            "MapURL, others, filename, flag_save, url, status, " & _
            "has_fax, date_insert) values (" & _
            "@name, @tel, @denryaku, @fax, @zip, " & _
            "@address, @itp_url, @shop_url, @mail, @comment, @genre, " & _
            "@MapURL, @others, @filename, @flag_save, @url, @status, " & _
            "@has_fax, @date_insert)"
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@name", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@tel", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@denryaku", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@fax", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@zip", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@address", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@itp_url", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@shop_url", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@mail", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@comment", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@genre", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@MapURL", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@others", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@filename", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@flag_save", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@url", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@status", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@has_fax", ""))
        oSQLiteCommand.Parameters.Add(New SQLiteParameter("@date_insert", ""))

        Dim sTel As String = ""
        Dim sDenryaku As String = ""
        Dim sFax As String = ""
        Dim sHasFax As String
        Dim sName As String = ""
        Dim sZip As String = ""
        Dim sAddress As String = ""
        Dim sItp_url As String = ""
        Dim sShop_url As String = ""
        Dim sMail As String = ""
        Dim sComment As String = ""
        Dim sGenre As String = ""
        Dim sMapURL As String = ""
        Dim sOthers As String = ""
        Dim sURL As String = ""
        ' Counts records for the error messages; a record whose mapping failed is counted too.
        Dim nLineRead As Integer = 0

        ' One transaction per file, so all rows of a file are committed together at the end. An
        ' exception outside the per-row handlers rolls back every row of that file, takes them out
        ' of nTarget again and shows the error: Retry reads the file again, Cancel stops the run
        ' and returns False.
        Dim nTargetBefore As Integer = nTarget
        Dim tranInsert As SQLiteTransaction = oSQLiteConnection.BeginTransaction
        Try
            Do While oReader.ReadNextRecord
                nLineRead = nLineRead + 1
                ' Every field is reset per record, so a short record never inherits values from
                ' the record before it.
                sName = ""
                sTel = ""
                sDenryaku = ""
                sFax = ""
                sZip = ""
                sAddress = ""
                sItp_url = ""
                sShop_url = ""
                sMail = ""
                sComment = ""
                sGenre = ""
                sMapURL = ""
                sOthers = ""
                sURL = ""
                sHasFax = "0"
                ' A record starts with status 1; the phone check below lowers it to 0.
                Dim nStatus As Integer = 1
                ' Checked before each record, so a stop from the button or from an error dialog
                ' ends this file after the current record, and the rows read so far are still
                ' committed.
                If bStop Then Exit Do

                ' Format 0 picks the column layout by field count: 2, 11, 12, or any other count.
                If cmbFormat.SelectedIndex = 0 Then ' 顧客激増 タウン検索
                    Try
                        Select Case oReader.FieldCount
                            Case 2
                                sName = oReader.Item(0)
                                sTel = oReader.Item(1)
                            ' In the 11-column layout one number column serves as phone or fax,
                            ' chosen by the value in column 2.
                            Case 11 ' 名前,番号,電略,郵便番号,住所,ITPURL,ショップURL,EMAIL,コメント,ジャンル,地図URL
                                sName = oReader.Item(0)
                                sDenryaku = oReader.Item(2)
                                sZip = oReader.Item(3)
                                sAddress = oReader.Item(4)
                                sItp_url = oReader.Item(5)
                                sShop_url = oReader.Item(6)
                                sMail = oReader.Item(7)
                                sComment = oReader.Item(8)
                                sGenre = oReader.Item(9)
                                sMapURL = oReader.Item(10)
                                ' For example, when column 2 holds one of the shared-line values
                                ' the number goes into both tel and fax, so has_fax becomes 1
                                ' below. An empty column 2 keeps the number as tel only.
                                If "" = sDenryaku Then
                                    sTel = oReader.Item(1)
                                    sFax = ""
                                Else
                                    Select Case sDenryaku
                                        Case "FAX専用", "ファックス専用"    ' 電話番号は無い
                                            sTel = ""
                                            sFax = oReader.Item(1)
                                        Case "FAX兼用", "ファックス兼用"    ' 同じ番号が使える
                                            sTel = oReader.Item(1)
                                            sFax = oReader.Item(1)
                                        Case Else   ' 電話番号のみ
                                            sTel = oReader.Item(1)
                                            sFax = ""
                                    End Select
                                End If
                            Case 12 ' 名前,電話番号,電略,FAX,郵便番号,住所,ITPURL,ショップURL,EMAIL,コメント,ジャンル,地図URL
                                sName = oReader.Item(0)
                                sTel = oReader.Item(1)
                                sDenryaku = oReader.Item(2)
                                sFax = oReader.Item(3)
                                sZip = oReader.Item(4)
                                sAddress = oReader.Item(5)
                                sItp_url = oReader.Item(6)
                                sShop_url = oReader.Item(7)
                                sMail = oReader.Item(8)
                                sComment = oReader.Item(9)
                                sGenre = oReader.Item(10)
                                sMapURL = oReader.Item(11)
                            ' Since 11 and 12 are handled above, the first test here holds only
                            ' for 13 or more fields. Columns 0 to 11 then map as in the 12-column
                            ' layout and columns 12 onward are joined into others; for example, 14
                            ' fields give field 12, a tab, then field 13. With 1 or 3 to 10 fields
                            ' nothing is mapped, so the row is stored with empty values and status
                            ' 0.
                            Case Else
                                If 10 < oReader.FieldCount Then
                                    ' 通常の列に無い情報を含んでいる
                                    sName = oReader.Item(0)
                                    sTel = oReader.Item(1)
                                    sDenryaku = oReader.Item(2)
                                    sFax = oReader.Item(3)
                                    sZip = oReader.Item(4)
                                    sAddress = oReader.Item(5)
                                    sItp_url = oReader.Item(6)
                                    sShop_url = oReader.Item(7)
                                    sMail = oReader.Item(8)
                                    sComment = oReader.Item(9)
                                    sGenre = oReader.Item(10)
                                    sMapURL = oReader.Item(11)
                                End If
                                If 11 < oReader.FieldCount Then
                                    Dim sbOthers As New StringBuilder
                                    For nCnt As Integer = 12 To oReader.FieldCount - 1
                                        sbOthers.Append(oReader.Item(nCnt) & ControlChars.Tab)
                                    Next
                                    ' TrimEnd drops every trailing tab, so empty last fields also
                                    ' vanish: fields "a", "" and "" give just "a".
                                    sOthers = sbOthers.ToString().TrimEnd(ControlChars.Tab)
                                End If
                        End Select
                    Catch ex As System.Exception
                        ' On Yes, execution falls through to the insert below with the fields
                        ' assigned before the failure. On No, bStop is set and the loop ends, and
                        ' the rows read so far are committed.
                        If Windows.Forms.DialogResult.No = MessageBox.Show(Me, sFilename & "の" & _
                            String.Format("{0:#,##}", nLineRead) & "行目の読み込み中にエラーが発生しました。" & ControlChars.CrLf & _
                            "データが抜けているなど、他の行と異なるフォーマットになっていないかご確認ください。" & _
                            ControlChars.CrLf & ControlChars.CrLf & _
                            "この行を読み飛ばしますか？（「はい」→無視して次の行を読みます：「いいえ」→検索を中止します）", _
                            "申し訳ございません", MessageBoxButtons.YesNo, MessageBoxIcon.Error) Then
                            bStop = True
                            Exit Do
                        End If
                    End Try
                ElseIf cmbFormat.SelectedIndex = 1 Then
                    Try
                        sName = oReader.Item(0) '　名前,電話番号
                        sTel = oReader.Item(1)
                        If 2 < oReader.FieldCount Then
                            Dim sbOthers As New StringBuilder
                            For nCnt As Integer = 2 To oReader.FieldCount - 1
                                sbOthers.Append(oReader.Item(nCnt) & ControlChars.Tab)
                            Next
                            sMapURL = sbOthers.ToString().TrimEnd(ControlChars.Tab)
                        End If
                    Catch ex As System.Exception
                        If Windows.Forms.DialogResult.No = MessageBox.Show(Me, sFilename & "の" & _
                            String.Format("{0:#,##}", nLineRead) & "行目の読み込み中にエラーが発生しました。" & ControlChars.CrLf & _
                            "データが抜けているなど、他の行と異なるフォーマットになっていないかご確認ください。" & _
                            ControlChars.CrLf & ControlChars.CrLf & _
                            "この行を読み飛ばしますか？（「はい」→無視して次の行を読みます：「いいえ」→検索を中止します）", _
                            "申し訳ございません", MessageBoxButtons.YesNo, MessageBoxIcon.Error) Then
                            bStop = True
                            Exit Do
                        End If
                    End Try

                Else
                    ' Format 2: phone only in column 0, with any further columns tab-joined into
                    ' MapURL.
                    Try
                        sTel = oReader.Item(0) ' 電話番号
                        If 1 < oReader.FieldCount Then
                            Dim sbOthers As New StringBuilder
                            For nCnt As Integer = 1 To oReader.FieldCount - 1
                                sbOthers.Append(oReader.Item(nCnt) & ControlChars.Tab)
                            Next
                            sMapURL = sbOthers.ToString().TrimEnd(ControlChars.Tab)
                        End If
                    Catch ex As System.Exception
                        If Windows.Forms.DialogResult.No = MessageBox.Show(Me, sFilename & "の" & _
                            String.Format("{0:#,##}", nLineRead) & "行目の読み込み中にエラーが発生しました。" & ControlChars.CrLf & _
                            "データが抜けているなど、他の行と異なるフォーマットになっていないかご確認ください。" & _
                            ControlChars.CrLf & ControlChars.CrLf & _
                            "この行を読み飛ばしますか？（「はい」→無視して次の行を読みます：「いいえ」→検索を中止します）", _
                            "申し訳ございません", MessageBoxButtons.YesNo, MessageBoxIcon.Error) Then
                            bStop = True
                            Exit Do
                        End If
                    End Try
                End If
                If "" <> sGenre Then
                    ' Single quotes are stripped from the genre text before it is stored.
                    sGenre = sGenre.Replace("'", "")
                End If
                ' Any non-empty fax marks has_fax as "1". Fax and tel are cut to 14 characters,
                ' the width t_tmp declares for both columns.
                If "" <> sFax Then
                    sHasFax = "1"
                    If 14 < sFax.Length Then
                        sFax = sFax.Substring(0, 14)
                    End If
                End If
                ' The test runs on the full value before cutting. For example, "03-1234-5678"
                ' becomes "0312345678", which is numeric and keeps status 1, while "" or
                ' "03(1234)5678" gives status 0.
                If Not IsNumeric(sTel.Replace("-", "")) Then
                    nStatus = 0 ' 不適切
                End If
                If 14 < sTel.Length Then
                    sTel = sTel.Substring(0, 14)
                End If

                oSQLiteCommand.Parameters("@name").Value = sName
                oSQLiteCommand.Parameters("@tel").Value = sTel
                oSQLiteCommand.Parameters("@denryaku").Value = sDenryaku
                oSQLiteCommand.Parameters("@fax").Value = sFax
                oSQLiteCommand.Parameters("@zip").Value = sZip
                oSQLiteCommand.Parameters("@address").Value = sAddress
                oSQLiteCommand.Parameters("@itp_url").Value = sItp_url
                oSQLiteCommand.Parameters("@shop_url").Value = sShop_url
                oSQLiteCommand.Parameters("@mail").Value = sMail
                oSQLiteCommand.Parameters("@comment").Value = sComment
                oSQLiteCommand.Parameters("@genre").Value = sGenre
                oSQLiteCommand.Parameters("@MapURL").Value = sMapURL
                oSQLiteCommand.Parameters("@others").Value = sOthers
                oSQLiteCommand.Parameters("@filename").Value = sFilename
                ' Every inserted row starts with flag_save 1. cleanData later clears all flags and
                ' sets them again only on one row per duplicate group.
                oSQLiteCommand.Parameters("@flag_save").Value = 1
                oSQLiteCommand.Parameters("@url").Value = sURL
                oSQLiteCommand.Parameters("@status").Value = nStatus
                oSQLiteCommand.Parameters("@has_fax").Value = sHasFax
                oSQLiteCommand.Parameters("@date_insert").Value = _
                    DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")
                oSQLiteCommand.ExecuteNonQuery()
                ' The status shows the running total, for example " 読み込み中 (1,234件)" at 1234 rows.
                nTarget = nTarget + 1
                stStatus.Text = String.Format(" 読み込み中 ({0:#,##0}件)", nTarget)
                Application.DoEvents()
                ' Also ends the file when bIsWorking turns False while DoEvents lets other
                ' handlers run.
                If Not bIsWorking Then
                    Exit Do
                End If
            Loop
            tranInsert.Commit()
        Catch ex As System.Exception
            tranInsert.Rollback()
            nTarget = nTargetBefore
            bStop = (errorMessage(ex) = DialogResult.Cancel)
            If Not bStop Then
                Return copyFile2Mdb(sFilename)
            Else
                Return False
            End If
        Finally
            ' The reader and the database objects are released whether the transaction was
            ' committed or rolled back.
            tranInsert.Dispose()
            tranInsert = Nothing
            oReader.Dispose()
            dbCommon.cleanUpDBObjects(oSQLiteConnection, oSQLiteCommand)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Turns DBNull into ""; any other value is returned through VB's implicit conversion to
    ''' String.
    ''' </summary>
    Private Function getStringFromReader(ByVal obj As Object) As String
        If IsDBNull(obj) Then
            Return ""
        Else
            Return obj
        End If
    End Function

    ' SQLレベルでの重複削除
    Private Sub cleanData()
        Dim oSQLiteConnection As New SQLiteConnection
        Dim oSQLiteCommand As New SQLiteCommand
        Dim oSQLiteCommand2 As New SQLiteCommand
        Dim alFax As New ArrayList
        Dim row As ArrayList

        ' 0120のフォンライン番号と実番号を合わる、実番号が複数あったらそのフォンライン消し
        dbCommon.setDBObjects(oSQLiteConnection, oSQLiteCommand, sFileMdb, Nothing)
        oSQLiteCommand2.Connection = oSQLiteConnection
        Dim tran As SQLiteTransaction = oSQLiteConnection.BeginTransaction
        ' t_tmp is dropped and created again with its indexes in a single multi-statement command,
        ' so each run groups into an empty table.
        oSQLiteCommand.CommandText = "drop table t_tmp;" & _
            "create table t_tmp ( " & _
            "id_data int primary key, " & _
            "cnt integer, " & _
            "name varchar(1024), " & _
            "tel varchar(14), " & _
            "denryaku varchar(32), " & _
            "fax varchar(14), " & _
            "zip varchar(8), " & _
            "address varchar(512), " & _
            "itp_url varchar(512), " & _
            "shop_url varchar(512), " & _
            "mail varchar(128), " & _
            "comment varchar(512), " & _
            "genre varchar(6400), " & _
            "mapurl varchar(512), " & _
            "filename varchar(1024), " & _
            "others blob " & _
            ");" & _
            "create index i_tmp_address on t_tmp ( address );" & _
            "create index i_tmp_fax on t_tmp ( fax );" & _
            "create index i_tmp_mail on t_tmp ( mail );" & _
            "create index i_tmp_name on t_tmp ( name );" & _
            "create index i_tmp_tel on t_tmp ( tel );"
        oSQLiteCommand.ExecuteNonQuery()
        ' For example, with key "name,address", rows 3 and 7 with the same name and address and
        ' faxes "" and "0120…" give one t_tmp row with id_data 3, cnt 2 and the 0120 fax, because
        ' max prefers any non-empty text over "". The same holds column by column, so the merged
        ' row can combine values from different source rows, and denryaku becomes ''.
        oSQLiteCommand.CommandText = "insert into t_tmp " & _
            "select " & _
            "min(id_data) as id_data, " & _
            "count(*) as cnt, " & _
            "max(name) as name, " & _
            "max(tel) as tel, " & _
            "'' as denryaku, " & _
            "max(fax) as fax, " & _
            "max(zip) as zip, " & _
            "max(address) as address, " & _
            "max(itp_url) as itp_url, " & _
            "max(shop_url) as shop_url, " & _
            "max(mail) as mail, " & _
            "max(comment) as comment, " & _
            "len_max(genre) as genre, " & _
            "max(MapURL) as MapURL, " & _
            "max(filename) as filename, " & _
            "max(others) as others " & _
            "from t_data " & _
            "group by " & getDupeCondition()
        oSQLiteCommand.ExecuteNonQuery()
        ' t_tmp is committed before it is queried for free-dial fax numbers.
        tran.Commit()
        ' Joins t_tmp rows whose fax starts with 0120 to t_data rows with the same key values and
        ' a non-empty fax that does not start with 0120, keeping the largest such fax per key. The
        ' Replace turns "name,address" into "a.name,a.address" for the group by. When fax is
        ' itself a key no row can match, since b.fax must start with 0120 and a.fax must not.
        oSQLiteCommand.CommandText = _
            String.Format( _
                "select b.id_data as id_data, max(a.fax) from t_data as a, " & _
                "( select id_data, {0} from t_tmp where fax like '0120%' ) as b " & _
                "where {1} " & _
                "and a.fax not like '0120%' and a.fax<>'' " & _
                "group by {2};", _
                getDupeCondition(), getDupeEqualCondition(), _
                "a." & getDupeCondition().Replace(",", ",a."))
        ' The pairs are buffered in alFax and the reader is closed before the updates, because the
        ' same command object is reused for them.
        Dim dataReader As SQLiteDataReader = oSQLiteCommand.ExecuteReader
        Do While dataReader.Read
            row = New ArrayList
            row.Add(dataReader.Item(0))
            row.Add(dataReader.Item(1))
            alFax.Add(row)
        Loop
        dataReader.Close()
        oSQLiteCommand.CommandText = _
            "update t_tmp set fax=@fax where id_data=@id_data"
        oSQLiteCommand.Parameters.Clear()
        oSQLiteCommand.Parameters.Add("@id_data", DbType.Int32)
        oSQLiteCommand.Parameters.Add("@fax", DbType.String)
        tran = oSQLiteConnection.BeginTransaction
        For Each row In alFax
            oSQLiteCommand.Parameters(0).Value = row(0)
            oSQLiteCommand.Parameters(1).Value = row(1)
            oSQLiteCommand.ExecuteNonQuery()
        Next
        tran.Commit()

        ' A second command is used because oSQLiteCommand keeps a reader open on t_tmp while the
        ' rows of t_data are updated on the same connection.
        oSQLiteCommand2.CommandText = _
            "update t_data set " & _
            "name=@name, " & _
            "tel=@tel, " & _
            "denryaku=@denryaku, " & _
            "fax=@fax, " & _
            "zip=@zip, " & _
            "address=@address, " & _
            "itp_url=@itp_url, " & _
            "shop_url=@shop_url, " & _
            "mail=@mail, " & _
            "comment=@comment, " & _
            "genre=@genre, " & _
            "MapURL=@MapURL, " & _
            "flag_save=1 " & _
            "where id_data=@id_data"
        oSQLiteCommand2.Parameters.Clear()
        oSQLiteCommand2.Parameters.Add("@name", DbType.String)
        oSQLiteCommand2.Parameters.Add("@tel", DbType.String)
        oSQLiteCommand2.Parameters.Add("@denryaku", DbType.String)
        oSQLiteCommand2.Parameters.Add("@fax", DbType.String)
        oSQLiteCommand2.Parameters.Add("@zip", DbType.String)
        oSQLiteCommand2.Parameters.Add("@address", DbType.String)
        oSQLiteCommand2.Parameters.Add("@itp_url", DbType.String)
        oSQLiteCommand2.Parameters.Add("@shop_url", DbType.String)
        oSQLiteCommand2.Parameters.Add("@mail", DbType.String)
        oSQLiteCommand2.Parameters.Add("@comment", DbType.String)
        oSQLiteCommand2.Parameters.Add("@genre", DbType.String)
        oSQLiteCommand2.Parameters.Add("@MapURL", DbType.String)
        oSQLiteCommand2.Parameters.Add("@id_data", DbType.Int32)
        tran = oSQLiteConnection.BeginTransaction
        ' All flags are cleared inside the same transaction first. For example, after grouping ids
        ' 3 and 7, id 3 receives the merged values and flag 1, while id 7 keeps 0 and is skipped
        ' by saveDataToFileSQLite.
        oSQLiteCommand.CommandText = "update t_data set flag_save=0"
        oSQLiteCommand.ExecuteNonQuery()
        oSQLiteCommand.CommandText = _
            "select name, tel, denryaku, fax, zip, " & _
            "address, itp_url, shop_url, mail, comment, genre, " & _
            "MapURL, id_data from t_tmp"
        dataReader = oSQLiteCommand.ExecuteReader
        Do While dataReader.Read
            oSQLiteCommand2.Parameters("@name").Value = dataReader("name")
            oSQLiteCommand2.Parameters("@tel").Value = dataReader("tel")
            oSQLiteCommand2.Parameters("@denryaku").Value = dataReader("denryaku")
            oSQLiteCommand2.Parameters("@fax").Value = dataReader("fax")
            oSQLiteCommand2.Parameters("@zip").Value = dataReader("zip")
            oSQLiteCommand2.Parameters("@address").Value = dataReader("address")
            oSQLiteCommand2.Parameters("@itp_url").Value = dataReader("itp_url")
            oSQLiteCommand2.Parameters("@shop_url").Value = dataReader("shop_url")
            oSQLiteCommand2.Parameters("@mail").Value = dataReader("mail")
            oSQLiteCommand2.Parameters("@comment").Value = dataReader("comment")
            oSQLiteCommand2.Parameters("@genre").Value = dataReader("genre")
            oSQLiteCommand2.Parameters("@MapURL").Value = dataReader("MapURL")
            oSQLiteCommand2.Parameters("@id_data").Value = dataReader("id_data")
            oSQLiteCommand2.ExecuteNonQuery()
        Loop
        tran.Commit()
        dbCommon.cleanUpDBObjects(oSQLiteConnection, oSQLiteCommand)
        dbCommon.cleanUpDBObjects(oSQLiteConnection, oSQLiteCommand2)
    End Sub

    ''' <summary>
    ''' Returns a fixed column list that does not depend on the check boxes.
    ''' </summary>
    Private Function makeOrder() As String
        Return "name,address,tel,mail,fax"
    End Function

    ''' <summary>
    ''' Builds the comma-separated key for group by in the fixed order name, address, tel, fax,
    ''' mail. filename is added in per-file mode without deletion across files. For example, with
    ''' name and tel checked, rbToOriginal checked and chkDelAllDupe unchecked, it returns
    ''' "name,tel,filename"; with nothing added it returns "".
    ''' </summary>
    Private Function getDupeCondition() As String
        Dim sReturn As String
        Dim sCond As String = ""
        If chkName.Checked Then
            sCond = sCond & "name,"
        End If
        If chkAddress.Checked Then
            sCond = sCond & "address,"
        End If
        If chkTel.Checked Then
            sCond = sCond & "tel,"
        End If
        If chkFax.Checked Then
            sCond = sCond & "fax,"
        End If
        If chkMail.Checked Then
            sCond = sCond & "mail,"
        End If
        ' Adding filename makes rows count as duplicates only when they come from the same source
        ' file.
        If rbToOriginal.Checked AndAlso Not chkDelAllDupe.Checked Then
            sCond = sCond & "filename,"
        End If
        If 0 = sCond.Length Then
            sReturn = ""
        Else
            sReturn = sCond.Substring(0, sCond.Length - 1)
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds the join condition for the checked keys; Substring(5) drops the leading " and ". For
    ''' example, name and tel checked give "a.name=b.name and a.tel=b.tel". filename is not included
    ''' here.
    ''' </summary>
    Private Function getDupeEqualCondition() As String
        Dim sReturn As String
        Dim sCond As String = ""
        If chkName.Checked Then
            sCond = sCond & " and a.name=b.name"
        End If
        If chkAddress.Checked Then
            sCond = sCond & " and a.address=b.address"
        End If
        If chkTel.Checked Then
            sCond = sCond & " and a.tel=b.tel"
        End If
        If chkFax.Checked Then
            sCond = sCond & " and a.fax=b.fax"
        End If
        If chkMail.Checked Then
            sCond = sCond & " and a.mail=b.mail"
        End If
        If 0 = sCond.Length Then
            sReturn = ""
        Else
            sReturn = sCond.Substring(5)
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Compares two DataRows on the checked columns. Appending "" turns DBNull into "", so null and
    ''' empty count as equal. With no key checked it returns False. And does not short-circuit, so
    ''' every key is compared.
    ''' </summary>
    Private Function checkDupe(ByVal oRow1 As DataRow, ByVal oRow2 As DataRow) As Boolean
        Dim sCond As String = ""
        Dim bDupe As Boolean = True
        If chkName.Checked Then
            sCond = sCond & "name,"
        End If
        If chkAddress.Checked Then
            sCond = sCond & "address,"
        End If
        If chkTel.Checked Then
            sCond = sCond & "tel,"
        End If
        If chkFax.Checked Then
            sCond = sCond & "fax,"
        End If
        If chkMail.Checked Then
            sCond = sCond & "mail,"
        End If
        If 0 = sCond.Length Then
            bDupe = False
        Else
            sCond = sCond.Substring(0, sCond.Length - 1)
            Dim sKey As String
            For Each sKey In Split(sCond, ",")
                bDupe = (bDupe And (oRow1(sKey) & "" = oRow2(sKey) & ""))
            Next
        End If
        Return bDupe
    End Function

    ''' <summary>
    ''' Fills gaps in oRow1 from oRow2. Tel is replaced when oRow1's is empty and oRow2's is not, or
    ''' when both are non-empty and oRow1's starts with 0120; for example "0120-111-222" gives way
    ''' to "03-1234-5678". Fax, itp_url, shop_url and mail are copied only into empty fields.
    ''' </summary>
    Private Function doNayose(ByRef oRow1 As DataRow, ByVal oRow2 As DataRow) As Boolean

        ' 0120のフリーダイヤルがあったら消しとく、電話番号が無ければ補う
        If (oRow1("tel") & "" <> "" AndAlso oRow2("tel") & "" <> "" AndAlso _
            CStr(oRow1("tel")).Substring(0, 4) = "0120") OrElse _
            (oRow1("tel") & "" = "" AndAlso oRow2("tel") & "" <> "") Then
            oRow1("tel") = CStr(oRow2("tel"))
        End If
        If oRow1("fax") & "" = "" AndAlso oRow2("fax") & "" <> "" Then ' FAX番号
            oRow1("fax") = CStr(oRow2("fax"))
        End If
        If oRow1("itp_url") & "" = "" AndAlso oRow2("itp_url") & "" <> "" Then
            oRow1("itp_url") = CStr(oRow2("itp_url"))
        End If
        If oRow1("shop_url") & "" = "" AndAlso oRow2("shop_url") & "" <> "" Then
            oRow1("shop_url") = CStr(oRow2("shop_url"))
        End If
        If oRow1("mail") & "" = "" AndAlso oRow2("mail") & "" <> "" Then
            oRow1("mail") = CStr(oRow2("mail"))
        End If
    End Function

    ' フォームを操作可能にする
    Private Sub enableForm()
        ' Unlike cmbFormat_SelectedIndexChanged, this enables all five key check boxes whatever
        ' the selected format.
        listBoxFiles.Enabled = True ' ファイル一覧を変更可能にする
        chkName.Enabled = True ' 名称をチェック可能にする
        cmbFormat.Enabled = True ' 各フォーマットを選択可能にする
        chkAddress.Enabled = True ' 住所をチェック可能にする
        chkTel.Enabled = True ' 電話番号をチェック可能にする
        chkFax.Enabled = True ' FAXをチェック可能にする
        chkMail.Enabled = True ' メールをチェック可能にする
        rbToOneFile.Enabled = True ' 1つのファイルにまとめる場合をチェック可能にする
        rbToOriginal.Enabled = True ' 元のファイルに反映する場合をチェック可能にする
        chkDelAllDupe.Enabled = rbToOriginal.Checked ' すべてのファイルから重複を消す場合は元のファイルに反映する場合のみ選択可能にする
        ' The text must match exactly the literal btnExec_Click compares with, or the next click
        ' would be treated as Stop.
        btnExec.Text = "実行(&G)"
        btnReset.Enabled = True ' リセットボタンを押す事ができるようにする
        btnExit.Enabled = True ' 終了ボタンを押す事ができるようにする
        Me.Cursor = Cursors.Default ' カーソルを矢印にする
        ' The empty Catch covers llrLinkLabel still being Nothing while the start-up thread is
        ' running.
        Try : llrLinkLabel.setInterval(10)
        Catch ex As Exception : End Try   ' タイマーを再開する
    End Sub

    ' フォームを操作不可にする
    Private Sub disableForm()
        ' Any text other than the Exec label makes the next click on this button set bStop.
        btnExec.Text = "中止(&S)"
        cmbFormat.Enabled = False ' 各フォーマットを選択不可能にする
        listBoxFiles.Enabled = False ' ファイル一覧を編集不可にする
        chkName.Enabled = False ' 名称をチェック不可能にする
        chkAddress.Enabled = False ' 住所をチェック不可能にする
        chkTel.Enabled = False ' 電話番号をチェック不可能にする
        chkFax.Enabled = False ' FAXをチェック不可能にする
        chkMail.Enabled = False ' メールをチェック不可能にする
        rbToOneFile.Enabled = False ' 1つのファイルにまとめる場合をチェック不可能にする
        rbToOriginal.Enabled = False ' 元のファイルに反映する場合をチェック不可能にする
        chkDelAllDupe.Enabled = False ' すべてのファイルから重複を消す場合を選択不可能にする
        btnReset.Enabled = False ' リセットボタンを押す事ができないようにする
        btnExit.Enabled = False ' 終了ボタンを押す事ができないようにする
        Me.Cursor = Cursors.WaitCursor ' カーソルを砂時計にする
        ' btnExec stays enabled with an arrow cursor because it serves as the Stop button during a
        ' run.
        btnExec.Cursor = Cursors.Arrow ' ただし実行ボタンだけはずっと押されるので矢印にしとく
        Try : llrLinkLabel.setInterval(0)
        Catch ex As Exception : End Try   ' タイマーを停止する
    End Sub

    ' ファイルをドラッグ・アンド・ドロップした時の処理
    Private Sub listBoxFiles_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles listBoxFiles.DragEnter
        Call listBox_DragEnter(sender, e)
    End Sub
    Private Sub listBoxFiles_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles listBoxFiles.DragDrop
        Call listBox_DragDrop(listBoxFiles, sender, e)
    End Sub
    Private Sub listBox_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Only file drops get the Copy effect; with None the DragDrop handler is not raised.
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
            e.Effect = DragDropEffects.Copy
            stStatus.Text = ""
        Else
            e.Effect = DragDropEffects.None
            stStatus.Text = " ファイルのみドロップできます"
        End If
    End Sub
    Private Sub listBox_DragDrop(ByRef lb As ListBox, ByVal sender As Object, ByVal e As DragEventArgs)
        ' Only .csv and .txt files are added, checked case-insensitively through getFileType. A
        ' path already in the list is skipped, and other file types leave a status message while
        ' the loop continues with the next file.
        Dim fileNames() As String = e.Data.GetData(DataFormats.FileDrop, False)
        Dim sFile As String
        ' BeginUpdate and EndUpdate redraw the list once for the whole drop.
        lb.BeginUpdate()
        For Each sFile In fileNames
            If "csv" = getFileType(sFile) OrElse _
                "txt" = getFileType(sFile) Then
                If 0 > lb.Items.IndexOf(sFile) Then
                    lb.Items.Add(sFile)
                    stStatus.Text = ""
                End If
            Else
                stStatus.Text = " CSV以外はドロップできません"
            End If
        Next
        lb.EndUpdate()
    End Sub
    Private Function getFileType(ByVal sFilename As String) As String
        Dim sFileType As String
        ' Takes the text after the last dot in lower case, so "A.CSV" gives "csv". Without a dot
        ' LastIndexOf returns -1, so the whole name is returned in lower case.
        sFileType = sFilename.Substring(sFilename.LastIndexOf(".") + 1).ToLower()
        If "htm" = sFileType Then
            sFileType = "html"
        End If
        Return sFileType
    End Function

    Private Sub saveDataToFileSQLite(ByVal sFilename As String, ByVal bAppend As Boolean, _
        ByVal bOnlyThisFile As Boolean)
        ' Writes back to the same path: the folder is the directory part of sFilename.
        saveDataToFileSQLite(sFilename, Path.GetDirectoryName(sFilename), _
            bAppend, bOnlyThisFile)
    End Sub

    ' SQLiteからデータを取得しファイルに書き出す
    Private Sub saveDataToFileSQLite(ByVal sFilename As String, ByVal sFolder As String, _
        ByVal bAppend As Boolean, ByVal bOnlyThisFile As Boolean)
        Dim bIsDone As Boolean = False
        Dim oSQLiteConnection As New SQLiteConnection
        Dim oSQLiteCommand As New SQLiteCommand
        Dim nCnt As Integer

        Dim sdrReader As SQLiteDataReader = Nothing
        Dim sCondition As String
        Dim sRecord As String
        Dim swWriter As System.IO.StreamWriter

        ' ファイルの出力先を用意
        Try
            ' Only the file name of sFilename is kept, so in per-file mode each output keeps its
            ' source name inside the chosen folder.
            swWriter = New System.IO.StreamWriter( _
                Path.Combine(sFolder, Path.GetFileName(sFilename)), _
                bAppend, System.Text.Encoding.Default)
        Catch ex As System.Exception
            ' A locked target is recognised by its message text. OK tries the whole save again
            ' through a new call, Cancel gives up, and either way this call ends.
            If 0 < ex.Message.IndexOf("このファイルは別のプロセスが使用中です") Then
                If System.Windows.Forms.DialogResult.OK = MessageBox.Show(sFilename & _
                    "が Excelなどで使用中の可能性があります。" & ControlChars.Lf & _
                    "使用中のファイルを閉じて[OK]ボタンをクリックしてください。" & ControlChars.Lf & _
                    "[キャンセル]ボタンをクリックすると保存しません。", "保存に失敗しました", _
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) Then
                    saveDataToFileSQLite(sFilename, sFolder, bAppend, bOnlyThisFile)
                End If
            Else
                If DialogResult.Retry = errorMessage(ex) Then
                    saveDataToFileSQLite(sFilename, sFolder, bAppend, bOnlyThisFile)
                End If
            End If
            Exit Sub
        End Try

        ' 読み込み用のコネクションとコマンドを用意
        Try
            oSQLiteConnection.ConnectionString = dbCommon.getConnectionString(sFileMdb)
            oSQLiteConnection.Open()
            oSQLiteCommand = oSQLiteConnection.CreateCommand
        Catch ex As System.Exception
            ' Retry closes what is open and writes the file through a new call; a file the writer
            ' opened for overwriting would otherwise stay empty.
            If DialogResult.Retry = errorMessage(ex) Then
                If Not oSQLiteConnection Is Nothing Then
                    oSQLiteConnection.Dispose()
                End If
                If Not swWriter Is Nothing Then
                    swWriter.Close()
                End If
                saveDataToFileSQLite(sFilename, sFolder, bAppend, bOnlyThisFile)
                Exit Sub
            Else
                bStop = True
                Application.Exit()
            End If
        End Try

        Do
            ' The filename column holds the path exactly as copyFile2Mdb inserted it, so sFilename
            ' must be that same path for rows to match.
            If bOnlyThisFile Then
                sCondition = " and filename=@filename"
                oSQLiteCommand.Parameters.Clear()
                oSQLiteCommand.Parameters.Add(New SQLiteParameter("@filename", sFilename))
            Else
                sCondition = ""
            End If
            ' Ordering by id_data writes rows in the order their ids were assigned.
            sCondition &= " order by id_data"
            Try
                oSQLiteCommand.CommandText = _
                    "select name, tel, denryaku, fax, zip, " & _
                    "address, itp_url, shop_url, mail, comment, genre, " & _
                    "MapURL, filename, id_data " & _
                    "from t_data where flag_save=1" & _
                    sCondition
                sdrReader = oSQLiteCommand.ExecuteReader
                Do While sdrReader.Read() ' 1レコードずつ読む
                    sRecord = "" ' 毎回初期化
                    Select Case cmbFormat.SelectedIndex
                        Case 0 ' 顧客激増 タウン検索
                            ' Writes the twelve columns from name through MapURL, each wrapped in
                            ' double quotes as stored. A MapURL containing a tab is split into
                            ' separate fields, so "u", a tab, then "v" becomes "u","v". The
                            ' filename and id_data columns are not written.
                            For nCnt = 0 To 11 ' SELECTしてる列数分繰り返す
                                If nCnt = 11 AndAlso _
                                    0 < dbCommon.getStringFromReader(sdrReader(nCnt)).IndexOf(ControlChars.Tab) Then
                                    Dim asOthers As String() = _
                                        dbCommon.getStringFromReader(sdrReader(nCnt)).Split(New Char() {ControlChars.Tab})
                                    Dim sSub As String
                                    For Each sSub In asOthers
                                        sRecord = sRecord & """" & sSub & ""","
                                    Next
                                Else
                                    sRecord = sRecord & """" & sdrReader(nCnt) & ""","
                                End If
                            Next
                            ' 末尾に入るカンマを除去
                            sRecord = sRecord.TrimEnd(",")
                        ' Format 1 writes name and tel, format 2 writes tel only, and any other
                        ' index writes name, tel and fax. Values that copyFile2Mdb put into MapURL
                        ' for formats 1 and 2 are not written.
                        Case 1 ' 名称＋電話番号
                            sRecord = sRecord & String.Format( _
                                """{0}"",""{1}""", sdrReader(0), sdrReader(1))
                        Case 2 ' 電話番号のみ
                            sRecord = sRecord & String.Format( _
                                """{0}""", sdrReader(1))
                        Case Else
                            sRecord = sRecord & String.Format( _
                                """{0}"",""{1}"",""{2}""", _
                                sdrReader(0), sdrReader(1), sdrReader(3))
                    End Select
                    swWriter.WriteLine(sRecord) ' ファイルに1行書く
                Loop
                sdrReader.Close()
                swWriter.Close()
                bIsDone = True
            Catch ex As System.Exception
                ' The reader and the file are closed first. Cancel ends the loop without saving; OK
                ' writes the file again through a new call, and then ends the loop.
                If Not sdrReader Is Nothing Then sdrReader.Close()
                swWriter.Close()
                bIsDone = (System.Windows.Forms.DialogResult.Cancel = _
                    MessageBox.Show(sFilename & "と同じ名前のものが使用中の可能性があります。" & _
                    ControlChars.Lf & "使用中のファイルを閉じて[OK]ボタンをクリックしてください。" & _
                    ControlChars.Lf & _
                    "[キャンセル]ボタンをクリックすると保存しません。", "保存に失敗しました", _
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Warning))
                If Not bIsDone Then
                    saveDataToFileSQLite(sFilename, sFolder, bAppend, bOnlyThisFile)
                    bIsDone = True
                End If
            End Try
        Loop Until bIsDone

        ' Only the reference is cleared here; the reader was already closed in the loop.
        If Not sdrReader Is Nothing Then
            sdrReader = Nothing
        End If
        If Not oSQLiteCommand Is Nothing Then
            oSQLiteCommand.Dispose()
        End If
        If Not oSQLiteConnection Is Nothing Then
            oSQLiteConnection.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Returns the dialog result as Integer: OK or Cancel. None keeps the loop going: after
    ''' an exception while opening, the dialog reopens in My Documents, and Cancel in the append
    ''' prompt shows the save dialog again.
    ''' </summary>
    Private Function setFilenameForSaving( _
        ByRef sFilename As String, ByRef bAppend As Boolean) As Integer
        Dim nResult As Integer = DialogResult.None

        With SaveFileDialog1
            .RestoreDirectory = True
            ' The overwrite prompt is off because an existing file is handled below with an
            ' append, overwrite or cancel question.
            .OverwritePrompt = False
            .FileName = sFilename
            .Filter = "CSVファイル(*.csv)|*.csv|全てのファイル(*.*)|*.*"
            Do While DialogResult.None = nResult
                Try
                    nResult = .ShowDialog(Me)
                Catch ex As Exception
                    ' オープン失敗（マイ ドキュメントが存在しない環境）
                    SaveFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                End Try
                If DialogResult.OK <> nResult Then ' キャンセルされた場合
                    sFilename = ""
                    bAppend = False
                ElseIf "" <> "" & Dir(.FileName) Then ' 同名ファイルが存在した場合
                    Select Case MessageBox.Show(Me, _
                        "既に同名のファイルが存在します。このファイルにデータを追加しますか？" & ControlChars.CrLf & _
                        "（「はい」→追記：「いいえ」→上書き）", "保存方法の確認", _
                        MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
                        Case DialogResult.Yes
                            sFilename = .FileName
                            bAppend = True
                        Case DialogResult.No
                            sFilename = .FileName
                            bAppend = False
                        Case DialogResult.Cancel
                            ' Resetting to None makes the loop show the save dialog again.
                            nResult = DialogResult.None
                            sFilename = ""
                    End Select
                Else    ' 同名ファイルが存在しない場合
                    sFilename = .FileName
                    bAppend = False
                End If
            Loop
        End With
        Return nResult
    End Function

    ''' <summary>
    ''' Stops both timers before showing the message and returns Retry or Cancel; each caller
    ''' decides what those mean.
    ''' </summary>
    Private Function errorMessage(ByVal ex As Exception) As System.Windows.Forms.DialogResult
        tmTimer1.Stop()
        tmTimer2.Stop()
        Return MessageBox.Show(Me, "以下のエラーが発生しました。" & ControlChars.CrLf & _
            "お手数ですが help@vendor.exampleまでご連絡ください。" & ControlChars.CrLf & _
            "（[キャンセル]ボタンをクリックするとプログラムが終了します）" & _
            ControlChars.CrLf & ControlChars.CrLf & _
            ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf & _
            ex.StackTrace, "申し訳ございません", _
            MessageBoxButtons.RetryCancel, MessageBoxIcon.Information)
    End Function

    Private Sub cmbFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFormat.SelectedIndexChanged
        ' Format 1 allows only name and tel as keys, and format 2 only tel, matching the columns
        ' copyFile2Mdb fills for those formats. Disabled boxes are also unchecked so
        ' getDupeCondition never groups on columns that stay empty.
        Select Case cmbFormat.SelectedIndex
            Case 0
                chkName.Enabled = True
                chkAddress.Enabled = True
                chkTel.Enabled = True
                chkFax.Enabled = True
                chkMail.Enabled = True
            Case 1
                chkName.Enabled = True
                chkAddress.Enabled = False
                chkTel.Enabled = True
                chkFax.Enabled = False
                chkMail.Enabled = False
                chkAddress.Checked = False
                chkFax.Checked = False
                chkMail.Checked = False
            Case 2
                chkName.Enabled = False
                chkAddress.Enabled = False
                chkTel.Enabled = True
                chkFax.Enabled = False
                chkMail.Enabled = False
                chkName.Checked = False
                chkAddress.Checked = False
                chkFax.Checked = False
                chkMail.Checked = False
        End Select
    End Sub
End Class
