using System;
using System.Net;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

public class LinkedLabelRotate
{

	public delegate LinkLabel.Link AddLinkDelegate(int start, int length, string url);
	public delegate void ClearLinkDelegate();
	public delegate void SetTextDelegate(string text);

	private string[] asMessages;
	private int nMessages;
	private int nNowShowing;
	private LinkLabel oLinkedLabel;
	private object oIEforLabel;
	private bool bIsSecondError;
	private System.Threading.Timer timer;
	private int nPeriod = -1;
	private int nInterval = 10;
	private WebException exException = new WebException();
	
	public LinkedLabelRotate(ref LinkLabel oLabel, int nRegistered, int nProduct, string sDefaultMessage, int nPeriod)
	{
		this.nPeriod = nPeriod;
		// 初期化処理
		initializeMessageList(ref oLabel, nRegistered, nProduct, sDefaultMessage);
	}

	public LinkedLabelRotate(ref LinkLabel oLabel, int nRegistered, int nProduct, string sDefaultMessage)
	{
		// 初期化処理
		initializeMessageList(ref oLabel, nRegistered, nProduct, sDefaultMessage);
	}

	public LinkedLabelRotate(ref LinkLabel oLabel, int nRegistered, int nProduct)
	{
		// 初期化処理
		initializeMessageList(ref oLabel, nRegistered, nProduct, "");
	}


	/// <summary>
	/// The interval is the delay in milliseconds between typed characters.
	/// </summary>
	public void setInterval(int interval)
	{
		//	Interval を指定(単位はミリ秒)
		nInterval = interval;
	}

	public int getInterval()
	{
		return nInterval;
	}

	public void resetPeriod(int period)
	{
		nPeriod = period;
		// A due time of 0 shows the next message immediately, then repeats every period
		// milliseconds.
		timer.Change(0, nPeriod);
	}

	public void startTimer(int period = 5000, int dueTime = 0)
	{
		TimerCallback tcb = changeLabelCallback;
		// The callback runs first after dueTime ms, then every period ms.
		timer = new System.Threading.Timer(tcb, null, dueTime, period);
	}

	public void stopTimer()
	{
		timer.Dispose();
	}

	private void initializeMessageList(ref LinkLabel oLabel, int nRegistered, int nProduct, string sDefaultMessage)
	{
		asMessages = this.getMessages(nRegistered, nProduct);
		// Falls back to the default message when the fetch fails or the first line is empty, so
		// asMessages always has at least one entry.
		if (asMessages == null || asMessages[0] == "")
		{
			asMessages = new string[1];
			asMessages[0] = sDefaultMessage;
		}
		nMessages = asMessages.Length;
		nNowShowing = 0;
		oLinkedLabel = oLabel;
	}

