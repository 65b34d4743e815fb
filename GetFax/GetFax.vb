' Looks up a business's fax number and mail address from the web, starting from a known phone
' number, and holds small helpers for license data, timing and database access. WebClientEx acts
' on each finished download by URL prefix: it reads a result list into fax, mail and next-URL
' fields, or it takes search results, fetches each listed page and looks for a fax number and mail
' address near the phone number. It can also mark a page by whether it shows a no-results message
' or mentions a fax. The matching fields are shared between these steps, so callers read them
' after a download completes.
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports System.Text
Imports Microsoft.VisualBasic

''' <summary>
''' URL取得機能に特化した、非同期WebClient
''' </summary>
Public Class WebClientEx
    Inherits WebClientWrapper

    ''' <summary>
    ''' idClient is set once by the constructor; idUrl is parsed from the "-npid=" part of a URL;
    ''' nDistance is the offset of the accepted fax candidate after the phone number.
    ''' </summary>
    Public idClient, idUrl, nDistance As Integer
    Private nGap As Long

    ''' <summary>
    ''' Outputs of the last download: phone, fax, mail, page URL, follow-up URL, and sPoint, the
    ''' mark or distance text shown for the result.
    ''' </summary>
    Public sTel, sFax, sMail, sUrl, sNextUrl, sPoint As String
    Private sName As String
    ''' <summary>
    ''' Set to True only when the search response has no ResultSet and the expected child node reads
    ''' "limit exceeded"; each search-API download resets it to False first.
    ''' </summary>
    Public bIsLimitExceeded As Boolean = False
    Private bCommercialVersion As Boolean = False
    ''' <summary>
    ''' Stores the client id and gap and selects whether the commercial branch of
    ''' AfterDownloadComplete runs.
    ''' </summary>
    Sub New(ByVal id As Integer, ByVal gap As Long, ByVal commercial As Boolean)
        idClient = id : nGap = gap : setCommercial(commercial)
    End Sub
    Public Sub setCommercial(ByVal commercial As Boolean)
        bCommercialVersion = commercial
    End Sub
    Function getUrl() As String
        Return Url
    End Function
    ''' <summary>
    ''' Chooses the parser by URL prefix: the fixed host goes to NpRest, the search API goes to
    ''' yahooAPI, and any other URL is only marked when the commercial flag is on and a fax is
    ''' already known.
    ''' </summary>
    Protected Overrides Sub AfterDownloadComplete()
        If Url.IndexOf("http://203.0.113.10") = 0 Then
            NpRest()
        ElseIf Url.IndexOf("http://api.search.yahoo.co.jp") = 0 Then
            sPoint = ""
            yahooAPI(getHtml(Nothing))
            ResetBusyAfterDownload = True
        ElseIf bCommercialVersion AndAlso sFax <> "" Then
            If Html Is Nothing Then
                sPoint = "―"
            ElseIf Url.IndexOf("http://search.goo.ne.jp/") = 0 Then
                checkPoint("該当する検索結果が見当たりません")
            ElseIf Url.IndexOf("http://www.excite.co.jp/") = 0 Then
                checkPoint("キーワードに関連する検索結果が見つかりませんでした")
            ElseIf Url.IndexOf("http://search.www.infoseek.co.jp/") = 0 Then
                checkPoint("キーワードに該当するページが見つかりませんでした")
            End If
            ' nDistance below 9999 means an earlier yahooAPI call on this instance accepted a
            ' candidate, so sPoint becomes a tab followed by that offset.
            If nDistance < 9999 Then
                sPoint = vbTab & nDistance.ToString
            End If
            ResetBusyAfterDownload = True
        End If

        GC.Collect()
    End Sub
    ''' <summary>
    ''' NPラッキーのREST形式⇒情報を取得
    ''' </summary>
    Private Sub NpRest()
        ' Reads every "result" element; for each child named fax, mail or option the latest value
        ' wins, so with several results the last one sets each field.
        Dim myXmlDoc As New XmlDocument, i As Integer, nodeName As String
        ' Cleared first so that XML that fails to parse leaves empty fields rather than the
        ' previous download's values.
        sFax = "" : sMail = "" : sUrl = "" : sNextUrl = ""
        ' XMLドキュメントのロード
        Try
            myXmlDoc.LoadXml(Html)
        Catch ex As Exception
            Debug.Print(ex.ToString())
            myXmlDoc = Nothing
            Return
        End Try
        ' 検索結果のノードリストを取得
        If Not myXmlDoc.GetElementsByTagName("result") Is Nothing Then
            For Each node As XmlNode In myXmlDoc.GetElementsByTagName("result")
                For i = 0 To node.ChildNodes.Count - 1
                    nodeName = node.ChildNodes.Item(i).InnerText & ""
                    Select Case node.ChildNodes.Item(i).Name
                        Case "fax" : sFax = nodeName
                        Case "mail" : sMail = HttpUtility.UrlDecode(nodeName, Encoding.GetEncoding("UTF-8"))
                        Case "option" : sNextUrl = HttpUtility.UrlDecode(nodeName, Encoding.GetEncoding("UTF-8"))
                            Try
                                ' Example: "... -npid=42" gives idUrl 42. If the parse throws,
                                ' idUrl becomes 0 and sNextUrl keeps the whole decoded text,
                                ' because the cut at the first space is skipped.
                                idUrl = CType(sNextUrl.Substring(sNextUrl.IndexOf("-npid=") + 6), Integer)
                                sNextUrl = sNextUrl.Substring(0, sNextUrl.IndexOf(" "))
                            Catch ex As Exception
                                idUrl = 0
                            End Try
                    End Select
                Next
            Next
        End If
        myXmlDoc = Nothing
    End Sub

    ''' <summary>
    ''' Yahoo APIのREST形式⇒情報を取得
    ''' </summary>
    Private Sub yahooAPI(ByVal myXml As String)
        ' headNo, bodyNo and footNo are the space-separated parts of the phone number taken from
        ' the query URL. For each listed page, the result is the fax candidate nearest after the
        ' phone number, then the mail address nearest that fax.
        Dim headNo As String = "", bodyNo As String = "", footNo As String = ""
        Dim i As Integer, ns As XmlNamespaceManager, node, node1 As XmlNode
        Dim uri As String = "", wc As WebClientSimple, pageText As String
        Dim s_r, r2 As Match, point As String, nDistance_new As Integer
        Dim myXmlDoc As New XmlDocument
        ' All outputs are reset before parsing, so an empty response, unparsable XML or a missing
        ' ResultSet leaves no fax and a distance of 99999.
        sPoint = ""
        ' 99999 is the "no candidate" distance; checkValidate replaces it with an accepted
        ' candidate's offset.
        nDistance = 99999
        sName = "" : sFax = ""
        sMail = "" : sUrl = "" : sNextUrl = ""

        If myXml Is Nothing Then Return
        ' XMLドキュメントのロード
        Try
            myXmlDoc.LoadXml(myXml)
        Catch ex As Exception
            sFax = ""
            myXmlDoc = Nothing
            Return
        End Try
        ' 名前空間マネージャオブジェクトの作成
        ns = New XmlNamespaceManager(myXmlDoc.NameTable)
        ns.AddNamespace("yjs", "urn:yahoo:jp:srch")
        ' 検索結果のノードリストを取得
        node1 = myXmlDoc.SelectSingleNode("//yjs:ResultSet", ns)
        bIsLimitExceeded = False
        If node1 Is Nothing Then
            Try
                ' Without a ResultSet, the second child of the second top-level node is read; a
                ' missing node throws and is ignored, and the method returns with no result.
                If myXmlDoc.ChildNodes(1).ChildNodes(1).InnerText = "limit exceeded" Then
                    bIsLimitExceeded = True
                End If
            Catch ex As Exception
            End Try
            Return
        End If
        ' 検索結果のノードリストから各項目を取得

        Try
            ' The phone number is the URL-decoded text between the first pair of "%22" found from
            ' offset 103. Example: "03 1234 5678" gives headNo "03", bodyNo "1234" and footNo
            ' "5678". If the format is off, sTel becomes empty and the phone search below is
            ' skipped.
            i = Url.IndexOf("%22", 103)
            sTel = HttpUtility.UrlDecode(Url.Substring(i + 3, Url.IndexOf("%22", i + 2) - i - 3), Encoding.GetEncoding("UTF-8"))
            headNo = sTel.Substring(0, sTel.IndexOf(" "))
            bodyNo = sTel.Substring(headNo.Length + 1, sTel.IndexOf(" ", headNo.Length + 1) - headNo.Length - 1)
            footNo = sTel.Substring(sTel.Length - 4)
        Catch ex As Exception
            sTel = ""
        End Try

        Try
            ' If "-npid=" is missing, IndexOf returns -1, the text from offset 5 is converted, and
            ' the failed conversion gives idUrl 0.
            idUrl = CType(Url.Substring(Url.IndexOf("-npid=") + 6), Integer)
        Catch ex As Exception
            idUrl = 0
        End Try

        ' Stops here when the result count is zero, so no page is fetched.
        If node1.Attributes!totalResultsReturned.Value = "0" Then Return

        wc = New WebClientSimple()
        ' A single client with a 7-second timeout fetches each result page synchronously; it is
        ' reset before every fetch.
        wc.setTimeoutSec(7)
        For Each node In node1.SelectNodes("yjs:Result", ns)
            uri = node.SelectSingleNode("yjs:Url", ns).InnerText
            ' Results whose URL contains any of the four listed fragments are skipped without a
            ' fetch.
            If uri.IndexOf("sr2.jp") > 0 OrElse uri.IndexOf("xn--") > 0 OrElse uri.IndexOf("shop-info.com") > 0 OrElse uri.IndexOf("afro.cc") > 0 Then Continue For
            wc.reset()
            wc.openUrl_SingleThread(uri, "auto", True)
            pageText = wc.getHtml(Nothing)
            point = ""
            ' Starts above any possible offset, so the first mail address found near the fax is
            ' always taken and later ones only if they are closer.
            nDistance_new = 999999
            ' A page that is missing or failed is skipped; isError is called only so any error
            ' handling inside it runs, and its exceptions are ignored.
            If pageText Is Nothing OrElse wc.ErrorFlag Then
                Try
                    wc.isError(Nothing)
                Catch ex As Exception
                End Try
                Continue For
            End If

            ' Page text is flattened so that numbers split by tags, line breaks, brackets or
            ' different dash forms still match. Example: "03（1234）5678" becomes "03-1234-5678"
            ' after the replacements.
            pageText = pageText.Replace(vbCr, "") : pageText = pageText.Replace(vbLf, "")
            pageText = Regex.Replace(pageText, "<[^>]+>", " ")
            pageText = pageText.Replace("&nbsp;", " ")
            pageText = pageText.Replace(vbTab, " ")

            pageText = pageText.Replace("－", "-")
            pageText = pageText.Replace("ー", "-")
            pageText = pageText.Replace("ｰ", "-")
            pageText = pageText.Replace("―", "-")
            pageText = pageText.Replace("）", "-")
            pageText = pageText.Replace(")", "-")
            pageText = pageText.Replace("（", "-")
            pageText = pageText.Replace("(", "-")
            pageText = pageText.Replace("＠", "@")

            ' Full-width characters become half-width and the text is lower-cased, which lets the
            ' ASCII digit patterns and the lower-case "tel" and "fax" keywords match.
            pageText = StrConv(pageText, VbStrConv.Narrow, 0)
            pageText = Regex.Replace(pageText, "( ){2,}", " ")
            pageText = pageText.ToLower()

            If 4 < sTel.Length AndAlso pageText <> "" Then
                ' Each space in the phone number may match one to five non-digits, so
                ' "03-1234-5678" and "03 - 1234 - 5678" both match.
                s_r = Regex.Match(pageText, "(" + sTel.Replace(" ", "[^0-9]{1,5}") + ")")
                While s_r.Success

                    If point = "" Then
                        ' point holds the text after the current phone match; each further match
                        ' cuts point again, so candidates are looked for after each occurrence in
                        ' turn.
                        point = pageText.Substring(pageText.IndexOf(s_r.Groups(1).Value) + s_r.Groups(1).Value.Length)
                    Else
                        point = point.Substring(point.IndexOf(s_r.Groups(1).Value) + s_r.Groups(1).Value.Length)
                    End If

                    ' For the two toll-free heads, any one- to five-digit head is accepted for the
                    ' next number; otherwise the fax must share the phone's head.
                    Select Case headNo
                        Case "0120", "0088"
                            r2 = Regex.Match(point, "([0-9]{1,5})[^0-9]{1,5}([0-9]{1,4})[^0-9]{0,5}([0-9]{4})")
                        Case Else
                            r2 = Regex.Match(point, "(" + headNo + ")[^0-9]{1,5}([0-9]{1,4})[^0-9]{1,5}([0-9]{4})")
                    End Select
                    If r2.Success Then
                        ' The third group, the last four digits, is what checkValidate uses to
                        ' measure the distance from the phone number.
                        checkValidate(point, r2.Groups(3).Value, String.Format("{0}-{1}-{2}", r2.Groups(1).Value, r2.Groups(2).Value, r2.Groups(3).Value), sFax, nDistance)
                    Else
                        ' With no full number after the phone, this looks for four digits straight
                        ' after it, as in "03-1234-5678/5679", which gives the candidate
                        ' "03-1234-5679". A match followed by more digits is ignored.
                        r2 = Regex.Match(pageText, sTel.Replace(" ", "-") + "[^0-9]{1,5}([0-9]{4})([^0-9]{1,5}[0-9]{1,4})?")

                        If r2.Success Then
                            If Not r2.Groups(2).Success Then
                                checkValidate(point, r2.Groups(1).Value, String.Format("{0}-{1}-{2}", headNo, bodyNo, r2.Groups(1).Value), sFax, nDistance)
                            End If
                        End If
                    End If

                    s_r = s_r.NextMatch()

                    ' Stops at the first phone occurrence that produced an accepted fax, so later
                    ' occurrences are not tried.
                    If sFax <> "" Then Exit While

                End While

                ' With no separate fax found, the phone itself is taken as the fax when the text
                ' reads like "tel/fax 03-1234-5678". The text between the keyword and the number
                ' must not repeat the tel keyword and must have no zero.
                If sFax = "" Then
                    r2 = Regex.Match(pageText, "((tel|電話番号|電話).{1,3}(fax|ファッ?クス|ﾌｧｯ?ｸｽ)([^0]+)" + sTel.Replace(" ", "-") + ")")
                    If r2.Success AndAlso r2.Groups(4).Value.IndexOf(r2.Groups(2).Value) < 0 Then
                        sFax = sTel.Replace(" ", "-")
                    Else
                        ' Also accepts a fax keyword, optionally followed by the word for number,
                        ' within three non-zero characters before the phone number.
                        r2 = Regex.Match(pageText, "(fax|ファッ?クス|ﾌｧｯ?ｸｽ)(番号)?([^0]{0,3})" + sTel.Replace(" ", "-"))
                        If r2.Success Then sFax = sTel.Replace(" ", "-")
                    End If
                End If
            End If

            If sMail = "" Then
                i = 0
                point = pageText
                ' Each pass takes the next '@' from i. The loop ends when there is no further '@'
                ' or when the next '@' is exactly at i.
                While i < pageText.IndexOf("@", i)
                    ' The window is 128 characters, starting 63 before the '@'. Example: i = 0 and
                    ' '@' at 200 gives the text 137–264; if fewer than 128 characters remain, the
                    ' catch takes the rest of the page.
                    If i + 63 < pageText.IndexOf("@", i) Then
                        Try
                            point = pageText.Substring(pageText.IndexOf("@", i) - 63, 128)
                        Catch ex As Exception
                            point = pageText.Substring(pageText.IndexOf("@", i) - 63)
                        End Try
                    Else
                        Try
                            point = pageText.Substring(i, 128)
                        Catch ex As Exception
                            point = pageText.Substring(i)
                        End Try
                    End If
                    ' The next pass looks from just after this '@', so each '@' gets its own window.
                    i = pageText.IndexOf("@", i) + 1

                    r2 = Regex.Match(point, "(([a-z0-9][a-z0-9_\-\.\+]*)@([a-z0-9][a-z0-9\.\-]{0,63}\.(com|org|net|biz|info|name|net|[a-z]{2,4})))")
                    While r2.Success
                        If sFax <> "" Then
                            Dim tmp_s As String
                            tmp_s = r2.Groups(1).Value
                            ' Distance is measured between first occurrences in the whole page of
                            ' the address and of the fax's last four characters, and the closest
                            ' address wins.
                            If Math.Abs(pageText.IndexOf(tmp_s) - pageText.IndexOf(Right(sFax, 4))) < nDistance_new Then
                                nDistance_new = Math.Abs(pageText.IndexOf(tmp_s) - pageText.IndexOf(Right(sFax, 4)))
                                sMail = tmp_s
                            End If
                        End If
                        r2 = r2.NextMatch()
                    End While
                End While
            End If

            ' sUrl keeps the first page that gave a fax or a mail address.
            If sFax <> "" OrElse sMail <> "" Then
                If sUrl = "" Then
                    sUrl = uri
                End If
            End If

            ' Pages after the first one with a fax are not fetched.
            If sFax <> "" Then Exit For
        Next
        wc = Nothing
        node = Nothing : node1 = Nothing : ns = Nothing
        myXmlDoc = Nothing

    End Sub

    ''' <summary>
    ''' Offers maybe_fax as a candidate. kanyusha is its last four digits and sText is the text
    ''' after the phone number. The accepted candidate with the smallest offset across calls wins
    ''' through distance; a rejected one leaves fax and distance as they were.
    ''' </summary>
    Private Sub checkValidate(sText As String, kanyusha As String, maybe_fax As String, ByRef fax As String, ByRef distance As Integer)
        Dim rx As Match
        ' Format check: a leading 0, dash-separated groups, four final digits and 10 to 12
        ' characters in total. Example: "03-1234-5678" (12 characters) passes, while "3-1234-5678"
        ' fails.
        rx = Regex.Match(maybe_fax, "(0[1-9][0-9]{0,3}-[1-9][0-9]{0,3}-[0-9]{4})")
        If Not rx.Success OrElse rx.Groups(1).Length < 10 OrElse 12 < rx.Groups(1).Length Then maybe_fax = ""

        If Not maybe_fax = "" AndAlso -1 < sText.IndexOf(kanyusha) Then
            ' Only the first keyword before the last four digits counts: if it is a tel, phone or
            ' postal-mark keyword the candidate is rejected, and if it is a fax keyword it can
            ' widen the allowed offset.
            rx = Regex.Match(sText.Substring(0, sText.IndexOf(kanyusha)), "(tel|電話|〒)|(fax|ファッ?クス|ﾌｧｯ?ｸｽ)")
            If rx.Groups(1).Success Then
                maybe_fax = ""
            ElseIf sText.IndexOf(kanyusha) >= 12 Then
                If rx.Groups(2).Success AndAlso sText.IndexOf(kanyusha) < 25 Then
                Else
                    If 16 < sText.IndexOf(kanyusha) Then
                        maybe_fax = ""
                    ElseIf Not maybe_fax.Substring(0, 1) = "0" Then
                        maybe_fax = ""
                    End If
                End If
            End If
            ' A later call replaces the fax only when its offset is strictly smaller, so on a tie
            ' the first candidate stays.
            If Not maybe_fax = "" AndAlso sText.IndexOf(kanyusha) < distance Then
                fax = maybe_fax
                distance = sText.IndexOf(kanyusha)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Puts a mark before sPoint: "？" when the engine's no-results message is present, "○" when the
    ''' page mentions a fax in any listed spelling (case ignored), and "△" otherwise.
    ''' </summary>
    Private Sub checkPoint(str As String)
        If Html.IndexOf(str) < 0 Then
            If Regex.IsMatch(Html, "FAX|ｆａｘ|ＦＡＸ|ﾌｧｯｸｽ|ﾌｧｸｽ|ファックス|ファクス", RegexOptions.IgnoreCase) Then
                sPoint = "○" & sPoint
            Else
                sPoint = "△" & sPoint
            End If
        Else
            sPoint = "？" & sPoint
        End If

    End Sub
End Class

''' <summary>
''' Yahoo検索のタイムアウトをコントロールできるWebClient
''' </summary>
Public Class WebClientSimple
    Inherits WebClientWrapper

    Sub New()
    End Sub

    Public Sub setTimeoutSec(sec As Integer)
        ' Sets the timeout value of the base client, which the search-API loop above sets to 7
        ' seconds.
        TimeoutSec = sec
    End Sub

