' Example of the WebWrappers library, which no program calls this way: IeWrapper drives the browser
' (open a page, wait while busy, read the page, run a script, show and hide the window), and
' WebClientWrapper sends a form by POST. Start: ./start.sh WebWrappersExample (needs a display).
Imports System.Windows.Forms

Module Example
    Sub Main()
        Dim ie As New IeWrapper()
        ie.openUrl("http://203.0.113.10/app/getMessages.cgi?r=0&p=5")
        Do While ie.isBusy()
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
        Console.WriteLine("IeWrapper page: " & ie.getDocument3().getElementsByTagName("html").item(0).outerHTML)
        ie.execJScript("document.title")
        ie.setVisible(True)
        Console.WriteLine("IeWrapper visible: " & ie.isVisible())
        ie.setVisible(False)
        Console.WriteLine("IeWrapper visible: " & ie.isVisible())
        ie.Dispose()

        Dim wc As New WebClientWrapper()
        wc.resetQuery()
        wc.addQuery("r", "0")
        wc.addQuery("p", "5")
        wc.postQuery_SingleThread("http://203.0.113.10/app/getMessages.cgi", "Shift_JIS")
        Console.WriteLine("postQuery reply: " & wc.getHtml())
        wc.Dispose()
    End Sub
End Module