	public void clickLabel(string sURL)
	{
		// Only absolute http or https URLs are opened.
		if (!isWebUrl(sURL))
		{
			return;
		}
		if (this.oIEforLabel == null)
		{
			try
			{
				this.oIEforLabel = Interaction.CreateObject("InternetExplorer.application", "");
			}
			catch (Exception)
			{
			}
		}

		try
		{
			NewLateBinding.LateCall(this.oIEforLabel, null, "Navigate", new object[] { sURL }, null, null, null, true);
			// Shown only once the page was opened, so a browser that failed is left alone.
			NewLateBinding.LateSet(this.oIEforLabel, null, "Visible", new object[] { true }, null, null);
		}
		catch (Exception ex)
		{
			// On the first failure the browser object is discarded and the call is retried once
			// with a new instance. A second failure shows the error box instead.
			if (this.bIsSecondError)
			{
				MessageBox.Show("以下のエラーによりブラウザが表示できません。\r\n\r\n" + ex.Message + "\r\n\r\nしばらくしてからもう一度実行して下さい。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			}
			else
			{
				this.bIsSecondError = true;

				oIEforLabel = null;
				this.clickLabel(sURL);
			}
		}
		// Reset so that the next click again gets one retry.
		this.bIsSecondError = false;
	}


	private static bool isWebUrl(string sURL)
	{
		Uri uri;
		return Uri.TryCreate(sURL, UriKind.Absolute, out uri)
			&& (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
	}

	// One callback at a time: startTimer and then resetPeriod start two at once, and the second
	// would fail on the first's links and drop a message from the rotation.
	[MethodImpl(MethodImplOptions.Synchronized)]
	private void changeLabelCallback(object state)
	{
		// ラベルを変更する
		try
		{
			changeLabel();
		}
		catch (Exception)
		{
			// If changing the label fails, the label is left blank.
			oLinkedLabel.Text = "";
		}
	}

	public void changeLabel()
	{
		// ラベルを変更する
		try
		{
            // The modulo wraps the ever-growing counter onto the current message count.
            setLinkedText(ref oLinkedLabel, asMessages[nNowShowing % nMessages]);
        }
		catch (Exception)
		{
			// Each failure moves the last entry into the failed one's place, shortens the rotation
			// by one and retries, until only one message is left. The retry has already moved the
			// rotation on, so the increment below is taken back.
			if (nMessages > 1)
			{
				asMessages[nNowShowing % nMessages] = asMessages[nMessages - 1];
				nMessages -= 1;
				changeLabel();
				nNowShowing -= 1;
			}
		}
		// Runs after success or failure, so the rotation always moves on.
		nNowShowing += 1;	//すべてインクリメント(リストのため加算してもOK)
	}

	private string[] getMessages(int nRegistered, int nProduct)
	{
		// 呼出しパラメータ

		// 戻り値
		string[] sMessages = null;
		// 登録ユーザーはr=1、未登録ユーザーはr=0
		WebClientWrapper wc = new WebClientWrapper();
		// エラー処理
		try
		{
			wc.openUrl("http://203.0.113.10/app/getMessages.cgi?r=" + nRegistered + "&p=" + nProduct, "Shift_JIS", true);
			while (wc.isBusy()) Application.DoEvents();

			string resultString = wc.getHtml(ref exException);

			if (exException != null)
			{
				// Name resolution failures and timeouts are reported as a connection blocked by
				// security software.
				if (exException.Status == WebExceptionStatus.NameResolutionFailure || exException.Status == WebExceptionStatus.Timeout)
				{
					MessageBox.Show("ノートン インターネットセキュリティ(パーソナル ファイアウォール)などの\r\nセキュリティソフトによって、通信が遮断されている可能性があります。\r\n\r\nお手数ですがセキュリティソフトの設定をご確認ください\r\n(その方法については各ソフトのマニュアルをご覧ください)。", "プログラムがインターネットに接続できませんでした", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
				else
				{
					MessageBox.Show("以下のエラーが発生しました。\r\n\r\n" + exException.Message + "\r\n（ステータスコードは" + (int)exException.Status + "です）" + "\r\n\r\nしばらくしてからもう一度実行して下さい。", "申し訳ございません", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
			}
			else
			{
				// The server returns one message per line.
				sMessages = resultString.Split('\n');

				// 戻り値編集
			}
		}
		catch (Exception)
		{
			sMessages = null;
		}

		return sMessages;
	}
	
	
	public WebException getWebException()
	{
	    return exException;
	}

	// '''<summary>	途中にLINK付き文章を内蔵するLABEL用に 解析と整形を行う</summary>
	// '''<remarks> 文章内の <a href=""></a> を解析してLINKLABELの付属情報として保存し、
	// ''' 整形された文字列をラベルに表示する
	// ''' </remarks>
	private void setLinkedText(ref LinkLabel oLabel, string sText)
	{
		int nIndex;
		int[] aiStarts = null, aiLengths = null;
		string[] asURLs = null;
		int nFoundPosition;
		int nLinks;
		string sWork = "";
		int nStartPosition;
		string sLink = "";
		int nQuesPosition, nQuesLastPosition;
		string sURL = null;
		string sCaption = null;

		nFoundPosition = 0;
		nLinks = 0;

		// 文章内の<A href="URL">文章</a>を検索してリンク付き文字列を作成
		// リンク付き文章の1文字目の位置(何文字目)と長さ、リンク先URLを保存しておく (配列に入れる)
		// リンク開始文字の<A HREFが見つからなくなるまで↓の↑の処理を繰り返す
		// ラベルに解析後の文章を入れる。
		// その後↑で配列に入っている情報でリンク付き文字列を作成する
		while (sText.IndexOf("<a href=", nFoundPosition) > -1)
		{
			// <A HREF・・・・</a>が見つかった位置とその値
			nStartPosition = sText.IndexOf("<a href=", nFoundPosition);
			sWork += sText.Substring(nFoundPosition, nStartPosition - nFoundPosition);

			// Searches from nFoundPosition, so the "</a>" found is the first one after the
			// previous link.
			nQuesLastPosition = sText.IndexOf("</a>", nFoundPosition);
			sLink = sText.Substring(nStartPosition, nQuesLastPosition - nStartPosition);

			nQuesPosition = sLink.IndexOf("\"");
			nQuesLastPosition = sLink.IndexOf("\"", nQuesPosition + 1);
			if (nQuesPosition < 0)
			{
				// ダブルクォーテーションでない場合はシングルクォーテーションを探す
				nQuesPosition = sLink.IndexOf("'");
				nQuesLastPosition = sLink.IndexOf("'", nQuesPosition + 1);
			}
			// <A HREF>に設定されている文字列
			sURL = sLink.Substring(nQuesPosition + 1, nQuesLastPosition - nQuesPosition - 1);
			// リンクのタイトルの文字列
			sCaption = sLink.Substring(nQuesLastPosition + 2);
			// リンク部分を抜き出す
			Array.Resize(ref asURLs, nLinks + 1);
			Array.Resize(ref aiStarts, nLinks + 1);
			Array.Resize(ref aiLengths, nLinks + 1);
			asURLs[nLinks] = sURL;
			// The link start is an offset into the formatted text sWork, not into the source text,
			// because the tags have been stripped.
			aiStarts[nLinks] = sWork.Length;
			aiLengths[nLinks] = sCaption.Length;
			sWork += sCaption;

			nLinks += 1;
			// Resumes the search after this link: its start, plus the link length up to "</a>",
			// plus the 4 characters of "</a>" itself.
			nFoundPosition = nStartPosition + sLink.Length + 4;	// </a>の4文字を足す
		}

		// 最後まで検索して残った部分文字列を足す
		if (nFoundPosition < sText.Length)
		{
			sWork += sText.Substring(nFoundPosition);
		}

		// 実施部分
		// クリア
		oLabel.Invoke(new LinkedLabelRotate.ClearLinkDelegate(this.ClearLink));
		// An interval of 0 shows the whole text at once. Otherwise each character costs nInterval
		// ms, so 40 characters at 10 ms take about 400 ms.
		if (nInterval == 0)
		{
			// ショートフォーマット
			oLabel.Invoke(new LinkedLabelRotate.SetTextDelegate(SetText), sWork);
		}
		else
		{
			// ロングフォーマット
			for (nIndex = 1; nIndex <= sWork.Length; nIndex += 1)
			{
				// Reveals the text from its end: the substring is the last nIndex characters, so
				// "abc" shows as "c", "bc", then "abc".
				oLabel.Invoke(new LinkedLabelRotate.SetTextDelegate(SetText), sWork.Substring(sWork.Length - nIndex, nIndex));
				Application.DoEvents();

				Thread.Sleep(nInterval);
			}
		}
		// Links are added only after the final full text has been set, so their offsets match the
		// displayed text.
		if (asURLs != null)
		{
			// リンクの追加
			for (nIndex = 0; nIndex <= asURLs.Length - 1; nIndex += 1)
			{
				oLabel.Invoke(new LinkedLabelRotate.AddLinkDelegate(this.AddLink), aiStarts[nIndex], aiLengths[nIndex], asURLs[nIndex]);
			}
		}
	}
	
	
	private LinkLabel.Link AddLink(int start, int length, string url)
	{
		return oLinkedLabel.Links.Add(start, length, url);
	}

	private void ClearLink()
	{
		// Mono's LinkLabel keeps the index of its focused link (set by a click) when its links are
		// cleared, and reads it later in the new, shorter list; -1 leaves no link focused. .NET's
		// LinkLabel has no such field, so nothing is set there.
		FieldInfo oFocusedIndex = typeof(LinkLabel).GetField("focused_index", BindingFlags.Instance | BindingFlags.NonPublic);
		if (oFocusedIndex != null)
		{
			oFocusedIndex.SetValue(oLinkedLabel, -1);
		}
		oLinkedLabel.Links.Clear();
	}

	private void SetText(string text)
	{
		oLinkedLabel.Text = text;
	}
}