End Class

''' <summary>
''' テスト用の時間計測クラス
''' </summary>
Public Class StopWatch
    ''' <summary>
    ''' t1 holds the start tick until stopCounter replaces it with the elapsed milliseconds; bStart
    ''' prevents a second stop from changing it.
    ''' </summary>
    Dim t1 As Integer, sName As String
    Dim bStart As Boolean
    Sub New(ByVal str As String)
        sName = str
        startCounter()
    End Sub
    Sub New()
        ' With no name given, the tick count at construction serves as the label.
        sName = Environment.TickCount.ToString
        startCounter()
    End Sub
    Public Sub startCounter()
        bStart = True
        System.Console.WriteLine("{0}: Start!!", sName) : t1 = Environment.TickCount
    End Sub
    ''' <summary>
    ''' Converts t1 to elapsed time from Environment.TickCount and prints it; a stop without a
    ''' running start only prints "NOT STARTED".
    ''' </summary>
    Public Sub stopCounter()
        If bStart Then
            t1 = Environment.TickCount - t1
            viewCounter()
            bStart = False
        Else
            System.Console.WriteLine("{0}: NOT STARTED", sName)
        End If
    End Sub
    Public Sub resetCounter()
        t1 = 0
    End Sub
    Public Sub viewCounter()
        System.Console.WriteLine("{0}: {1}msec", sName, t1)
    End Sub
End Class

''' <summary>
''' 拡張したライセンス用クラス
''' </summary>
<System.Xml.Serialization.XmlRoot("UserInfo")> Public Class LicenseInfo2
    Inherits UserInfo.LicenseInfo

    ''' <summary>
    ''' name and mail are left out of the XML; mail is saved instead as the K4 byte array by
    ''' ManipulateLicenseInfoEx.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public name As String
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public mail As String
    <System.Xml.Serialization.XmlElement(ElementName:="K4")> Public byteKey4 As Byte()

    ''' <summary>
    ''' Each option is written under the short element name given, so renaming a field does not
    ''' change the saved file but changing ElementName does.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="format")> Public format As Integer
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="deldupe")> Public deldupe As Boolean
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="getmail")> Public getmail As Boolean
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="hispeed")> Public hispeed As Boolean
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="toOneFile")> Public toOneFile As Boolean
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="toOriginal")> Public toOriginal As Boolean
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="startTime")> Public startTime As Date
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="numOfQuery")> Public numOfQuery As Integer
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="sv")> Public SaveComplete As Boolean
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="path_deldupe")> Public PathDelDupe As String
    <System.Xml.Serialization.XmlElementAttribute(ElementName:="rate")> Public rate As Integer

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the base license fields and every option field listed here; name is not copied, and
    ''' the byte arrays are assigned by reference rather than cloned.
    ''' </summary>
    Public Sub setData(ByVal data As LicenseInfo2)
        oemId = data.oemId
        productId = data.productId
        key = data.key
        key1 = data.key1
        key2 = data.key2
        byteKey3 = data.byteKey3
        mail = data.mail
        byteKey4 = data.byteKey4
        format = data.format
        deldupe = data.deldupe
        getmail = data.getmail
        hispeed = data.hispeed
        toOneFile = data.toOneFile
        toOriginal = data.toOriginal
        startTime = data.startTime
        numOfQuery = data.numOfQuery
        SaveComplete = data.SaveComplete
        PathDelDupe = data.PathDelDupe
        rate = data.rate


    End Sub
