''' <summary>
''' Confirmation dialog that shows the mail address typed on frmMain, asks for a name, and stores it
''' in frmMain.license.name, closing with OK on send or Cancel with the name cleared.
''' </summary>
Public Class ConfirmForm

    Public Sub New()
        MyBase.New()

        InitializeComponent()

    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        ' A name shorter than two characters, such as a single letter, keeps the dialog open with
        ' no result set.
        If tbName.Text.Length < 2 Then
            MessageBox.Show("お名前を入力してから [送信] ボタンをクリックしてください。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        frmMain.license.name = tbName.Text 'お名前をライセンスに受け取る
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clearing the name keeps a cancelled dialog from leaving an earlier name in the license.
        frmMain.license.name = ""
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ConfirmForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The text is built on load, so it shows frmMain.tbMail as it is when the dialog opens.
        lbConfirm.Text = String.Format("ご入力いただいたメールアドレスは {0} です。" & vbCrLf & _
            "ご確認後、お名前をご入力の上、送信ボタンをクリックしてください。", frmMain.tbMail.Text)
    End Sub
End Class
