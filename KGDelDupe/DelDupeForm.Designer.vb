<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DelDupeForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' フォームを閉じる前に現在の値を保存
        msSetting.name = chkName.Checked
        msSetting.address = chkAddress.Checked
        msSetting.tel = chkTel.Checked
        msSetting.fax = chkFax.Checked
        msSetting.mail = chkMail.Checked
        msSetting.toOneFile = rbToOneFile.Checked
        msSetting.toOriginal = rbToOriginal.Checked
        msSetting.delAllDupe = chkDelAllDupe.Checked

        muiManipulateUserInfo.saveUserInfoToFile()

        Try
            If (Not bIsCalledGetFax) AndAlso System.IO.File.Exists(sFileMdb) Then
                System.IO.File.Delete(sFileMdb)
            End If
        Catch ex As System.Exception
        End Try

        If disposing AndAlso (components IsNot Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DelDupeForm))
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.btnExit = New System.Windows.Forms.Button
        Me.listBoxFiles = New System.Windows.Forms.ListBox
        Me.cmbFormat = New System.Windows.Forms.ComboBox
        Me.llbMessage = New System.Windows.Forms.LinkLabel
        Me.btnExec = New System.Windows.Forms.Button
        Me.btnReset = New System.Windows.Forms.Button
        Me.tmTimer2 = New System.Windows.Forms.Timer(Me.components)
        Me.tpToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.tbInspect = New System.Windows.Forms.TextBox
        Me.lblVersion = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.chkFax = New System.Windows.Forms.CheckBox
        Me.chkDelAllDupe = New System.Windows.Forms.CheckBox
        Me.chkTel = New System.Windows.Forms.CheckBox
        Me.pbProgress = New System.Windows.Forms.ProgressBar
        Me.stStatus = New System.Windows.Forms.StatusBar
        Me.chkMail = New System.Windows.Forms.CheckBox
        Me.tmTimer1 = New System.Windows.Forms.Timer(Me.components)
        Me.chkName = New System.Windows.Forms.CheckBox
        Me.rbToOriginal = New System.Windows.Forms.RadioButton
        Me.rbToOneFile = New System.Windows.Forms.RadioButton
        Me.chkAddress = New System.Windows.Forms.CheckBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.tpTab1 = New System.Windows.Forms.TabPage
        Me.tcTab1 = New System.Windows.Forms.TabControl
        Me.GroupBox1.SuspendLayout()
        Me.tpTab1.SuspendLayout()
        Me.tcTab1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(352, 32)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "1.名寄せ・重複削除するファイルをドロップしてください"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 340)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(96, 16)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "4.実行"
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(136, 356)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(80, 24)
        Me.btnExit.TabIndex = 17
        Me.btnExit.Text = "終了(&X)"
        '
        'listBoxFiles
        '
        Me.listBoxFiles.AllowDrop = True
        Me.listBoxFiles.HorizontalScrollbar = True
        Me.listBoxFiles.ItemHeight = 12
        Me.listBoxFiles.Location = New System.Drawing.Point(24, 28)
        Me.listBoxFiles.Name = "listBoxFiles"
        Me.listBoxFiles.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.listBoxFiles.Size = New System.Drawing.Size(352, 124)
        Me.listBoxFiles.TabIndex = 1
        '
        'cmbFormat
        '
        Me.cmbFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFormat.Items.AddRange(New Object() {"顧客激増 タウン検索", "名称＋電話番号", "電話番号のみ"})
        Me.cmbFormat.Location = New System.Drawing.Point(104, 164)
        Me.cmbFormat.Name = "cmbFormat"
        Me.cmbFormat.Size = New System.Drawing.Size(176, 20)
        Me.cmbFormat.TabIndex = 3
        '
        'llbMessage
        '
        Me.llbMessage.ForeColor = System.Drawing.SystemColors.ControlText
        Me.llbMessage.Location = New System.Drawing.Point(16, 15)
        Me.llbMessage.Name = "llbMessage"
        Me.llbMessage.Size = New System.Drawing.Size(344, 16)
        Me.llbMessage.TabIndex = 0
        Me.llbMessage.TabStop = True
        Me.llbMessage.Text = "　"
        '
        'btnExec
        '
        Me.btnExec.Location = New System.Drawing.Point(32, 356)
        Me.btnExec.Name = "btnExec"
        Me.btnExec.Size = New System.Drawing.Size(80, 24)
        Me.btnExec.TabIndex = 16
        Me.btnExec.Text = "実行(&G)"
        '
        'btnReset
        '
        Me.btnReset.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnReset.Location = New System.Drawing.Point(296, 164)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(80, 24)
        Me.btnReset.TabIndex = 4
        Me.btnReset.Text = "リセット(&R)"
        Me.tpToolTip.SetToolTip(Me.btnReset, "検索対象のファイル一覧をリセットします")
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
        'tbInspect
        '
        Me.tbInspect.Location = New System.Drawing.Point(459, 52)
        Me.tbInspect.MaxLength = 0
        Me.tbInspect.Multiline = True
        Me.tbInspect.Name = "tbInspect"
        Me.tbInspect.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbInspect.Size = New System.Drawing.Size(384, 440)
        Me.tbInspect.TabIndex = 8
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(347, 12)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(80, 16)
        Me.lblVersion.TabIndex = 5
        Me.lblVersion.Text = "Ver. 1.0.0.0"
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(24, 170)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 14)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "ファイルの種類"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.llbMessage)
        Me.GroupBox1.ForeColor = System.Drawing.Color.Red
        Me.GroupBox1.Location = New System.Drawing.Point(16, 388)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(368, 40)
        Me.GroupBox1.TabIndex = 18
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "お知らせ"
        '
        'chkFax
        '
        Me.chkFax.Location = New System.Drawing.Point(240, 220)
        Me.chkFax.Name = "chkFax"
        Me.chkFax.Size = New System.Drawing.Size(80, 24)
        Me.chkFax.TabIndex = 9
        Me.chkFax.Text = "FAX(&F)"
        '
        'chkDelAllDupe
        '
        Me.chkDelAllDupe.Checked = True
        Me.chkDelAllDupe.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDelAllDupe.Enabled = False
        Me.chkDelAllDupe.Location = New System.Drawing.Point(192, 300)
        Me.chkDelAllDupe.Name = "chkDelAllDupe"
        Me.chkDelAllDupe.Size = New System.Drawing.Size(200, 24)
        Me.chkDelAllDupe.TabIndex = 14
        Me.chkDelAllDupe.Text = "ファイルをまたぐ重複も削除する(&D)"
        '
        'chkTel
        '
        Me.chkTel.Location = New System.Drawing.Point(176, 220)
        Me.chkTel.Name = "chkTel"
        Me.chkTel.Size = New System.Drawing.Size(64, 24)
        Me.chkTel.TabIndex = 8
        Me.chkTel.Text = "Tel(&T)"
        '
        'pbProgress
        '
        Me.pbProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbProgress.Location = New System.Drawing.Point(166, 516)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(280, 16)
        Me.pbProgress.TabIndex = 9
        '
        'stStatus
        '
        Me.stStatus.Location = New System.Drawing.Point(0, 512)
        Me.stStatus.Name = "stStatus"
        Me.stStatus.Size = New System.Drawing.Size(448, 22)
        Me.stStatus.SizingGrip = False
        Me.stStatus.TabIndex = 7
        '
        'chkMail
        '
        Me.chkMail.Location = New System.Drawing.Point(312, 220)
        Me.chkMail.Name = "chkMail"
        Me.chkMail.Size = New System.Drawing.Size(80, 24)
        Me.chkMail.TabIndex = 10
        Me.chkMail.Text = "メール(&M)"
        '
        'tmTimer1
        '
        Me.tmTimer1.Interval = 820
        '
        'chkName
        '
        Me.chkName.Checked = True
        Me.chkName.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkName.Location = New System.Drawing.Point(32, 220)
        Me.chkName.Name = "chkName"
        Me.chkName.Size = New System.Drawing.Size(72, 24)
        Me.chkName.TabIndex = 6
        Me.chkName.Text = "名称(&N)"
        '
        'rbToOriginal
        '
        Me.rbToOriginal.Location = New System.Drawing.Point(32, 300)
        Me.rbToOriginal.Name = "rbToOriginal"
        Me.rbToOriginal.Size = New System.Drawing.Size(160, 24)
        Me.rbToOriginal.TabIndex = 13
        Me.rbToOriginal.Text = "元のファイルに反映する(&2)"
        '
        'rbToOneFile
        '
        Me.rbToOneFile.Checked = True
        Me.rbToOneFile.Location = New System.Drawing.Point(32, 276)
        Me.rbToOneFile.Name = "rbToOneFile"
        Me.rbToOneFile.Size = New System.Drawing.Size(160, 24)
        Me.rbToOneFile.TabIndex = 12
        Me.rbToOneFile.TabStop = True
        Me.rbToOneFile.Text = "1つのファイルにまとめる(&1)"
        '
        'chkAddress
        '
        Me.chkAddress.Checked = True
        Me.chkAddress.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAddress.Location = New System.Drawing.Point(104, 220)
        Me.chkAddress.Name = "chkAddress"
        Me.chkAddress.Size = New System.Drawing.Size(72, 24)
        Me.chkAddress.TabIndex = 7
        Me.chkAddress.Text = "住所(&A)"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 260)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(232, 24)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "3.結果の出力方法を指定してください"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 204)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(381, 24)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "2.重複とみなす条件を指定してください　（無指定の場合は単純に結合します）"
        '
        'tpTab1
        '
        Me.tpTab1.Controls.Add(Me.chkMail)
        Me.tpTab1.Controls.Add(Me.chkFax)
        Me.tpTab1.Controls.Add(Me.chkDelAllDupe)
        Me.tpTab1.Controls.Add(Me.chkTel)
        Me.tpTab1.Controls.Add(Me.chkName)
        Me.tpTab1.Controls.Add(Me.rbToOriginal)
        Me.tpTab1.Controls.Add(Me.rbToOneFile)
        Me.tpTab1.Controls.Add(Me.chkAddress)
        Me.tpTab1.Controls.Add(Me.Label4)
        Me.tpTab1.Controls.Add(Me.Label2)
        Me.tpTab1.Controls.Add(Me.GroupBox1)
        Me.tpTab1.Controls.Add(Me.cmbFormat)
        Me.tpTab1.Controls.Add(Me.btnExec)
        Me.tpTab1.Controls.Add(Me.listBoxFiles)
        Me.tpTab1.Controls.Add(Me.Label1)
        Me.tpTab1.Controls.Add(Me.Label3)
        Me.tpTab1.Controls.Add(Me.btnExit)
        Me.tpTab1.Controls.Add(Me.btnReset)
        Me.tpTab1.Controls.Add(Me.Label5)
        Me.tpTab1.Location = New System.Drawing.Point(4, 21)
        Me.tpTab1.Name = "tpTab1"
        Me.tpTab1.Size = New System.Drawing.Size(400, 439)
        Me.tpTab1.TabIndex = 0
        Me.tpTab1.Text = "重複削除"
        '
        'tcTab1
        '
        Me.tcTab1.Controls.Add(Me.tpTab1)
        Me.tcTab1.Location = New System.Drawing.Point(19, 28)
        Me.tcTab1.Name = "tcTab1"
        Me.tcTab1.SelectedIndex = 0
        Me.tcTab1.Size = New System.Drawing.Size(408, 464)
        Me.tcTab1.TabIndex = 6
        '
        'DelDupeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(448, 534)
        Me.Controls.Add(Me.tbInspect)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.pbProgress)
        Me.Controls.Add(Me.stStatus)
        Me.Controls.Add(Me.tcTab1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DelDupeForm"
        Me.Text = "顧客激増 重複削除 V2"
        Me.GroupBox1.ResumeLayout(False)
        Me.tpTab1.ResumeLayout(False)
        Me.tcTab1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents listBoxFiles As System.Windows.Forms.ListBox
    Friend WithEvents cmbFormat As System.Windows.Forms.ComboBox
    Friend WithEvents llbMessage As System.Windows.Forms.LinkLabel
    Friend WithEvents btnExec As System.Windows.Forms.Button
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents tpToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents tmTimer2 As System.Windows.Forms.Timer
    Friend WithEvents tbInspect As System.Windows.Forms.TextBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkFax As System.Windows.Forms.CheckBox
    Friend WithEvents chkDelAllDupe As System.Windows.Forms.CheckBox
    Friend WithEvents chkTel As System.Windows.Forms.CheckBox
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents stStatus As System.Windows.Forms.StatusBar
    Friend WithEvents chkMail As System.Windows.Forms.CheckBox
    Private WithEvents tmTimer1 As System.Windows.Forms.Timer
    Friend WithEvents chkName As System.Windows.Forms.CheckBox
    Friend WithEvents rbToOriginal As System.Windows.Forms.RadioButton
    Friend WithEvents rbToOneFile As System.Windows.Forms.RadioButton
    Friend WithEvents chkAddress As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tpTab1 As System.Windows.Forms.TabPage
    Friend WithEvents tcTab1 As System.Windows.Forms.TabControl

End Class
