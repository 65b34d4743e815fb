' Drives an Internet Explorer instance over COM so that pages can be loaded, read as HTML and
' scripted, and hidden by moving its window to a screen corner. The constructor records the
' primary screen size and creates the browser. openUrl marks the wrapper busy and navigates; the
' document events then capture the IHTMLDocument3, the URL and the outer HTML, and clear the busy
' flag. Callers poll isBusy until it is False before they read getDocument3 or call execJScript.
' Dispose releases the document and quits the browser.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports SHDocVw
Imports mshtml

Public Class IeWrapper : Implements IDisposable

    ''' <summary>
    ''' WithEvents lets the DocumentComplete and DownloadComplete handlers bind through Handles; the
    ''' object comes from CreateObject, so it is Nothing until initializeBrowser succeeds.
    ''' </summary>
    Protected WithEvents MyBrowser As SHDocVw.WebBrowser
    ''' <summary>
    ''' True from openUrl until a document-ready event has captured the page; reset also clears it.
    ''' </summary>
    Protected BusyBrowser As Boolean
    Protected Document3 As IHTMLDocument3
    Protected Exception As Exception
    Protected Url As String
    Protected Html As String
    ''' <summary>
    ''' Last state passed to setVisible, starting False; it lets a hide record the window position
    ''' only on a change from shown to hidden.
    ''' </summary>
    Protected visible As Boolean = False

    ''' <summary>
    ''' Top-left corner of the root window, saved at creation and on each hide and restored on each
    ''' show.
    ''' </summary>
    Protected window_pos_x As Integer = 0
    Protected window_pos_y As Integer = 0
    ''' <summary>
    ''' Primary screen size read in the constructor; hiding moves the window to (width-1, height-1).
    ''' </summary>
    Protected display_width As Integer = 0
    Protected display_height As Integer = 0

    Private disposedValue As Boolean = False
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SWP_NOMOVE As Integer = &H2
    Private Const GA_PARENT As Integer = 1
    Private Const GA_ROOT As Integer = 2
    Private Const GA_ROOTOWNER As Integer = 3

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <DllImportAttribute("user32.dll", EntryPoint:="GetAncestor", CharSet:=CharSet.Auto)> _
    Private Shared Function GetAncestor(ByVal hWnd As Integer, ByVal gaFlags As Integer) As Integer
    End Function
    <DllImportAttribute("user32.dll", EntryPoint:="SetWindowPos", CharSet:=CharSet.Auto)> _
    Private Shared Function SetWindowPos(ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, _
      ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    End Function
    <DllImportAttribute("user32.dll", EntryPoint:="GetWindowRect", CharSet:=CharSet.Auto)> _
    Private Shared Function GetWindowRect(ByVal hWnd As Integer, ByRef lpRect As RECT) As Boolean
    End Function

    Sub New()
        MyBase.New()
        Me.display_width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
        Me.display_height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
        ' Creation retries itself, so no exception leaves the constructor; if every attempt fails,
        ' a message is shown and MyBrowser may be left Nothing.
        Me.initializeBrowser()
    End Sub

    ''' <summary>
    ''' InternetExplorerオブジェクトの初期化
    ''' </summary>
    ''' <param name="retry">オブジェクトの生成に失敗した場合にリトライする回数</param>
    Protected Sub initializeBrowser(Optional ByVal retry As Integer = 0)
        ' On failure the method calls itself with retry+1 after an 800 ms wait; from the default
        ' of 0 that gives four attempts (retry 0, 1, 2, 3) before the message box. An exception
        ' from the window lookup after creation also counts as a failed attempt and leads to a new
        ' CreateObject.
        Try
            Me.MyBrowser = CreateObject("InternetExplorer.Application")
            ' オブジェクトの生成に成功した場合、親ウィンドウの現在の位置を取得する
            GetWindowPos(GetAncestor(Me.MyBrowser.HWND, GA_ROOT), Me.window_pos_x, Me.window_pos_y)
        Catch ex As Exception
            If retry < 3 Then
                Threading.Thread.Sleep(800)
                Me.initializeBrowser(retry + 1)
            Else
                ' 3回トライしてダメだった場合はエラーメッセージを出して終了
                MessageBox.Show("何らかの理由によりプログラムが正しく初期化できませんでした。" & ControlChars.CrLf & _
                                "お手数ですがプログラムを再起動してください。" & ControlChars.CrLf & _
                                ControlChars.CrLf & ex.Message, "申し訳ございません", _
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' 内部変数のリセット
    ''' </summary>
    Public Sub reset()
        ' Clears the busy flag and the captured page without navigating; Document3 goes through
        ' clearDocument3 so its COM reference is released rather than just dropped.
        Me.BusyBrowser = False
        Me.clearDocument3()
        Me.Exception = Nothing
        Me.Url = ""
        Me.Html = ""
    End Sub

    ''' <summary>
    ''' 指定されたURLを開く関数
    ''' </summary>
    ''' <param name="url">開きたいURL</param>
    Public Sub openUrl(ByVal url As String)
        ' The busy flag is set and the old document released before Navigate2, so until a document
        ' event fires, getDocument3 returns Nothing and execJScript cannot run against a stale
        ' page.
        Me.BusyBrowser = True
        Me.clearDocument3()
        Me.MyBrowser.Navigate2(url)
        ' Url holds the requested address until the load completes; the handler then replaces it
        ' with LocationURL, which may differ, for example after a redirect.
        Me.Url = url
    End Sub
    ''' <summary>
    ''' 現在開いているURLを取得する関数
    ''' </summary>
    ''' <returns>現在開いているURL</returns>
    Public Function getBaseAddress() As String
        Return Me.MyBrowser.LocationURL
    End Function

    ''' <summary>
    ''' 開いているページに対し、指定されたjavascriptを実行する
    ''' </summary>
    ''' <param name="sScript">javascriptのコード</param>
    Public Function execJScript(ByVal sScript As String) As Boolean
        ' Late-bound call through parentWindow; Document3 must be set, meaning a load has
        ' completed since the last openUrl or reset, or the call fails on Nothing. The result is
        ' always False whatever the script does.
        CObj(Me.Document3).parentWindow.execScript(sScript, "JavaScript")
        Return False
    End Function

    ''' <summary>
    ''' ブラウザが動作中かどうか調べる関数
    ''' </summary>
    ''' <returns>ブラウザが動作中の場合はTrue、そうでなくFalse</returns>
    Public Function isBusy() As Boolean
        Return BusyBrowser
    End Function

    ''' <summary>
    ''' ブラウザが可視状態かどうか調べる関数
    ''' </summary>
    ''' <returns>ブラウザが可視状態の場合はTrue、そうでなくFalse</returns>
    Public Function isVisible() As Boolean
        Return Me.MyBrowser.Visible
    End Function

    ''' <summary>
    ''' ブラウザを可視状態にする関数
    ''' </summary>
    ''' <param name="bStatus">可視状態にしたい場合はTrue、そうでなければFalse</param>
    Public Sub setVisible(ByVal bStatus As Boolean)
        Try
            If bStatus = True Then
                ' Showing moves the root window back to the saved position; SWP_NOSIZE keeps its
                ' size and the zero insert-after handle puts it at the top of the Z order.
                SetWindowPos(GetAncestor(Me.MyBrowser.HWND, GA_ROOT), 0, window_pos_x, window_pos_y, 0, 0, SWP_NOSIZE)
            Else
                ' A repeated hide skips this step, so the corner position from the first hide
                ' never overwrites the real saved one. Example: show, hide, hide records the
                ' position only on the first hide.
                If visible <> bStatus Then
                    ' 最後にfalseにした時と値が異なっていた場合
                    GetWindowPos(GetAncestor(Me.MyBrowser.HWND, GA_ROOT), Me.window_pos_x, Me.window_pos_y)
                End If
                ' Puts the window's top-left corner on the last pixel of the primary screen, for
                ' example (1919, 1079) on a 1920x1080 display, before hiding it.
                SetWindowPos(GetAncestor(Me.MyBrowser.HWND, GA_ROOT), 0, display_width - 1, display_height - 1, 0, 0, SWP_NOSIZE)
            End If
            ' Both the browser and the tracking field change only when the move succeeded; any
            ' failure goes to the message box and leaves them unchanged.
            Me.MyBrowser.Visible = bStatus
            visible = bStatus
        Catch ex As Exception
            MessageBox.Show("何らかの理由によりプログラムが正しく初期化できませんでした。" & ControlChars.CrLf & _
                            "お手数ですがプログラムを再起動してください。" & ControlChars.CrLf & _
                            ControlChars.CrLf & ex.Message, "申し訳ございません", _
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

    ''' <summary>
    ''' HTMLDocument3を返す
    ''' </summary>
    ''' <returns>HTMLDocument3をそのまま返す</returns>
    Public Function getDocument3() As IHTMLDocument3
        Return Me.Document3
    End Function

    ''' <summary>
    ''' Forwards to the download handler, which decides from ReadyState whether the page is ready,
    ''' so both events share one capture path.
    ''' </summary>
    Private Sub MyBrowser_DocumentComplete(ByVal pDisp As Object, ByRef URL As Object) Handles MyBrowser.DocumentComplete
        Me.MyBrowser_DownloadComplete()
    End Sub
    ''' <summary>
    ''' ダウンロード完了時の処理
    ''' </summary>
    Private Sub MyBrowser_DownloadComplete() Handles MyBrowser.DownloadComplete

        ' Only the interactive and complete states are accepted; earlier states leave the wrapper
        ' busy until a later event. Because both events reach this point, AfterDownloadComplete
        ' can run more than once for one navigation.
        If Me.MyBrowser.ReadyState = SHDocVw.tagREADYSTATE.READYSTATE_INTERACTIVE OrElse _
           Me.MyBrowser.ReadyState = SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE Then

            If Me.setIHTMLDocument3() Then
                Me.Url = Me.MyBrowser.LocationURL
                ' Html is the outerHTML of the first html element, so any text outside that
                ' element is not included.
                Me.Html = Me.Document3.getElementsByTagName("html").item(0).outerHTML
                ' The subclass hook runs before BusyBrowser is cleared, so a caller polling isBusy
                ' sees False only after the hook has finished.
                Me.AfterDownloadComplete()
                BusyBrowser = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' ダウンロード完了後に行う事を記述する
    ''' </summary>
    Protected Overridable Sub AfterDownloadComplete()
    End Sub
    ''' <summary>
    ''' HTMLDocument3オブジェクトを取得し、フィールドメンバに設定する
    ''' </summary>
    ''' <returns>成功した場合はTrue、失敗ならFalse</returns>
    Protected Function setIHTMLDocument3() As Boolean
        ' DocumentからIHTMLDocument3を取得し、正しく取得できた場合はTrue
        Me.Document3 = Me.MyBrowser.Document
        ' Assigning the late-bound Document to the IHTMLDocument3 field converts it; Nothing means
        ' there is no document yet, and the caller then leaves the wrapper busy.
        Return Not (Me.Document3 Is Nothing)
    End Function
    ''' <summary>
    ''' Document3オブジェクトをアンロードする関数
    ''' </summary>
    Private Sub clearDocument3()
        Try
            ' IsComObject guards the release, so a Nothing or non-COM value is just dropped;
            ' errors are ignored so that navigation and disposal carry on.
            If Not Me.Document3 Is Nothing _
               AndAlso Marshal.IsComObject(Document3) Then
                ' まず参照を手放す
                Marshal.ReleaseComObject(Me.Document3)
            End If
            ' メモリ解放
            Me.Document3 = Nothing
        Catch ex As Exception
            ' エラーはスルー
        End Try
    End Sub

    ''' <summary>
    ''' Runs its cleanup once: disposedValue is set even when cleanup fails, so later calls do
    ''' nothing. The disposing flag is not consulted.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            '独自の終了処理
            ' 予めDocument3をクリア
            Me.clearDocument3()
            If Not Me.MyBrowser Is Nothing Then
                Try
                    ' まずブラウザオブジェクトをアンロードする
                    MyBrowser.Quit()
                    ' Quit closes the browser before the reference is released; the inner Finally
                    ' clears MyBrowser even if the release throws, while a failing Quit skips both
                    ' steps and leaves the field set.
                    Try
                        '参照を手放す
                        Marshal.ReleaseComObject(MyBrowser)
                    Finally
                        '念のためNothingで明示
                        Me.MyBrowser = Nothing
                    End Try
                Catch ex As Exception
                    'エラーはスルー
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Reads the window's top-left corner through GetWindowRect; the result of that call is not
    ''' checked, so on failure the zeroed RECT gives (0, 0).
    ''' </summary>
    Private Sub GetWindowPos(ByVal hWnd As Integer, ByRef X As Integer, ByRef Y As Integer)
        Dim rc As RECT
        GetWindowRect(hWnd, rc)
        X = rc.Left
        Y = rc.Top
    End Sub
End Class
