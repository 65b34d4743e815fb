Partial Class Form1

#Region " Windows フォーム デザイナで生成されたコード "

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If Not bNoSave AndAlso isNoData() AndAlso Not bIsCalledKG_Town AndAlso System.IO.File.Exists(sFileMdb) Then
                System.IO.File.Delete(sFileMdb)
            End If
        Catch ex As Exception
        End Try

        license.format = cmbFormat.SelectedIndex
        license.deldupe = chkDelDupe.Checked
        license.toOneFile = rbToOneFile.Checked
        license.toOriginal = rbToOriginal.Checked
        license.getmail = chkGetMail.Checked
        license.hispeed = chkDouble.Checked
        mli.saveUserInfoToFile()

        Try
            If Not hProcess Is Nothing AndAlso Not hProcess.HasExited Then
                hProcess.CloseMainWindow()
            End If
        Catch ex As Exception
        End Try

        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        ' Under Mono the DoEvents of isNoData (dbCommon.setDBObjects) dispatches the quit message
        ' that closing this main form posted, and a new one would go to its destroyed window: post
        ' it again to the thread, or the message loop runs on with no window.
        If disposing Then
            My.Application.ApplicationContext.MainForm = Nothing
            Application.ExitThread()
        End If
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    Friend WithEvents stStatus As System.Windows.Forms.StatusBar
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents tcTab1 As System.Windows.Forms.TabControl
    Friend WithEvents rbToOneFile As System.Windows.Forms.RadioButton
    Friend WithEvents btnExec As System.Windows.Forms.Button
    Friend WithEvents listBoxFiles As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents rbToOriginal As System.Windows.Forms.RadioButton
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents tpTab1 As System.Windows.Forms.TabPage
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents cmbFormat As System.Windows.Forms.ComboBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents tmTimer2 As System.Windows.Forms.Timer
    Friend WithEvents tpToolTip As System.Windows.Forms.ToolTip
    Private WithEvents tmTimer1 As System.Windows.Forms.Timer
    Friend WithEvents llbMessage As System.Windows.Forms.LinkLabel
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkGetMail As System.Windows.Forms.CheckBox
    Friend WithEvents tbInspect As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents pnlRegist As System.Windows.Forms.Panel
    Friend WithEvents llbClose As System.Windows.Forms.LinkLabel
    Friend WithEvents DataGrid1 As System.Windows.Forms.DataGrid
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents llbLicense As System.Windows.Forms.LinkLabel
    Friend WithEvents tbKey As System.Windows.Forms.TextBox
    Friend WithEvents tbMail As System.Windows.Forms.TextBox
    Friend WithEvents llbTRUSTe As System.Windows.Forms.LinkLabel
    Friend WithEvents btnRegistFree As System.Windows.Forms.Button
    Friend WithEvents btnRegistUser As System.Windows.Forms.Button
    Friend WithEvents pbTRUSTe As System.Windows.Forms.PictureBox
    Friend WithEvents chkDelDupe As System.Windows.Forms.CheckBox
    Friend WithEvents llbDelDupe As System.Windows.Forms.LinkLabel
    Friend WithEvents chkDouble As System.Windows.Forms.CheckBox
    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents llbCount As System.Windows.Forms.LinkLabel
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents tbarRate As System.Windows.Forms.TrackBar
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents bwStartup As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label6 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.tmTimer1 = New System.Windows.Forms.Timer(Me.components)
        Me.stStatus = New System.Windows.Forms.StatusBar()
        Me.pbProgress = New System.Windows.Forms.ProgressBar()
        Me.tcTab1 = New System.Windows.Forms.TabControl()
        Me.tpTab1 = New System.Windows.Forms.TabPage()
        Me.pnlRegist = New System.Windows.Forms.Panel()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.llbTRUSTe = New System.Windows.Forms.LinkLabel()
        Me.pbTRUSTe = New System.Windows.Forms.PictureBox()
        Me.llbLicense = New System.Windows.Forms.LinkLabel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.btnRegistFree = New System.Windows.Forms.Button()
        Me.tbKey = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.tbMail = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.DataGrid1 = New System.Windows.Forms.DataGrid()
        Me.llbClose = New System.Windows.Forms.LinkLabel()
        Me.btnRegistUser = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.chkDouble = New System.Windows.Forms.CheckBox()
        Me.llbDelDupe = New System.Windows.Forms.LinkLabel()
        Me.chkDelDupe = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.chkGetMail = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.llbMessage = New System.Windows.Forms.LinkLabel()
        Me.cmbFormat = New System.Windows.Forms.ComboBox()
        Me.btnExec = New System.Windows.Forms.Button()
        Me.listBoxFiles = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.rbToOriginal = New System.Windows.Forms.RadioButton()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.rbToOneFile = New System.Windows.Forms.RadioButton()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tbarRate = New System.Windows.Forms.TrackBar()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.tmTimer2 = New System.Windows.Forms.Timer(Me.components)
        Me.tpToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblCount = New System.Windows.Forms.Label()
        Me.tbInspect = New System.Windows.Forms.TextBox()
        Me.llbCount = New System.Windows.Forms.LinkLabel()
        Me.bwStartup = New System.ComponentModel.BackgroundWorker()
        Me.tcTab1.SuspendLayout()
        Me.tpTab1.SuspendLayout()
        Me.pnlRegist.SuspendLayout()
        CType(Me.pbTRUSTe, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGrid1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.tbarRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tmTimer1
        '
        Me.tmTimer1.Interval = 50
        '
        'stStatus
        '
        Me.stStatus.Location = New System.Drawing.Point(0, 510)
        Me.stStatus.Name = "stStatus"
        Me.stStatus.Size = New System.Drawing.Size(446, 22)
        Me.stStatus.SizingGrip = False
        Me.stStatus.TabIndex = 2
        '
        'pbProgress
        '
        Me.pbProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbProgress.Location = New System.Drawing.Point(163, 512)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(280, 16)
        Me.pbProgress.TabIndex = 3
        '
        'tcTab1
        '
        Me.tcTab1.Controls.Add(Me.tpTab1)
        Me.tcTab1.Location = New System.Drawing.Point(16, 24)
        Me.tcTab1.Name = "tcTab1"
        Me.tcTab1.SelectedIndex = 0
        Me.tcTab1.Size = New System.Drawing.Size(408, 464)
        Me.tcTab1.TabIndex = 1
        '
        'tpTab1
        '
        Me.tpTab1.Controls.Add(Me.pnlRegist)
        Me.tpTab1.Controls.Add(Me.Label6)
        Me.tpTab1.Controls.Add(Me.Label2)
        Me.tpTab1.Controls.Add(Me.btnOpen)
        Me.tpTab1.Controls.Add(Me.chkDouble)
        Me.tpTab1.Controls.Add(Me.llbDelDupe)
        Me.tpTab1.Controls.Add(Me.chkDelDupe)
        Me.tpTab1.Controls.Add(Me.Label7)
        Me.tpTab1.Controls.Add(Me.chkGetMail)
        Me.tpTab1.Controls.Add(Me.GroupBox1)
        Me.tpTab1.Controls.Add(Me.cmbFormat)
        Me.tpTab1.Controls.Add(Me.btnExec)
        Me.tpTab1.Controls.Add(Me.listBoxFiles)
        Me.tpTab1.Controls.Add(Me.Label1)
        Me.tpTab1.Controls.Add(Me.Label3)
        Me.tpTab1.Controls.Add(Me.rbToOriginal)
        Me.tpTab1.Controls.Add(Me.btnExit)
        Me.tpTab1.Controls.Add(Me.btnReset)
        Me.tpTab1.Controls.Add(Me.rbToOneFile)
        Me.tpTab1.Controls.Add(Me.Label4)
        Me.tpTab1.Controls.Add(Me.Label5)
        Me.tpTab1.Controls.Add(Me.tbarRate)
        Me.tpTab1.Location = New System.Drawing.Point(4, 21)
        Me.tpTab1.Name = "tpTab1"
        Me.tpTab1.Size = New System.Drawing.Size(400, 439)
        Me.tpTab1.TabIndex = 0
        Me.tpTab1.Text = "FAX番号検索"
        '
        'pnlRegist
        '
        Me.pnlRegist.BackColor = System.Drawing.Color.LemonChiffon
        Me.pnlRegist.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlRegist.Controls.Add(Me.Label13)
        Me.pnlRegist.Controls.Add(Me.llbTRUSTe)
        Me.pnlRegist.Controls.Add(Me.pbTRUSTe)
        Me.pnlRegist.Controls.Add(Me.llbLicense)
        Me.pnlRegist.Controls.Add(Me.Label12)
        Me.pnlRegist.Controls.Add(Me.btnRegistFree)
        Me.pnlRegist.Controls.Add(Me.tbKey)
        Me.pnlRegist.Controls.Add(Me.Label10)
        Me.pnlRegist.Controls.Add(Me.tbMail)
        Me.pnlRegist.Controls.Add(Me.Label9)
        Me.pnlRegist.Controls.Add(Me.DataGrid1)
        Me.pnlRegist.Controls.Add(Me.llbClose)
        Me.pnlRegist.Controls.Add(Me.btnRegistUser)
        Me.pnlRegist.Controls.Add(Me.Label11)
        Me.pnlRegist.Controls.Add(Me.Label8)
        Me.pnlRegist.Location = New System.Drawing.Point(16, 8)
        Me.pnlRegist.Name = "pnlRegist"
        Me.pnlRegist.Size = New System.Drawing.Size(368, 328)
        Me.pnlRegist.TabIndex = 23
        Me.pnlRegist.Visible = False
        '
        'Label13
        '
        Me.Label13.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label13.Location = New System.Drawing.Point(72, 192)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(288, 16)
        Me.Label13.TabIndex = 14
        Me.Label13.Text = "※検索速度は理論上の最大値、1日の検索上限は5万件です"
        '
        'llbTRUSTe
        '
        Me.llbTRUSTe.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.llbTRUSTe.Location = New System.Drawing.Point(16, 304)
        Me.llbTRUSTe.Name = "llbTRUSTe"
        Me.llbTRUSTe.Size = New System.Drawing.Size(240, 16)
        Me.llbTRUSTe.TabIndex = 10
        Me.llbTRUSTe.TabStop = True
        Me.llbTRUSTe.Text = "ベンダー(株)はTRUSTe認証企業です"
        '
        'pbTRUSTe
        '
        Me.pbTRUSTe.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbTRUSTe.Image = CType(resources.GetObject("pbTRUSTe.Image"), System.Drawing.Image)
        Me.pbTRUSTe.Location = New System.Drawing.Point(16, 283)
        Me.pbTRUSTe.Name = "pbTRUSTe"
        Me.pbTRUSTe.Size = New System.Drawing.Size(96, 16)
        Me.pbTRUSTe.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbTRUSTe.TabIndex = 13
        Me.pbTRUSTe.TabStop = False
        '
        'llbLicense
        '
        Me.llbLicense.Location = New System.Drawing.Point(128, 82)
        Me.llbLicense.Name = "llbLicense"
        Me.llbLicense.Size = New System.Drawing.Size(224, 16)
        Me.llbLicense.TabIndex = 3
        Me.llbLicense.TabStop = True
        Me.llbLicense.Text = "詳しい説明や、有料版のお申し込みはこちら"
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label8.Location = New System.Drawing.Point(8, 104)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(265, 19)
        Me.Label8.TabIndex = 4
        Me.Label8.Text = "【顧客激増 FAX検索　製品ラインナップ】"
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label12.Location = New System.Drawing.Point(16, 24)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(336, 56)
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "悪意ある利用を防ぐため、未登録時は1回の検索上限500件、メール検索不可の制限を設けています。ご登録いただいた方には、タウンページの活用情報や、弊社サービスのご案内などのメールニュースを不定期にお送りします。"
        '
        'btnRegistFree
        '
        Me.btnRegistFree.BackColor = System.Drawing.SystemColors.Control
        Me.btnRegistFree.Location = New System.Drawing.Point(232, 216)
        Me.btnRegistFree.Name = "btnRegistFree"
        Me.btnRegistFree.Size = New System.Drawing.Size(120, 23)
        Me.btnRegistFree.TabIndex = 7
        Me.btnRegistFree.Text = "無料ユーザー登録(&F)"
        Me.btnRegistFree.UseVisualStyleBackColor = False
        '
        'tbKey
        '
        Me.tbKey.Location = New System.Drawing.Point(88, 248)
        Me.tbKey.MaxLength = 32
        Me.tbKey.Name = "tbKey"
        Me.tbKey.Size = New System.Drawing.Size(136, 19)
        Me.tbKey.TabIndex = 8
        Me.tpToolTip.SetToolTip(Me.tbKey, "お申し込み後にメールでお送りした登録キーをご入力ください。")
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(16, 248)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(64, 24)
        Me.Label10.TabIndex = 7
        Me.Label10.Text = "登録キー"
        '
        'tbMail
        '
        Me.tbMail.Location = New System.Drawing.Point(88, 216)
        Me.tbMail.MaxLength = 200
        Me.tbMail.Name = "tbMail"
        Me.tbMail.Size = New System.Drawing.Size(136, 19)
        Me.tbMail.TabIndex = 6
        Me.tpToolTip.SetToolTip(Me.tbMail, "メールが届かない場合には登録が解除されますのでご注意ください。")
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(16, 216)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(80, 23)
        Me.Label9.TabIndex = 5
        Me.Label9.Text = "メールアドレス"
        '
        'DataGrid1
        '
        Me.DataGrid1.AllowSorting = False
        Me.DataGrid1.AlternatingBackColor = System.Drawing.Color.White
        Me.DataGrid1.BackColor = System.Drawing.Color.White
        Me.DataGrid1.BackgroundColor = System.Drawing.Color.LemonChiffon
        Me.DataGrid1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataGrid1.CaptionBackColor = System.Drawing.Color.Silver
        Me.DataGrid1.CaptionFont = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.DataGrid1.CaptionForeColor = System.Drawing.Color.Black
        Me.DataGrid1.CaptionVisible = False
        Me.DataGrid1.DataMember = ""
        Me.DataGrid1.Enabled = False
        Me.DataGrid1.FlatMode = True
        Me.DataGrid1.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.DataGrid1.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.DataGrid1.GridLineColor = System.Drawing.Color.DarkGray
        Me.DataGrid1.HeaderBackColor = System.Drawing.Color.DarkGreen
        Me.DataGrid1.HeaderFont = New System.Drawing.Font("ＭＳ Ｐゴシック", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.DataGrid1.HeaderForeColor = System.Drawing.Color.White
        Me.DataGrid1.LinkColor = System.Drawing.Color.DarkGreen
        Me.DataGrid1.Location = New System.Drawing.Point(11, 120)
        Me.DataGrid1.Name = "DataGrid1"
        Me.DataGrid1.ParentRowsBackColor = System.Drawing.Color.Gainsboro
        Me.DataGrid1.ParentRowsForeColor = System.Drawing.Color.Black
        Me.DataGrid1.ReadOnly = True
        Me.DataGrid1.RowHeadersVisible = False
        Me.DataGrid1.SelectionBackColor = System.Drawing.Color.DarkSeaGreen
        Me.DataGrid1.SelectionForeColor = System.Drawing.Color.Black
        Me.DataGrid1.Size = New System.Drawing.Size(344, 72)
        Me.DataGrid1.TabIndex = 5
        '
        'llbClose
        '
        Me.llbClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.llbClose.Location = New System.Drawing.Point(312, 288)
        Me.llbClose.Name = "llbClose"
        Me.llbClose.Size = New System.Drawing.Size(40, 16)
        Me.llbClose.TabIndex = 11
        Me.llbClose.TabStop = True
        Me.llbClose.Text = "閉じる"
        '
        'btnRegistUser
        '
        Me.btnRegistUser.BackColor = System.Drawing.SystemColors.Control
        Me.btnRegistUser.Location = New System.Drawing.Point(232, 248)
        Me.btnRegistUser.Name = "btnRegistUser"
        Me.btnRegistUser.Size = New System.Drawing.Size(120, 23)
        Me.btnRegistUser.TabIndex = 9
        Me.btnRegistUser.Text = "有料版登録(&R)"
        Me.btnRegistUser.UseVisualStyleBackColor = False
        '
        'Label11
        '
        Me.Label11.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label11.Location = New System.Drawing.Point(8, 8)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(144, 16)
        Me.Label11.TabIndex = 1
        Me.Label11.Text = "【ユーザー登録について】"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(152, 208)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(44, 23)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "高精度"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(32, 208)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 23)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "高速"
        '
        'btnOpen
        '
        Me.btnOpen.Location = New System.Drawing.Point(216, 288)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(168, 24)
        Me.btnOpen.TabIndex = 16
        Me.btnOpen.Text = "無料・有料ユーザー登録(&R)"
        '
        'chkDouble
        '
        Me.chkDouble.Enabled = False
        Me.chkDouble.Location = New System.Drawing.Point(216, 203)
        Me.chkDouble.Name = "chkDouble"
        Me.chkDouble.Size = New System.Drawing.Size(168, 24)
        Me.chkDouble.TabIndex = 11
        Me.chkDouble.Text = "高速 5,000件/時検索(&B)"
        Me.tpToolTip.SetToolTip(Me.chkDouble, "有料版のみの機能です")
        '
        'llbDelDupe
        '
        Me.llbDelDupe.Location = New System.Drawing.Point(192, 144)
        Me.llbDelDupe.Name = "llbDelDupe"
        Me.llbDelDupe.Size = New System.Drawing.Size(192, 16)
        Me.llbDelDupe.TabIndex = 6
        Me.llbDelDupe.TabStop = True
        Me.llbDelDupe.Text = "（「顧客激増 重複削除」が必要です）"
        '
        'chkDelDupe
        '
        Me.chkDelDupe.Location = New System.Drawing.Point(32, 144)
        Me.chkDelDupe.Name = "chkDelDupe"
        Me.chkDelDupe.Size = New System.Drawing.Size(160, 16)
        Me.chkDelDupe.TabIndex = 5
        Me.chkDelDupe.Text = "名寄せしてから検索する(&D)"
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label7.Location = New System.Drawing.Point(232, 272)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(144, 16)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "（ユーザー登録が必要です）"
        '
        'chkGetMail
        '
        Me.chkGetMail.Enabled = False
        Me.chkGetMail.Location = New System.Drawing.Point(216, 248)
        Me.chkGetMail.Name = "chkGetMail"
        Me.chkGetMail.Size = New System.Drawing.Size(168, 24)
        Me.chkGetMail.TabIndex = 14
        Me.chkGetMail.Text = "メールアドレスも検索する(&M)"
        Me.tpToolTip.SetToolTip(Me.chkGetMail, "本機能は登録者のみご利用いただけます。")
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.llbMessage)
        Me.GroupBox1.ForeColor = System.Drawing.Color.Red
        Me.GroupBox1.Location = New System.Drawing.Point(16, 374)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(368, 56)
        Me.GroupBox1.TabIndex = 20
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "お知らせ"
        '
        'llbMessage
        '
        Me.llbMessage.ForeColor = System.Drawing.SystemColors.ControlText
        Me.llbMessage.Location = New System.Drawing.Point(8, 17)
        Me.llbMessage.Name = "llbMessage"
        Me.llbMessage.Size = New System.Drawing.Size(352, 32)
        Me.llbMessage.TabIndex = 0
        '
        'cmbFormat
        '
        Me.cmbFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFormat.Items.AddRange(New Object() {"顧客激増 タウン検索", "名称＋電話番号", "電話番号のみ"})
        Me.cmbFormat.Location = New System.Drawing.Point(104, 112)
        Me.cmbFormat.Name = "cmbFormat"
        Me.cmbFormat.Size = New System.Drawing.Size(176, 20)
        Me.cmbFormat.TabIndex = 3
        Me.tpToolTip.SetToolTip(Me.cmbFormat, "FAX検索する店舗・企業リストの種類を指定します（CSVファイルのみ）")
        '
        'btnExec
        '
        Me.btnExec.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnExec.Location = New System.Drawing.Point(32, 336)
        Me.btnExec.Name = "btnExec"
        Me.btnExec.Size = New System.Drawing.Size(80, 24)
        Me.btnExec.TabIndex = 18
        Me.btnExec.Text = "実行(&G)"
        '
        'listBoxFiles
        '
        Me.listBoxFiles.AllowDrop = True
        Me.listBoxFiles.HorizontalScrollbar = True
        Me.listBoxFiles.ItemHeight = 12
        Me.listBoxFiles.Location = New System.Drawing.Point(24, 32)
        Me.listBoxFiles.Name = "listBoxFiles"
        Me.listBoxFiles.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.listBoxFiles.Size = New System.Drawing.Size(352, 76)
        Me.listBoxFiles.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(352, 32)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "1.FAX番号を検索するファイルをドロップしてください"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 312)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(96, 24)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "3.実行"
        '
        'rbToOriginal
        '
        Me.rbToOriginal.Checked = True
        Me.rbToOriginal.Location = New System.Drawing.Point(32, 272)
        Me.rbToOriginal.Name = "rbToOriginal"
        Me.rbToOriginal.Size = New System.Drawing.Size(160, 24)
        Me.rbToOriginal.TabIndex = 13
        Me.rbToOriginal.TabStop = True
        Me.rbToOriginal.Text = "元のファイルに反映する(&2)"
        '
        'btnExit
        '
        Me.btnExit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnExit.Location = New System.Drawing.Point(136, 336)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(80, 24)
        Me.btnExit.TabIndex = 19
        Me.btnExit.Text = "終了(&X)"
        '
        'btnReset
        '
        Me.btnReset.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnReset.Location = New System.Drawing.Point(296, 112)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(80, 24)
        Me.btnReset.TabIndex = 4
        Me.btnReset.Text = "リセット(&R)"
        Me.tpToolTip.SetToolTip(Me.btnReset, "検索対象のファイル一覧をリセットします")
        '
        'rbToOneFile
        '
        Me.rbToOneFile.Location = New System.Drawing.Point(32, 248)
        Me.rbToOneFile.Name = "rbToOneFile"
        Me.rbToOneFile.Size = New System.Drawing.Size(160, 24)
        Me.rbToOneFile.TabIndex = 12
        Me.rbToOneFile.Text = "1つのファイルにまとめる(&1)"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 176)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(280, 16)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "2.検索速度と結果の出力方法を指定してください"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(24, 118)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 14)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "ファイルの種類"
        '
        'tbarRate
        '
        Me.tbarRate.LargeChange = 10
        Me.tbarRate.Location = New System.Drawing.Point(64, 200)
        Me.tbarRate.Maximum = 30
        Me.tbarRate.Minimum = 1
        Me.tbarRate.Name = "tbarRate"
        Me.tbarRate.Size = New System.Drawing.Size(88, 45)
        Me.tbarRate.SmallChange = 5
        Me.tbarRate.TabIndex = 9
        Me.tbarRate.TickFrequency = 5
        Me.tbarRate.Value = 1
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(344, 8)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(80, 16)
        Me.lblVersion.TabIndex = 0
        Me.lblVersion.Text = "Ver. 1.0.0.0"
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tmTimer2
        '
        Me.tmTimer2.Interval = 200
        '
        'tpToolTip
        '
        Me.tpToolTip.AutomaticDelay = 100
        Me.tpToolTip.AutoPopDelay = 5000
        Me.tpToolTip.InitialDelay = 100
        Me.tpToolTip.ReshowDelay = 20
        Me.tpToolTip.ShowAlways = True
        '
        'lblCount
        '
        Me.lblCount.Location = New System.Drawing.Point(240, 496)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(200, 16)
        Me.lblCount.TabIndex = 5
        Me.lblCount.Text = "50,000/50,000 （12/31 19:53にリセット）"
        Me.tpToolTip.SetToolTip(Me.lblCount, "カウントは、初回実行時の24時間後にリセットされます")
        '
        'tbInspect
        '
        Me.tbInspect.Location = New System.Drawing.Point(456, 48)
        Me.tbInspect.MaxLength = 0
        Me.tbInspect.Multiline = True
        Me.tbInspect.Name = "tbInspect"
        Me.tbInspect.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbInspect.Size = New System.Drawing.Size(384, 144)
        Me.tbInspect.TabIndex = 4
        '
        'llbCount
        '
        Me.llbCount.Location = New System.Drawing.Point(160, 496)
        Me.llbCount.Name = "llbCount"
        Me.llbCount.Size = New System.Drawing.Size(80, 16)
        Me.llbCount.TabIndex = 6
        Me.llbCount.TabStop = True
        Me.llbCount.Text = "検索数カウント"
        '
        'Form1
        '
        Me.AcceptButton = Me.btnExec
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(446, 532)
        Me.Controls.Add(Me.llbCount)
        Me.Controls.Add(Me.tbInspect)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.pbProgress)
        Me.Controls.Add(Me.stStatus)
        Me.Controls.Add(Me.tcTab1)
        Me.Controls.Add(Me.lblCount)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "顧客激増 FAX検索 V3"
        Me.tcTab1.ResumeLayout(False)
        Me.tpTab1.ResumeLayout(False)
        Me.tpTab1.PerformLayout()
        Me.pnlRegist.ResumeLayout(False)
        Me.pnlRegist.PerformLayout()
        CType(Me.pbTRUSTe, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGrid1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.tbarRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
