' Stand-in for Internet Explorer's automation object (CreateObject("InternetExplorer.Application"))
' and for the SHDocVw and mshtml interop types that IeWrapper uses, with only the members called.
' It writes each address it is sent to on standard output and returns at once, as the browser
' does; a thread of its own loads the page through WebClient (so http_proxy applies), then sets
' the document and ReadyState complete and raises DownloadComplete and DocumentComplete.
' There is no renderer and no script engine.
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SHDocVw
    Public Enum tagREADYSTATE
        READYSTATE_UNINITIALIZED = 0
        READYSTATE_LOADING = 1
        READYSTATE_LOADED = 2
        READYSTATE_INTERACTIVE = 3
        READYSTATE_COMPLETE = 4
    End Enum

    Public Interface WebBrowser
        Event DocumentComplete(ByVal pDisp As Object, ByRef URL As Object)
        Event DownloadComplete()
        ReadOnly Property HWND As Integer
        Property Visible As Boolean
        ReadOnly Property LocationURL As String
        ReadOnly Property ReadyState As tagREADYSTATE
        ReadOnly Property Document As Object
        Sub Navigate2(ByRef URL As Object)
        Sub Quit()
    End Interface
End Namespace

Namespace mshtml
    Public Interface IHTMLDocument3
        Function getElementsByTagName(ByVal v As String) As IHTMLElementCollection
    End Interface

    Public Interface IHTMLElementCollection
        ReadOnly Property length As Integer
        Function item(ByVal index As Object) As Object
    End Interface
End Namespace

<ComVisible(True), ProgId("InternetExplorer.Application")>
Public Class InternetExplorerStandIn
    Implements SHDocVw.WebBrowser

    Public Event DocumentComplete(ByVal pDisp As Object, ByRef URL As Object) Implements SHDocVw.WebBrowser.DocumentComplete
    Public Event DownloadComplete() Implements SHDocVw.WebBrowser.DownloadComplete

    Private Shared lastHwnd As Integer = &H10000
    Private ReadOnly nHwnd As Integer = Threading.Interlocked.Add(lastHwnd, 16)
    Private sLocation As String = ""
    Private state As SHDocVw.tagREADYSTATE = SHDocVw.tagREADYSTATE.READYSTATE_UNINITIALIZED
    Private oDocument As HtmlDocumentStandIn
    Private nNavigation As Integer

    Public ReadOnly Property HWND As Integer Implements SHDocVw.WebBrowser.HWND
        Get
            Return nHwnd
        End Get
    End Property

    Public Property Visible As Boolean Implements SHDocVw.WebBrowser.Visible

    Public ReadOnly Property LocationURL As String Implements SHDocVw.WebBrowser.LocationURL
        Get
            Return sLocation
        End Get
    End Property

    Public ReadOnly Property ReadyState As SHDocVw.tagREADYSTATE Implements SHDocVw.WebBrowser.ReadyState
        Get
            Return state
        End Get
    End Property

    Public ReadOnly Property Document As Object Implements SHDocVw.WebBrowser.Document
        Get
            Return oDocument
        End Get
    End Property

    Public Sub Navigate(ByVal URL As String)
        Navigate2(URL)
    End Sub

    Public Sub Navigate2(ByRef URL As Object) Implements SHDocVw.WebBrowser.Navigate2
        Console.WriteLine("browser: open " & CStr(URL))
        Dim sUrl As String = CStr(URL)
        sLocation = sUrl
        state = SHDocVw.tagREADYSTATE.READYSTATE_LOADING
        Dim nThis As Integer = Threading.Interlocked.Increment(nNavigation)
        ' The caller is not held while the page loads: a link clicked on the UI thread would
        ' otherwise wait for HttpWebRequest while other threads wait for the UI thread.
        Dim loader As New Threading.Thread(
            Sub()
                Dim html As String = Load(sUrl)
                ' A later navigation replaces this one, as in the browser.
                If nThis <> nNavigation Then Return
                oDocument = New HtmlDocumentStandIn(html)
                state = SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE
                RaiseEvent DownloadComplete()
                RaiseEvent DocumentComplete(Me, CObj(sUrl))
            End Sub)
        loader.IsBackground = True
        loader.Start()
    End Sub

    Private Shared Function Load(ByVal url As String) As String
        Try
            Using wc As New WebClient()
                wc.Proxy = WebRequest.DefaultWebProxy
                Dim bytes As Byte() = wc.DownloadData(url)
                Dim charset As Match = Regex.Match(wc.ResponseHeaders("Content-Type") & "", "charset=([\w-]+)")
                Return If(charset.Success, Encoding.GetEncoding(charset.Groups(1).Value), Encoding.UTF8).GetString(bytes)
            End Using
        Catch ex As WebException
            Return "<html><body>" & ex.Message & "</body></html>"
        End Try
    End Function

    Public Sub Quit() Implements SHDocVw.WebBrowser.Quit
        Visible = False
        Threading.Interlocked.Increment(nNavigation)
        oDocument = Nothing
    End Sub
End Class

''' <summary>
''' The loaded page: elements are found by tag name in the page text; parentWindow.execScript
''' only reports the script, since there is no script engine.
''' </summary>
Public Class HtmlDocumentStandIn
    Implements mshtml.IHTMLDocument3

    Private ReadOnly sHtml As String

    Public Sub New(ByVal html As String)
        sHtml = html
    End Sub

    Public Function getElementsByTagName(ByVal v As String) As mshtml.IHTMLElementCollection Implements mshtml.IHTMLDocument3.getElementsByTagName
        Dim found As New List(Of Object)
        For Each m As Match In Regex.Matches(sHtml, "<" & v & "\b.*?</" & v & "\s*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            found.Add(New HtmlElementStandIn(m.Value))
        Next
        If found.Count = 0 AndAlso v.ToLower() = "html" Then found.Add(New HtmlElementStandIn("<html>" & sHtml & "</html>"))
        Return New HtmlElementCollectionStandIn(found)
    End Function

    Public ReadOnly Property parentWindow As Object
        Get
            Return New HtmlWindowStandIn()
        End Get
    End Property
End Class

Public Class HtmlElementCollectionStandIn
    Implements mshtml.IHTMLElementCollection

    Private ReadOnly elements As List(Of Object)

    Public Sub New(ByVal elements As List(Of Object))
        Me.elements = elements
    End Sub

    Public ReadOnly Property length As Integer Implements mshtml.IHTMLElementCollection.length
        Get
            Return elements.Count
        End Get
    End Property

    Public Function item(ByVal index As Object) As Object Implements mshtml.IHTMLElementCollection.item
        Return elements(CInt(index))
    End Function
End Class

Public Class HtmlElementStandIn
    Public ReadOnly Property outerHTML As String

    Public Sub New(ByVal html As String)
        outerHTML = html
    End Sub
End Class

Public Class HtmlWindowStandIn
    Public Function execScript(ByVal code As String, ByVal language As String) As Object
        Console.WriteLine("browser: script (" & language & ") not run: " & code)
        Return Nothing
    End Function
End Class