End Class

''' <summary>
''' 拡張したライセンスを管理用のクラス
''' </summary>
Public Class ManipulateLicenseInfoEx
    Inherits UserInfo.ManipulateLicenseInfo

    Sub New(ByRef data As Object, type As Type, Optional ByVal filename As String = "")
        MyBase.New(data, type, filename)

    End Sub

    Protected Overrides Sub AfterLoadLicenseInfoFromFile()
        MyBase.AfterLoadLicenseInfoFromFile()
        ' After the base load, K4 is passed through decryptRC2 and read as ASCII text into mail; a
        ' Nothing result gives an empty mail.
        oData.byteKey4 = decryptRC2(oData.byteKey4)
        If oData.byteKey4 Is Nothing Then
            oData.mail = ""
        Else
            oData.mail = System.Text.Encoding.ASCII.GetString(oData.byteKey4)
        End If

    End Sub

    Protected Overrides Sub BeforeSaveLicenseInfoToFile()
        ' mail is turned into K4 before the base save runs, so the saved file carries the current
        ' address.
        oData.byteKey4 = encryptRC2(oData.mail)
        MyBase.BeforeSaveLicenseInfoToFile()
    End Sub
End Class

''' <summary>
''' データベースに関する汎用関数をまとめたクラス
''' </summary>
Public Class dbCommon
    ''' <summary>
    ''' 新しい接続文字列を取得する
    ''' </summary>
    ''' <param name="db_file">対象ファイル名</param>
    ''' <returns>新しい接続文字列</returns>
    ''' <remarks>SQLite専用関数: dbCommon.getConnectionString(db_file As String)</remarks>
    Shared Function getConnectionString(ByVal db_file As String) As String
        ' The path is quoted, so a path with spaces or semicolons stays one value.
        getConnectionString = String.Format("Data Source=""{0}""", db_file)

    End Function

    ''' <summary>
    ''' OleDbConnection及びOleDbCommandオブジェクトの初期化
    ''' </summary>
    ''' <param name="conn">今までに生成されたOleDbConnectionオブジェクト</param>
    ''' <param name="cmd">今までに生成されたOleDbCommandオブジェクト</param>
    ''' <param name="FileMdb">新しい接続ファイル</param>
    ''' <param name="Password">新しい接続パスワード</param>
    ''' <remarks>MS Access専用関数: dbCommon.setDBObjects(ByRef conn As OleDb.OleDbConnection, ByRef cmd As OleDb.OleDbCommand, FileMdb As String, Optional Password As String)</remarks>
    Shared Sub setDBObjects(ByRef conn As OleDb.OleDbConnection, _
                            ByRef cmd As OleDb.OleDbCommand, _
                            ByVal FileMdb As String, _
                            Optional ByVal Password As String = Nothing)
        ' Missing objects are created. conn is then given the Jet connection string, with a
        ' password only when one is passed, and opened; cmd is replaced by a command made from
        ' conn, and DoEvents lets the form handle pending messages while the file opens.
        If conn Is Nothing Then conn = New OleDb.OleDbConnection
        If cmd Is Nothing Then cmd = New OleDb.OleDbCommand
        ' データベース接続子へ接続を設定する
        If Password Is Nothing Then
            conn.ConnectionString = String.Format("Provider=""Microsoft.Jet.OLEDB.4.0"";Data Source=""{0}"";", FileMdb)
        Else
            conn.ConnectionString = String.Format("Provider=""Microsoft.Jet.OLEDB.4.0"";Data Source=""{0}"";Jet OLEDB:Database Password=""{1}"";", FileMdb, Password)
        End If
        ' データベースを開く
        conn.Open()
        ' データベースを操作可能にする
        cmd = conn.CreateCommand()
        ' アプリケーションが処理中でないかを確認し、イベントを処理させます。
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' SQLiteConnection及びSQLiteCommandオブジェクトの初期化
    ''' </summary>
    ''' <param name="conn">今までに生成されたSQLiteConnectionオブジェクト</param>
    ''' <param name="cmd">今までに生成されたSQLiteCommandオブジェクト</param>
    ''' <param name="db_file">新しい接続ファイル</param>
    ''' <param name="Password">新しい接続パスワード</param>
    ''' <remarks>SQLite専用関数: dbCommon.setDBObjects(ByRef conn As SQLiteConnection, ByRef cmd As SQLiteCommand, db_file As String, Optional Password As String)</remarks>
    Shared Sub setDBObjects(ByRef conn As System.Data.SQLite.SQLiteConnection, _
                            ByRef cmd As System.Data.SQLite.SQLiteCommand, _
                            ByVal db_file As String, _
                            Optional ByVal Password As String = Nothing)
        ' Same steps as the Jet version, except the path is not quoted and the password is
        ' appended as its own key.
        If conn Is Nothing Then conn = New SQLite.SQLiteConnection
        If cmd Is Nothing Then cmd = New SQLite.SQLiteCommand
        ' データベース接続子へ接続を設定する
        conn.ConnectionString = String.Format("Data Source={0}", db_file)
        If Not Password Is Nothing Then
            conn.ConnectionString += String.Format("; Password={0};", Password)
        End If
        ' データベースを開く
        conn.Open()
        ' データベースを操作可能にする
        cmd = conn.CreateCommand()
        ' アプリケーションが処理中でないかを確認し、イベントを処理させます。
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' OleDbConnection及びOleDbCommandオブジェクトを含むオブジェクトを解放する
    ''' </summary>
    ''' <param name="conn">OleDbConnectionオブジェクト</param>
    ''' <param name="cmd">OleDbCommandオブジェクト</param>
    ''' <param name="Rdr">OleDbDataReaderオブジェクト（オプション）</param>
    ''' <remarks>MS Access専用関数: dbCommon.cleanUpDBObjects(ByRef conn As OleDb.OleDbConnection, ByRef cmd As OleDb.OleDbCommand, Optional ByRef Rdr As OleDb.OleDbDataReader)</remarks>
    Shared Sub cleanUpDBObjects(ByRef conn As OleDb.OleDbConnection, _
                                ByRef cmd As OleDb.OleDbCommand, _
                                Optional ByRef Rdr As OleDb.OleDbDataReader = Nothing)
        ' Errors from closing or disposing are ignored, so the references are always set to
        ' Nothing afterwards.
        On Error Resume Next
        If Not Rdr Is Nothing Then Rdr.Close()
        cmd.Dispose()
        conn.Close() : conn.Dispose()
        On Error GoTo 0
        Rdr = Nothing : cmd = Nothing : conn = Nothing
    End Sub

    ''' <summary>
    ''' SQLiteConnection及びSQLiteCommandオブジェクトを含むオブジェクトを解放する
    ''' </summary>
    ''' <param name="conn">SQLiteConnectionオブジェクト</param>
    ''' <param name="cmd">SQLiteCommandオブジェクト</param>
    ''' <param name="Rdr">SQLiteDataReaderオブジェクト（オプション）</param>
    ''' <remarks>SQLite専用関数: dbCommon.cleanUpDBObjects(ByRef conn As SQLiteConnection, ByRef cmd As SQLiteCommand, Optional ByRef Rdr As SQLiteDataReader)</remarks>
    Shared Sub cleanUpDBObjects(ByRef conn As SQLite.SQLiteConnection, _
                                ByRef cmd As SQLite.SQLiteCommand, _
                                Optional ByRef Rdr As SQLite.SQLiteDataReader = Nothing)
        On Error Resume Next
        If Not Rdr Is Nothing Then Rdr.Close()
        If Not cmd Is Nothing Then cmd.Dispose()
        If Not conn Is Nothing Then conn.Close() : conn.Dispose()
        On Error GoTo 0
        Rdr = Nothing : cmd = Nothing : conn = Nothing
    End Sub

    ''' <summary>
    ''' DataReaderオブジェクトから取得した値を解析して返す
    ''' </summary>
    ''' <param name="obj">取得したオブジェクト</param>
    ''' <returns>Null(DBNull)値だった場合、オブジェクトが空文字列に、それ以外なら値をString型に変換して返す</returns>
    Overloads Shared Function getStringFromReader(obj As Object) As String
        ' A DBNull value becomes an empty string; any other value is converted with CType to
        ' String.
        If IsDBNull(obj) Then
            getStringFromReader = ""
        Else
            getStringFromReader = CType(obj, String)
        End If

    End Function

End Class
