' Fetches a page by GET or form POST with a WebClient on a worker thread, decodes the bytes with a
' named or detected encoding, and exposes the text, error flag and exception through getters that
' callers poll. Each openUrl or postQuery stores the request in fields and starts ThreadMethod on
' a new thread. It then either returns at once, leaving the caller to poll isBusy, or blocks while
' pumping Windows messages until the worker ends or the timeout passes. The worker writes Html,
' Exception and ErrorFlag, runs the AfterDownloadComplete hook and then, if asked, clears the busy
' flag. POST data must be built with resetQuery and addQuery before postQuery.
Imports System.Net
Imports System.Text
Imports System.Collections.Specialized
Imports System.Windows.Forms

Public Class WebClientWrapper : Implements IDisposable
    ''' <summary>
    ''' One client is shared by every request, so its headers persist between calls, and a later
    ''' request waits in ThreadMethod while the client reports IsBusy.
    ''' </summary>
    Protected wc As WebClient

    ''' <summary>
    ''' Set by the worker on any failure and by the blocking paths on timeout; cleared when a
    ''' request starts.
    ''' </summary>
    Public ErrorFlag As Boolean

    Protected BusyBrowser As Boolean
    Protected Html As String
    Protected Url As String
    Protected EncodingName As String
    Protected Exception As WebException
    ''' <summary>
    ''' When False, BusyBrowser stays True after the fetch until reset is called or a subclass
    ''' clears it, for example in AfterDownloadComplete.
    ''' </summary>
    Protected ResetBusyAfterDownload As Boolean
    ''' <summary>
    ''' Applies only to the blocking paths; 20 s gives 20*1000/50 = 400 polls of 50 ms.
    ''' </summary>
    Protected TimeoutSec As Integer = 20
    Private BusyThread As Boolean
    ''' <summary>
    ''' Nothing until resetQuery is called; addQuery throws before that.
    ''' </summary>
    Private query As NameValueCollection
    ''' <summary>
    ''' Makes the worker choose UploadValues over DownloadData; openUrl sets it to False and
    ''' postQuery to True.
    ''' </summary>
    Private isPost As Boolean

    ''' <summary>
    ''' Holds only threads started by openUrl; postQuery keeps its thread in a local, so Dispose can
    ''' abort only an openUrl worker.
    ''' </summary>
    Private threadA As System.Threading.Thread

    Public Sub New()
        MyBase.New()
        Me.wc = New WebClient
        Me.wc.Proxy = WebRequest.DefaultWebProxy
        ' Headers set here go out with every request the shared client makes.
        Me.wc.Headers.Add("Accept-Language", "ja")
    End Sub

    ''' <summary>
    ''' 内部変数のリセット
    ''' </summary>
    Public Sub reset()
        ' Clears state only; a worker that is still running can overwrite these fields when it
        ' ends.
        Me.BusyBrowser = False
        Me.ErrorFlag = False
        Me.Html = Nothing
        Me.Url = ""
        Me.Exception = Nothing
    End Sub

    ''' <summary>
    ''' 指定されたURLを "UTF-8" 指定で開く
    ''' </summary>
    ''' <param name="url">開きたいURL</param>
    ''' <param name="ResetBusyAfterDownload">ダウンロード完了後にBusyBrowserをリセットするならTrue</param>
    Public Overloads Sub openUrl(ByVal url As String, Optional ByVal ResetBusyAfterDownload As Boolean = True)
        ' The short overloads default to UTF-8 and to the non-blocking mode (IsSingleThread
        ' False).
        Me.openUrl(url, "UTF-8", ResetBusyAfterDownload)
    End Sub

    ''' <summary>
    ''' 指定されたURLを任意の文字コード指定で開く
    ''' </summary>
    ''' <param name="url">開きたいURL</param>
    ''' <param name="encoding">文字コードを指定</param>
    ''' <param name="ResetBusyAfterDownload">ダウンロード完了後にBusyBrowserをリセットするならTrue</param>
    Public Overloads Sub openUrl(ByVal url As String, ByVal encoding As String, Optional ByVal ResetBusyAfterDownload As Boolean = True)
        Me.openUrl(url, encoding, ResetBusyAfterDownload, False)
    End Sub

    ''' <summary>
    ''' 指定されたURLを任意の文字コード、同期・非同期指定で開く
    ''' </summary>
    ''' <param name="url">開きたいURL</param>
    ''' <param name="encoding">文字コードを指定</param>
    ''' <param name="ResetBusyAfterDownload">ダウンロード完了後にBusyBrowserをリセットするならTrue</param>
    ''' <param name="IsSingleThread">メインスレッドと並行処理を行う（非同期）ならTrue</param>
    Public Overloads Sub openUrl(ByVal url As String, ByVal encoding As String, _
                                 ByVal ResetBusyAfterDownload As Boolean, ByVal IsSingleThread As Boolean)
        ' A new thread is made for each call; the fields below are written before Start so that
        ' the worker reads this request's values.
        threadA = New Threading.Thread(AddressOf ThreadMethod)
        BusyBrowser = True
        ErrorFlag = False
        Me.Url = url
        EncodingName = encoding
        Me.ResetBusyAfterDownload = ResetBusyAfterDownload
        Me.isPost = False
        'スレッドAを開始
        threadA.Start()
        ' True makes this call block: it waits up to 60 polls (3 s) for the worker to be seen
        ' Running, then up to TimeoutSec for it to stop, calling DoEvents so the UI keeps
        ' responding. With False the method returns right after Start.
        If (IsSingleThread = True) Then
            Dim pollsLeft As Integer = 60
            'スレッドAが開始されるまでループ
            While threadA.ThreadState <> Threading.ThreadState.Running AndAlso 0 < pollsLeft
                System.Threading.Thread.Sleep(50)
                Application.DoEvents()
                pollsLeft -= 1
            End While
            'スレッドAが終了するまでループ
            pollsLeft = TimeoutSec * 1000 / 50
            While threadA.ThreadState <> Threading.ThreadState.Stopped AndAlso 0 < pollsLeft
                System.Threading.Thread.Sleep(50)
                Application.DoEvents()
                pollsLeft -= 1
            End While
            ' pollsLeft reaches 0 only when the wait ran out. A timeout aborts the worker and waits
            ' for it to end before flagging the error; an abort during the fetch leaves Html and
            ' Exception empty.
            If pollsLeft < 1 Then
                'タイムアウトになった場合
                threadA.Abort()
                Do While threadA.IsAlive
                    System.Threading.Thread.Sleep(100)
                    Application.DoEvents()
                Loop
                ' After a timeout BusyBrowser stays True: an abort that lands during the fetch is
                ' raised again at the end of the worker's catch and skips the lines that clear the
                ' flag, so reset is needed before isBusy reports False.
                ErrorFlag = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' The _SingleThread overloads are the blocking forms: they pass IsSingleThread True.
    ''' </summary>
    Public Overloads Sub openUrl_SingleThread(ByVal url As String, Optional ByVal ResetBusyAfterDownload As Boolean = True)
        Me.openUrl_SingleThread(url, "UTF-8", ResetBusyAfterDownload)
    End Sub
    Public Overloads Sub openUrl_SingleThread(ByVal url As String, ByVal encoding As String, Optional ByVal ResetBusyAfterDownload As Boolean = True)
        Me.openUrl(url, encoding, ResetBusyAfterDownload, True)
    End Sub

    Public Sub resetQuery()
        ' Replaces the collection, which both creates it and drops earlier pairs; a query is kept
        ' across posts until it is replaced here.
        Me.query = New NameValueCollection()
    End Sub

    Public Sub addQuery(ByVal name As String, ByVal value As String)
        ' A duplicate name is kept, and NameValueCollection stores both values under that name.
        Me.query.Add(name, value)
    End Sub

    Public Overloads Sub postQuery(ByVal url As String, Optional ByVal ResetBusyAfterDownload As Boolean = True)
        Me.postQuery(url, "UTF-8", ResetBusyAfterDownload)
    End Sub

    Public Overloads Sub postQuery(ByVal url As String, ByVal encoding As String, Optional ByVal ResetBusyAfterDownload As Boolean = True)
        Me.postQuery(url, encoding, ResetBusyAfterDownload, False)
    End Sub

    Public Overloads Sub postQuery(ByVal url As String, ByVal encoding As String, _
                                   ByVal ResetBusyAfterDownload As Boolean, ByVal IsSingleThread As Boolean)
        ' Same flow as openUrl except that isPost is True; this local is the only reference to the
        ' worker thread.
        Dim threadA As New Threading.Thread(AddressOf ThreadMethod)
        BusyBrowser = True
        ErrorFlag = False
        Me.Url = url
        EncodingName = encoding
        Me.ResetBusyAfterDownload = ResetBusyAfterDownload
        isPost = True
        'スレッドAを開始
        threadA.Start()
        If (IsSingleThread = True) Then
            Dim pollsLeft As Integer = 60
            'スレッドAが開始されるまでループ
            While threadA.ThreadState <> Threading.ThreadState.Running AndAlso 0 < pollsLeft
                System.Threading.Thread.Sleep(50)
                Application.DoEvents()
                pollsLeft -= 1
            End While
            'スレッドAが終了するまでループ
            pollsLeft = TimeoutSec * 1000 / 50
            While threadA.ThreadState <> Threading.ThreadState.Stopped AndAlso 0 < pollsLeft
                System.Threading.Thread.Sleep(50)
                Application.DoEvents()
                pollsLeft -= 1
            End While
            ' As in openUrl, a timeout aborts the worker and waits for it to end before flagging
            ' the error, so a late reply can't overwrite Html, ErrorFlag and BusyBrowser.
            If pollsLeft < 1 Then
                'タイムアウトになった場合
                threadA.Abort()
                Do While threadA.IsAlive
                    System.Threading.Thread.Sleep(100)
                    Application.DoEvents()
                Loop
                ErrorFlag = True
            End If
        End If

    End Sub

    Public Overloads Sub postQuery_SingleThread(ByVal url As String, Optional ByVal ResetBusyAfterDownload As Boolean = True)
        Me.postQuery_SingleThread(url, "UTF-8", ResetBusyAfterDownload)
    End Sub

    Public Overloads Sub postQuery_SingleThread(ByVal url As String, ByVal encoding As String, Optional ByVal ResetBusyAfterDownload As Boolean = True)
        Me.postQuery(url, encoding, ResetBusyAfterDownload, True)
    End Sub

    ''' <summary>
    ''' 何もする事なし
    ''' </summary>
    Public Function execJscript(ByVal sScript As String) As Boolean
        ' Always False; IeWrapper has a member of the same name that runs the script.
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
    ''' ステータス情報を返す
    ''' </summary>
    ''' <param name="ex">例外的ステータスならHttpWebExceptionオブジェクト</param>
    ''' <returns>エラーなら True、エラーでなければ False</returns>
    Public Function isError(Optional ByRef ex As WebException = Nothing) As Boolean
        ' ex receives the stored WebException; ErrorFlag can be True while ex is Nothing, after a
        ' timeout or a failure of another kind.
        ex = Me.Exception
        Return Me.ErrorFlag
    End Function

    Public Function isVisible() As Boolean
        ' No window exists, so this is always False, and setVisible below does nothing.
        Return False
    End Function

    Public Sub setVisible(ByVal bStatus As Boolean)
    End Sub

    ''' <summary>
    ''' 取得した HTML を返す
    ''' </summary>
    ''' <param name="ex">例外的ステータスならHttpWebExceptionオブジェクト</param>
    ''' <returns>html ドキュメント</returns>
    Public Function getHtml(Optional ByRef ex As WebException = Nothing) As String
        ' Read it only once isBusy is False; while the worker runs, Html still holds the previous
        ' result, or Nothing after reset.
        ex = Me.Exception
        Return Me.Html
    End Function

    Public Function getBaseAddress() As String
        ' Returns the client's BaseAddress, which nothing in this class sets; the requested
        ' address is kept in Url instead.
        Return wc.BaseAddress
    End Function

    Private Sub ThreadMethod()
        ' Returns before AfterDownloadComplete; BusyBrowser is cleared as after a download.
        If Url = "about:blank" OrElse Url = "" Then
            If Me.ResetBusyAfterDownload Then BusyBrowser = False
            Exit Sub
        End If
        '非同期でWebからファイルを読み込む
        BusyThread = True
        ' Adding the header can throw; the failure is swallowed so the fetch goes on either way.
        Try
            'でたらめなUserAgent文字列をセット
            wc.Headers.Add("User-Agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1; SV1; .NET CLR 1.1.4322; NET CLR 1.0.3705)")
        Catch ex As Exception
            '既に使用していた場合はエラー発生するがスルー
        End Try
        ' Waits in 100 ms steps, with no limit, while the shared client reports IsBusy.
        Try
            '四（1-2）回目以降はbusyをチェック
            While wc.IsBusy
                System.Threading.Thread.Sleep(100)
            End While
            ' UploadValues sends the query as a form POST and DownloadData makes a GET; both block
            ' this worker thread, not the caller.
            Dim bytesResult As Byte()
            ' GetかPostの種類に応じてリクエストを送信
            If Me.isPost Then
                bytesResult = wc.UploadValues(Url, Me.query)
            Else
                bytesResult = wc.DownloadData(Url)
            End If
            Dim ec As Encoding
            ' "auto" in any letter case runs GetCode on the raw bytes, and Shift_JIS is used when
            ' it finds nothing. EncodingName is then replaced by the chosen WebName so a subclass
            ' hook can read it. Any other value must be a name Encoding.GetEncoding knows.
            If Me.EncodingName.ToLower = "auto" Then
                ec = WebClientWrapper.GetCode(bytesResult)
                If ec Is Nothing Then
                    ec = Encoding.GetEncoding("Shift_JIS")
                End If
                Me.EncodingName = ec.WebName
            Else
                ec = Encoding.GetEncoding(Me.EncodingName)
            End If
            'HTML取得
            Html = ec.GetString(bytesResult)
            ' A successful fetch clears any earlier error state.
            Exception = Nothing
            ErrorFlag = False
        Catch ex As WebException
            ' The WebException is kept for isError and getHtml, and Html becomes Nothing.
            Html = Nothing
            Exception = ex
            ErrorFlag = True
        Catch ex As Exception
            ' Any other failure (an unknown encoding name, a POST without resetQuery, a request
            ' while the shared client is busy) is an error without a WebException.
            Html = Nothing
            Exception = Nothing
            ErrorFlag = True
        Finally
            BusyThread = False
        End Try
        ' ダウンロード後の作業実行
        Me.AfterDownloadComplete()
        ' The hook runs after success and failure alike, before the busy flag is cleared.
        If Me.ResetBusyAfterDownload Then
            BusyBrowser = False
        End If
    End Sub

    ''' <summary>
    ''' ダウンロード完了後に行う事を記述する
    ''' </summary>
    Protected Overridable Sub AfterDownloadComplete()
    End Sub

    ''' <summary>
    ''' 文字コードを適当に推定する関数
    ''' </summary>
    ''' <param name="byts">調べたい文字列</param>
    ''' <returns>Encodingオブジェクト</returns>
    Public Shared Function GetCode(ByVal byts As Byte()) As Encoding
        ' Scores the bytes in several passes and returns the encoding whose score is strictly
        ' highest; it returns Nothing when no score leads or the array is empty.
        Dim byt1, byt2 As Byte
        Dim i, lenB, ifJIS, ifEUC, ifSJIS, ifUTF8, ifUTF16 As Integer
        lenB = byts.Length
        ifJIS = 0 'Jis
        ifSJIS = 0 'MS932,Shift_JIS,Windows-31j
        ifEUC = 0 'euc-jp
        ifUTF8 = 0 'utf-8
        ifUTF16 = 0 'utf-16
        ' The first pass counts bytes at or below 6, or equal to 127 or 255, and any such byte
        ' ends detection. A zero byte that follows a byte up to &H7F, and is neither the first nor
        ' the last byte, marks the text as UTF-16.
        For i = 0 To lenB - 1
            If byts(i) <= 6 OrElse byts(i) = 127 OrElse byts(i) = 255 Then
                ifJIS += 1
                If lenB - 1 > i AndAlso byts(i) = 0 AndAlso i > 0 AndAlso byts(i - 1) <= &H7F Then ifUTF16 += 1
            End If
        Next i

        ' Example: {&H41, 0, &H42, 0}: the zero at i=1 follows &H41, so Encoding.Unicode is
        ' returned; the zero at i=3 is skipped by lenB-1 > i. A lone 255 with no such zero returns
        ' Nothing.
        If ifJIS > 0 Then
            If ifUTF16 > 0 Then
                Return Encoding.Unicode
            Else
                Return Nothing
            End If
        End If
        ' The second pass looks for a &H1B byte; if the next byte is &H80 or more it returns
        ' ASCII, and each of the listed sequences returns code page 50220. The lenB checks keep
        ' i+2 through i+5 inside the array.
        For i = 0 To lenB - 2
            byt1 = byts(i)
            byt2 = byts(i + 1)
            If byt1 = &H1B Then
                If byt2 >= &H80 Then
                    Return Encoding.ASCII
                ElseIf lenB - 2 > i AndAlso byt2 = &H24 AndAlso byts(i + 2) = &H40 Then
                    Return Encoding.GetEncoding(50220)
                ElseIf lenB - 2 > i AndAlso byt2 = &H24 AndAlso byts(i + 2) = &H42 Then
                    Return Encoding.GetEncoding(50220)
                ElseIf lenB - 5 > i AndAlso byt2 = &H26 AndAlso byts(i + 2) = &H40 AndAlso byts(i + 3) = &H1B AndAlso byts(i + 4) = &H24 AndAlso byts(i + 5) = &H42 Then
                    Return Encoding.GetEncoding(50220)
                ElseIf lenB - 3 > i AndAlso byt2 = &H24 AndAlso byts(i + 2) = &H28 AndAlso byts(i + 3) = &H44 Then
                    Return Encoding.GetEncoding(50220)
                ElseIf lenB - 2 > i AndAlso byt2 = &H28 AndAlso (byts(i + 2) = &H42 OrElse byts(i + 2) = &H4A) Then
                    Return Encoding.GetEncoding(50220)
                ElseIf lenB - 2 > i AndAlso byt2 = &H28 AndAlso byts(i + 2) = &H49 Then
                    Return Encoding.GetEncoding(50220)
                End If
            End If
        Next i

        ' Each pass below adds the length of every matching pair or triple and moves i past it,
        ' because changing the For counter inside the body skips those bytes.
        For i = 0 To lenB - 2
            byt1 = byts(i)
            byt2 = byts(i + 1)
            If ((byt1 >= &H81 AndAlso byt1 <= &H9F) OrElse (byt1 >= &HE0 AndAlso byt1 <= &HFC)) _
               AndAlso ((byt2 >= &H40 AndAlso byt2 <= &H7E) OrElse (byt2 >= &H80 AndAlso byt2 <= &HFC)) _
               Then
                ifSJIS += 2
                i += 1
            End If
        Next i
        For i = 0 To lenB - 2
            byt1 = byts(i)
            byt2 = byts(i + 1)
            If ((byt1 >= &HA1 AndAlso byt1 <= &HFE) AndAlso (byt2 >= &HA1 AndAlso byt2 <= &HFE)) _
               OrElse (byt1 = &H8E AndAlso (byt2 >= &HA1 AndAlso byt2 <= &HDF)) Then
                ifEUC += 2
                i += 1
            ElseIf lenB - 2 > i AndAlso byt1 = &H8E AndAlso _
                                        (byt2 >= &HA1 AndAlso byt2 <= &HFE) AndAlso _
                                        (byts(i + 2) >= &HA1 AndAlso byts(i + 2) <= &HFE) _
                                        Then
                ifEUC += 3
                i += 2
            End If
        Next i
        For i = 0 To lenB - 2
            byt1 = byts(i)
            byt2 = byts(i + 1)
            If (byt1 >= &HC0 AndAlso byt1 <= &HDF) _
               AndAlso (byt2 >= &H80 AndAlso byt2 <= &HBF) _
               Then
                ifUTF8 += 2
                i += 1
            ElseIf lenB - 2 > i AndAlso byt1 >= &HE0 AndAlso byt1 <= &HEF AndAlso _
                                        (byt2 >= &H80 AndAlso byt2 <= &HBF) AndAlso _
                                        (byts(i + 2) >= &H80 AndAlso byts(i + 2) <= &HBF) _
                                        Then
                ifUTF8 += 3
                i += 2
            End If
        Next i
        ' Example: {&H82, &HA0} matches the first pass's ranges, so ifSJIS is 2; the other two
        ' passes find nothing, so 932 is returned. Pure ASCII leaves every score at 0, and that
        ' tie returns Nothing.
        If ifEUC > ifSJIS AndAlso ifEUC > ifUTF8 Then
            Return Encoding.GetEncoding(51932)
        ElseIf ifSJIS > ifEUC AndAlso ifSJIS > ifUTF8 Then
            Return Encoding.GetEncoding(932)
        ElseIf ifUTF8 > ifEUC AndAlso ifUTF8 > ifSJIS Then
            Return Encoding.UTF8
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Aborts only the thread held in the threadA field, then disposes the shared client; failures
    ''' are swallowed and disposedValue is set regardless, so later calls do nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            '独自の終了処理
            Try
                If threadA IsNot Nothing AndAlso _
                   threadA.IsAlive Then
                    ' スレッドAがまだ動いている場合は kill してやる
                    threadA.Abort()
                End If
                ' WebClientをdispose
                Me.wc.Dispose()
                ' After this, a request fails inside the worker on the Nothing client and ends
                ' with ErrorFlag True and no exception.
                Me.wc = Nothing
            Catch ex As Exception
                'エラーはスルー
            End Try
        End If
        Me.disposedValue = True
    End Sub

    Private disposedValue As Boolean = False
#Region " IDisposable Support "

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
