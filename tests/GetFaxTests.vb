Imports System.Windows.Forms
Imports Timer = System.Windows.Forms.Timer

''' <summary>
''' The FAX-number search window: Form1's and WebClientEx's own code on a form made as the program
''' makes it, against the stand-in server (build-and-test.sh sets http_proxy for it).
''' </summary>
Public Class GetFaxTests
    Implements IDisposable

    Private ReadOnly folder As String = NewFolder()
    Private ReadOnly db As String = Path.Combine(folder, "kggf3.tmp")
    Private ReadOnly form As New Form1()
    Private ReadOnly license As LicenseInfo2

    Public Sub New()
        ' File.Copy throws if the target exists; the folder is new, so the copy succeeds, and a
        ' test that adds a trigger changes only this copy.
        File.Copy(Path.Combine(ProgramFolder(), "kggf.bin"), db)
        license = CType(GetMember(form, "license"), LicenseInfo2)
        ' The form's license manager is replaced by one bound to the same license object and to
        ' ".test-gf.bin", the settings file that SettingsFile_RoundTrip writes and deletes.
        SetMember(form, "mli", New ManipulateLicenseInfoEx(license, GetType(LicenseInfo2), ".test-gf.bin"))
        ' Accuracy starts at 1, so FreeEdition_HighSpeedAndAccuracyAboveOneRefused can check that
        ' a refused slider move leaves it there.
        license.rate = 1
        SetMember(form, "sFileMdb", db)
        SetMember(form, "bIsWorking", True)
        ' The module's frmMain field is set to this form, so code that reaches the main form
        ' through MyModule acts on the test's form.
        form.GetType().Assembly.GetType("MyModule").GetField("frmMain").SetValue(Nothing, form)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Both timers stop first so that no tick runs against the form once the test is over.
        Ctl(Of Timer)(form, "tmTimer1").Stop()
        Ctl(Of Timer)(form, "tmTimer2").Stop()
        ' bStop is the same flag that the stop question's Yes sets, as
        ' StopQuestion_CancelGoesOn_YesKeepsTheRunForResuming checks.
        SetMember(form, "bStop", True)
        ' GetFaxForm_Load never ran; the form's own Dispose would save .gf.bin and end the thread.
        GC.SuppressFinalize(form)
    End Sub

    ''' <summary>
    ''' Builds one format-0 line of twelve quoted fields: name, tel, an empty field, fax, postcode,
    ''' prefecture and six empty fields. For example, Row("港屋", "045-222-3333") gives
    ''' "港屋","045-222-3333","","","100-0001","東京都" and six "". Save writes rows back in this column
    ''' order.
    ''' </summary>
    Private Function Row(ByVal name As String, ByVal tel As String, Optional ByVal fax As String = "") As String
        Return String.Join(",", {name, tel, "", fax, "100-0001", "東京都", "", "", "", "", "", ""}.Select(Function(v) """" & v & """"))
    End Function

    ''' <summary>
    ''' The format is chosen before copyFile2Mdb runs, since the tests import differently laid-out
    ''' lines under formats 0, 1 and 2. The file is written in Shift_JIS as list&lt;format&gt;.csv
    ''' in the test's folder.
    ''' </summary>
    Private Sub Load(ByVal format As Integer, ByVal ParamArray lines As String())
        Ctl(Of ComboBox)(form, "cmbFormat").SelectedIndex = format
        CallPrivate(form, "copyFile2Mdb", WriteList(folder, "list" & format & ".csv", lines))
    End Sub

    ''' <summary>As btnExec_Click starts a run: 12 clients, all idle, then the timer's ticks.</summary>
    Private Sub RunSearch()
        CallPrivate(form, "redimWebClient", 11)
        ' As at start-up, each client first loads its start page; a run begins once they are idle.
        Dim clients As WebClientEx() = CType(GetMember(form, "wcWebClient"), WebClientEx())
        ' This wait has no time limit, unlike the search loop below, which gives up after 60
        ' seconds.
        Do While clients.Any(Function(c) c.isBusy())
            Threading.Thread.Sleep(100)
        Loop
        Query(db, "update t_browser set status=1")
        Dim until As Date = Now.AddSeconds(60)
        ' Query returns column texts, so the count is compared with "0". The loop ends when no row
        ' that is to be saved is still pending (status 1 or 2) without a fax, or when the deadline
        ' passes.
        Do While Query(db, "select count(*) from t_data where status in (1,2) and has_fax=0 and flag_save=1")(0)(0) <> "0" AndAlso Now < until
            ' The tick is called directly rather than on the timer's interval, and DoEvents lets
            ' the clients' completions and other queued messages run between ticks.
            CallPrivate(form, "tmTimer1_Tick", form, EventArgs.Empty)
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
        ' Stopping the timer keeps it from ticking during the Save that follows.
        Ctl(Of Timer)(form, "tmTimer1").Stop()
    End Sub

    ''' <summary>After a refused registration: no product, no key, the unregistered title.</summary>
    Private Sub AssertUnregistered()
        Assert.Equal(0, license.productId)
        Assert.Equal("", license.key)
        Assert.EndsWith("無料版（未登録）", form.Text)
    End Sub

    Private Function Save() As String()
        ' Every call writes the same out.csv, so a second Save in one test overwrites the first.
        Dim out As String = Path.Combine(folder, "out.csv")
        CallPrivate(form, "saveDataToFileSQLite", out, False, False)
        Return File.ReadAllLines(out)
    End Function

    <Fact>
    Sub StartUp_LicenceServerRefuses_TitleShowsTheUnregisteredFreeEdition()
        ' A nonzero product id beforehand shows that getLicenseInfo itself drops it to 0 when the
        ' server refuses, before setTitle reads it.
        license.productId = 6
        CallPrivate(form, "getLicenseInfo")
        CallPrivate(form, "setTitle", license.productId)
        Assert.Equal(0, license.productId)
        Assert.EndsWith("無料版（未登録）", form.Text)
    End Sub

    <Fact>
    Sub FileList_AcceptsCsvAndTxtOnly_ResetClears()
        ' The paths are judged by their extension: the .csv and .txt paths are listed in drop
        ' order, the .xls one is left out, and the status bar shows the refusal.
        Dim list As ListBox = Drop(form, "/tmp/a.csv", "/tmp/b.txt", "/tmp/c.xls")
        Assert.Equal({"/tmp/a.csv", "/tmp/b.txt"}, list.Items.Cast(Of String)())
        Assert.Equal(" CSV以外はドロップできません", Ctl(Of StatusBar)(form, "stStatus").Text)
        CallPrivate(form, "btnReset_Click", form, EventArgs.Empty)
        Assert.Empty(list.Items)
    End Sub

    <Fact>
    Sub Format0_SearchFindsTheFaxOnTheShopPage()
        Load(0, Row("山田商店", "03-1234-5678"), Row("みどり花店", "06-6987-6543"), Row("港屋", "045-222-3333"), Row("既知", "03-0000-1111", "03-0000-1112"))
        ' Each row's search URL is built at import. The tel's hyphens become spaces inside quotes,
        ' followed by FAX, so "03-1234-5678" gives query=%2203+1234+5678%22+FAX.
        Dim urls As List(Of String()) = Query(db, "select url, status, has_fax from t_data order by id_data")
        Assert.StartsWith("http://api.search.yahoo.co.jp/WebSearchService/V1/webSearch?appid=YOUR_APP_ID&results=1&", urls(0)(0))
        Assert.Contains("query=%2203+1234+5678%22+FAX", urls(0)(0))
        ' The row that already has a fax gets no URL, status 1 and has_fax 1. The run's loop
        ' therefore does not wait on it, yet Save still writes it.
        Assert.Equal({"", "1", "1"}, urls(3))
        RunSearch()
        Dim lines As String() = Save()
        ' After the run, the found fax fills the fourth column and the page it came from fills the
        ' eighth; the other fields keep their imported values.
        Assert.Equal("""山田商店"",""03-1234-5678"","""",""03-1234-5679"",""100-0001"",""東京都"","""",""http://shops.example/shop_a.sjis.html"","""","""","""",""""", lines(0))
        Assert.StartsWith("""みどり花店"",""06-6987-6543"","""",""06-6987-6544""", lines(1))
        ' A row whose search found nothing keeps an empty fax column.
        Assert.StartsWith("""港屋"",""045-222-3333"","""","""",", lines(2))
        Assert.StartsWith("""既知"",""03-0000-1111"","""",""03-0000-1112""", lines(3))
    End Sub

    <Fact>
    Sub TwoStep_TheReplyCarriesTheFaxOrSendsTheRowOnToTheSearch()
        ' Format-1 lines are an unquoted name and tel, optionally followed by more fields. The
        ' first row's URL asks the getfax server with the tel rather than a web search.
        Load(1, "浪速商会,06-6123-4567,大阪,本店", "山田商店,03-1234-5678", "港屋,045-222-3333")
        Assert.StartsWith("http://203.0.113.10/getfax.php?tel=06-6123-4567&id=getfax&", Query(db, "select url from t_data order by id_data")(0)(0))
        RunSearch()
        ' Saved format-1 lines put the fax straight after the tel and keep the extra fields after
        ' it, with an empty field where no fax was found.
        Assert.Equal({"""浪速商会"",""06-6123-4567"",""06-6123-4568"",""大阪"",""本店""", """山田商店"",""03-1234-5678"",""03-1234-5679""", """港屋"",""045-222-3333"","""""}, Save())
        ' Saving again after switching to format 2 drops the name: the first row comes out as tel,
        ' fax and the extra fields. The layout is therefore taken from the combo at save time.
        Ctl(Of ComboBox)(form, "cmbFormat").SelectedIndex = 2
        Assert.Equal("""06-6123-4567"",""06-6123-4568"",""大阪"",""本店""", Save()(0))
    End Sub

    <Fact>
    Sub BackToTheOriginalFiles_EachGetsItsOwnRows()
        ' Format 2 here reads each line as a tel alone, so a.csv holds one row and b.csv holds
        ' two.
        Ctl(Of ComboBox)(form, "cmbFormat").SelectedIndex = 2
        Dim a As String = WriteList(folder, "a.csv", "03-1111-1111")
        Dim b As String = WriteList(folder, "b.csv", "03-2222-2222", "03-3333-3333")
        CallPrivate(form, "copyFile2Mdb", a)
        CallPrivate(form, "copyFile2Mdb", b)
        Dim outDir As String = NewFolder()
        ' These calls write, under outDir, a file named like each source and holding only that
        ' source's rows: one row for a.csv and two for b.csv.
        CallPrivate(form, "saveDataToFileSQLite", a, outDir, False, True)
        CallPrivate(form, "saveDataToFileSQLite", b, outDir, False, True)
        ' The single row comes back as its tel plus an empty fax field.
        Assert.Equal({"""03-1111-1111"","""""}, File.ReadAllLines(Path.Combine(outDir, "a.csv")))
        Assert.Equal(2, File.ReadAllLines(Path.Combine(outDir, "b.csv")).Length)
    End Sub

    <Fact>
    Sub MergeProgramMissing_AskedForAndCancelSearchesWithoutMerging()
        CallPrivate(form, "redimWebClient", 11)
        Ctl(Of ComboBox)(form, "cmbFormat").SelectedIndex = 0
        Ctl(Of CheckBox)(form, "chkDelDupe").Checked = True
        Ctl(Of ListBox)(form, "listBoxFiles").Items.Add(WriteList(folder, "list.csv", Row("山田商店", "03-1234-5678")))
        ' A new, empty folder is given as the merge program's path, so the program is not found
        ' there.
        license.PathDelDupe = NewFolder()
        ' OK answers the first dialog. Cancel answers the not-found question, which is the last
        ' one seen, and the search then starts without the merge.
        Using d As New DialogAnswerer(Press("OK"), Press("Cancel"))
            CallPrivate(form, "btnExec_Click", form, EventArgs.Empty)
            Assert.StartsWith("外部プログラムが見つかりませんでした", d.Seen.Last())
        End Using
        Assert.True(Ctl(Of Timer)(form, "tmTimer1").Enabled)
        Assert.Equal(" FAX番号を検索しています...", Ctl(Of StatusBar)(form, "stStatus").Text)
    End Sub

    <Fact>
    Sub ReadingFailsInTheDatabase_TheErrorShows_NoRowIsCounted()
        ' The trigger aborts the insert of the second row only, so the import fails partway, after
        ' the first row went in.
        Query(db, "create trigger refuse before insert on t_data when new.tel='045-222-3333' begin select raise(abort, 'refused'); end")
        Ctl(Of ComboBox)(form, "cmbFormat").SelectedIndex = 0
        Dim list As String = WriteList(folder, "list.csv", Row("山田商店", "03-1234-5678"), Row("港屋", "045-222-3333"))
        Using d As New DialogAnswerer(Press("Cancel"))
            ' copyFile2Mdb returns False and shows exactly one error dialog, answered with Cancel.
            Assert.False(CBool(CallPrivate(form, "copyFile2Mdb", list)))
            Assert.Single(d.Seen)
        End Using
        ' Neither the target count nor the table keeps anything; the first row's insert is gone
        ' too.
        Assert.Equal(0, GetMember(form, "nTarget"))
        Assert.Empty(Query(db, "select id_data from t_data"))
    End Sub

    <Fact>
    Sub StopQuestion_CancelGoesOn_YesKeepsTheRunForResuming()
        ' The button shows the stop caption, as during a run, so the click asks the stop question.
        Ctl(Of Button)(form, "btnExec").Text = "中止(&S)"
        Dim search As Timer = Ctl(Of Timer)(form, "tmTimer1")
        ' An hour-long interval keeps the timer enabled without letting it tick during the test.
        search.Interval = 3600000
        search.Start()
        Using New DialogAnswerer(Press("Cancel"))
            CallPrivate(form, "btnExec_Click", form, EventArgs.Empty)
        End Using
        ' Cancel leaves the run going: bStop stays False and the timer stays on.
        Assert.False(CBool(GetMember(form, "bStop")))
        Assert.True(search.Enabled)
        Using New DialogAnswerer(Press("Yes"))
            CallPrivate(form, "btnExec_Click", form, EventArgs.Empty)
        End Using
        Assert.True(CBool(GetMember(form, "bStop")))
        Assert.True(CBool(GetMember(form, "bNoSave")))
        Assert.False(search.Enabled)
    End Sub

    <Fact>
    Sub Resume_CountsTheUnfinishedRun()
        Load(2, "03-1111-1111", "03-2222-2222", "03-3333-3333", "03-4444-4444")
        ' The first row is marked in progress (status 2) and the third and fourth as status 3; the
        ' second keeps its imported status.
        Query(db, "update t_data set status=2 where id_data=(select min(id_data) from t_data)")
        Query(db, "update t_data set status=3 where id_data>(select min(id_data)+1 from t_data)")
        ' The three counts are ByRef, so CallPrivate's lookup by argument types fails and it falls
        ' back to the method name; the results come back in this array.
        Dim args As Object() = {0, 0, 0}
        Using New DialogAnswerer(Press("Yes"))
            Assert.True(CBool(CallPrivate(form, "isResume", args)))
        End Using
        ' With four rows, two of them at status 3, the counts come back as 4, 4 and 2.
        Assert.Equal({4, 4, 2}, args.Cast(Of Integer)())
        ' Resuming also puts the in-progress row back, leaving no row at status 2.
        Assert.Equal("0", Query(db, "select count(*) from t_data where status=2")(0)(0))
    End Sub

    <Fact>
    Sub FreeRegistration_EmptyMailAndShortNameRefused_ServerRefuses()
        ' The empty mail is refused before the confirmation dialog, which Seen therefore never
        ' records.
        Ctl(Of TextBox)(form, "tbMail").Text = ""
        Using d As New DialogAnswerer(Press("OK"))
            CallPrivate(form, "btnRegistFree_Click", form, EventArgs.Empty)
            Assert.DoesNotContain(d.Seen, Function(s) s.StartsWith("入力内容の確認"))
        End Using
        Ctl(Of TextBox)(form, "tbMail").Text = "user@example.jp"
        ' Four dialogs follow in turn. The one-letter name "A" is sent and refused, then a full
        ' name is sent and the server refuses it; each refusal is closed with OK.
        Using d As New DialogAnswerer(Type("A", "送信(&S)"), Press("OK"), Type("山田太郎", "送信(&S)"), Press("OK"))
            CallPrivate(form, "btnRegistFree_Click", form, EventArgs.Empty)
            Assert.Equal(4, d.Seen.Count)
        End Using
        AssertUnregistered()
    End Sub

    <Fact>
    Sub PaidRegistration_WrongKeyRefused_ProductStaysUnregistered()
        ' A 32-character hex key that the server does not accept; one OK closes the refusal.
        Ctl(Of TextBox)(form, "tbKey").Text = "0123456789abcdef0123456789abcdef"
        Using New DialogAnswerer(Press("OK"))
            CallPrivate(form, "btnRegistUser_Click", form, EventArgs.Empty)
        End Using
        AssertUnregistered()
    End Sub

    <Fact>
    Sub FreeEdition_HighSpeedAndAccuracyAboveOneRefused()
        ' One answerer covers both refusals. Setting Checked and moving the slider each open a
        ' modal message, and that message's nested loop lets the answerer's timer reply to it.
        Using New DialogAnswerer(Press("OK"), Press("OK"))
            Ctl(Of CheckBox)(form, "chkDouble").Checked = True
            Ctl(Of TrackBar)(form, "tbarRate").Value = 5
            CallPrivate(form, "tbarRate_Scroll", form, EventArgs.Empty)
        End Using
        Assert.False(Ctl(Of CheckBox)(form, "chkDouble").Checked)
        Assert.Equal(1, license.rate)
    End Sub

    <Fact>
    Sub SettingsFile_RoundTrip()
        ' The settings file lies in the program's start-up folder; the Finally block deletes it so
        ' it does not carry over into other tests.
        Dim file As String = Path.Combine(Application.StartupPath, ".test-gf.bin")
        Try
            Dim mli As New ManipulateLicenseInfoEx(license, GetType(LicenseInfo2), ".test-gf.bin")
            license.format = 2
            license.toOriginal = True
            license.rate = 5
            license.mail = "user@example.jp"
            mli.saveUserInfoToFile()
            Dim loaded As New LicenseInfo2
            ' Constructing a manager for a fresh LicenseInfo2 reads the file back into it, which
            ' FileExists and the fields then confirm.
            Dim again As New ManipulateLicenseInfoEx(loaded, GetType(LicenseInfo2), ".test-gf.bin")
            Assert.True(loaded.FileExists)
            Assert.Equal({2, 5}, {loaded.format, loaded.rate})
            Assert.True(loaded.toOriginal)
            Assert.Equal("user@example.jp", loaded.mail)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Sub RowsWithoutTelOrWithFaxGetNoUrl_MailSearchUsesTheFax()
        ' makeUrl returns an empty string when the row has no tel, and also when it already has a
        ' fax.
        Assert.Equal("", CallPrivate(form, "makeUrl", "山田商店", "", "", "", False))
        Assert.Equal("", CallPrivate(form, "makeUrl", "山田商店", "03-1234-5678", "03-1234-5679", "", False))
        ' With the last argument True, the query is built from the fax instead: "03-1234-5679"
        ' becomes %2203+1234+5679%22 followed by mail OR.
        Dim mailUrl As String = CStr(CallPrivate(form, "makeUrl", "山田商店", "", "03-1234-5679", "", True))
        Assert.Contains("query=%2203+1234+5679%22+mail+OR", mailUrl)
    End Sub

    <Fact>
    Sub FreeEdition_500RowsAndTwoStepForTheFirst50_SlowAfter30()
        ' Builds 502 lines such as "店7,03-5007-0007" for i = 7; the free edition keeps 500 of
        ' them.
        Load(1, Enumerable.Range(0, 502).Select(Function(i) String.Format("店{0},03-5{0:000}-{0:0000}", i)).ToArray())
        Dim urls As List(Of String()) = Query(db, "select url from t_data order by id_data")
        Assert.Equal(500, urls.Count)
        ' Row 49, the fiftieth, still gets the getfax URL, while row 50 gets the search API URL.
        Assert.StartsWith("http://203.0.113.10/getfax.php", urls(49)(0))
        Assert.StartsWith("http://api.search.yahoo.co.jp", urls(50)(0))
        SetMember(form, "nTarget", 2400)
        SetMember(form, "nComplete", 30)
        ' With 30 rows complete, getInterval gives 50; at 31 rows it gives 2000.
        Assert.Equal(50, CallPrivate(form, "getInterval"))
        SetMember(form, "nComplete", 31)
        Assert.Equal(2000, CallPrivate(form, "getInterval"))
    End Sub

    <Fact>
    Sub CheckValidate_KeepsNearFaxOnly()
        Dim wc As New WebClientEx(0, 0, False)
        Dim check = Function(text As String, fax As String, distance As Integer) As Object()
                        ' The argument order is: page text, the fax's last four characters, the
                        ' fax, the found fax (ByRef) and the best distance so far (ByRef). The
                        ' lambda returns the two ByRef values.
                        Dim args As Object() = {text, fax.Substring(fax.Length - 4), fax, "", distance}
                        CallPrivate(wc, "checkValidate", args)
                        Return {args(3), args(4)}
                    End Function
        ' In each accepted case, the new distance is where the last four digits start in the text:
        ' 13 here, and 21 with nine more spaces after "fax".
        Assert.Equal({"03-1234-5679", 13}, check(" fax 03-1234-5679", "03-1234-5679", 99999))
        ' A distance of 13 does not beat the current best of 10, so nothing is taken and 10 stays.
        Assert.Equal({"", 10}, check(" fax 03-1234-5679", "03-1234-5679", 10))
        ' A rejected candidate leaves the distance, so a farther fax can still win.
        Assert.Equal({"", 99999}, check(" tel 03-1234-5679", "03-1234-5679", 99999))
        Assert.Equal({"03-1234-5679", 21}, check(" fax" & New String(" "c, 9) & "03-1234-5679", "03-1234-5679", 99999))
        ' A number with no word before it is not taken, nor is one written without hyphens.
        Assert.Equal({"", 99999}, check(New String(" "c, 10) & "03-1234-5679", "03-1234-5679", 99999))
        Assert.Equal({"", 99999}, check(" 0312345679", "0312345679", 99999))
    End Sub

    <Fact>
    Sub Scrape_FindsTheMailNearALaterAtSign()
        Dim wc As New WebClientEx(0, 0, False)
        SetMember(wc, "Url", CStr(CallPrivate(form, "makeUrl", "みなと文具店", "03-4444-5555", "", "", False)) & "+-npid=7")
        ' The XML handed to yahooAPI is a search reply with one result; the client then reads that
        ' shop page, where the fax and the mail are found.
        CallPrivate(wc, "yahooAPI", "<ResultSet xmlns=""urn:yahoo:jp:srch"" totalResultsReturned=""1""><Result><Url>http://shops.example/shop_e.html</Url></Result></ResultSet>")
        Assert.Equal({"03-4444-5556", "shop@minato-bungu.example.jp"}, {wc.sFax, wc.sMail})
    End Sub

    <Fact>
    Sub WebClient_FailedEmptyOrLateRequests_EndAsErrorsAndNotBusy()
        ' An encoding name that does not exist is an error of the request, not of the program.
        Dim wc As New WebClientSimple()
        ' This call runs on the calling thread, so the error and the idle state are already set
        ' when it returns.
        wc.openUrl_SingleThread("http://203.0.113.10/app/getMessages.cgi?r=0&p=5", "no-such-encoding")
        Assert.True(wc.isError())
        Assert.False(wc.isBusy())
        ' An empty URL takes the asynchronous path; the loop waits up to 5 seconds for it to end.
        wc.openUrl("")
        Dim until As Date = Now.AddSeconds(5)
        Do While wc.isBusy() AndAlso Now < until
            Threading.Thread.Sleep(50)
        Loop
        Assert.False(wc.isBusy())

        ' A POST answered only after the timeout stays a timeout.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint below.
        listener.Start()
        Dim server As New Threading.Thread(Sub()
                                               Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                                                   ' The reply comes 2.5 seconds after the connection,
                                                   ' later than the 1-second timeout set on the client.
                                                   Threading.Thread.Sleep(2500)
                                                   Dim reply As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: 4" & vbCrLf & vbCrLf & "late")
                                                   client.GetStream().Write(reply, 0, reply.Length)
                                               End Using
                                           End Sub) With {.IsBackground = True}
        server.Start()
        Dim post As New WebClientSimple()
        post.setTimeoutSec(1)
        ' The proxy is cleared so the request goes straight to the loopback listener rather than
        ' through http_proxy.
        CType(GetMember(post, "wc"), Net.WebClient).Proxy = Nothing
        post.resetQuery()
        post.addQuery("r", "0")
        post.postQuery_SingleThread("http://127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port & "/", "UTF-8")
        ' The 3-second wait outlasts the late reply, so the assertions see the final state rather
        ' than a request still in flight.
        Threading.Thread.Sleep(3000)
        Assert.True(post.isError())
        Assert.Null(post.getHtml())
        listener.Stop()
    End Sub

    <Fact>
    Sub GetCode_GuessesTheJapaneseEncoding()
        Dim text As String = "日本語のテキストです"
        ' 932, 65001 and 51932 are the code pages of Shift_JIS, UTF-8 and EUC-JP; each is guessed
        ' from the same text encoded that way.
        Assert.Equal(932, WebClientWrapper.GetCode(Encoding.GetEncoding("Shift_JIS").GetBytes(text)).CodePage)
        Assert.Equal(65001, WebClientWrapper.GetCode(Encoding.UTF8.GetBytes(text)).CodePage)
        Assert.Equal(51932, WebClientWrapper.GetCode(Encoding.GetEncoding("EUC-JP").GetBytes(text)).CodePage)
        ' These escape bytes give code page 50220, while empty input gives Nothing.
        Assert.Equal(50220, WebClientWrapper.GetCode(New Byte() {&H1B, &H24, &H42, &H30, &H21}).CodePage)
        Assert.Null(WebClientWrapper.GetCode(New Byte() {}))
    End Sub

    <Fact>
    Sub NewsLabel_ShowsTheFetchedMessageWithItsLink_AndTheClickOpensTheBrowser()
        Dim label As New LinkLabel
        ' Reading Handle creates the label's window before the rotator uses it.
        Dim handle As IntPtr = label.Handle
        Dim rotate As New LinkedLabelRotate(label, 0, 5, "既定")
        ' With interval 0, changeLabel is called directly here rather than on a timer, and each
        ' call shows the next message at once.
        rotate.setInterval(0)
        rotate.changeLabel()
        Assert.Equal("【お知らせ】２段階FAX検索の説明はこちらをご覧ください。", label.Text)
        Assert.Equal("http://www.vendor.example/news/twostep.html", label.Links(0).LinkData)
        ' The link starts at "こちら" in the message text.
        Assert.Equal(label.Text.IndexOf("こちら"), label.Links(0).Start)
        Dim console As New StringWriter, stdout As TextWriter = System.Console.Out
        ' Console output is captured, and restored in the Finally block, so the test can see the
        ' browser-open line that clickLabel writes.
        System.Console.SetOut(console)
        Try
            rotate.clickLabel(CStr(label.Links(0).LinkData))
        Finally
            System.Console.SetOut(stdout)
        End Try
        Assert.Contains("browser: open http://www.vendor.example/news/twostep.html", console.ToString())
    End Sub

    <Fact>
    Sub NewsLabel_RotatingOffAFocusedLink_LetsTheFocusMoveOn()
        Dim window As New Form, label As New LinkLabel With {.Width = 400}, other As New Button With {.Top = 40}
        window.Controls.AddRange({label, other})
        window.Show()
        Try
            Dim rotate As New LinkedLabelRotate(label, 0, 5, "既定")
            rotate.setInterval(0)
            rotate.changeLabel()
            ' Focus is put on the link before the rotation moves the message away from it.
            Assert.True(label.Focus())
            rotate.changeLabel()
            rotate.changeLabel()
            ' After two more rotations a different message shows; moving focus to the button and
            ' back checks that the focus is not stuck.
            Assert.Equal("スタンドインサーバーからのメッセージです。", label.Text)
            Assert.True(other.Focus())
            Assert.True(label.Focus())
            Assert.True(other.Focus())
        Finally
            window.Dispose()
        End Try
    End Sub
End Class
