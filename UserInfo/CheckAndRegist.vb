Imports System.Text
Imports System.Net
Imports System.Management
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Results are compared as strings with the server's reply, so registLicense treats a reply of
''' exactly "1" (OK) or "2" (REGISTERED_BY_ME) as success.
''' </summary>
Public Enum RegistStatus As Integer
    NG = 0
    OK = 1
    REGISTERED_BY_ME = 2
End Enum

''' <summary>
''' checkLicense produces REGISTERED_BY_OTHER (3) itself, without contacting the server. Every other
''' value it returns is the server's reply text converted to Integer.
''' </summary>
Public Enum CheckStatus As Integer
    NG = 0
    OK = 1
    REGISTERED_BY_ME = 2
    REGISTERED_BY_OTHER = 3
End Enum

Public Enum ResetStatus As Integer
    NG = 0
    OK = 1
End Enum

Public Enum LicenseStatus As Integer
    NOT_REGISTERED = 0
    FIRST_USE = 1
    DEFACED_INFO = 2
    OK = 3
    CHANGED_INFO = 4
    DELETED_FROM_SERVER = 5
End Enum

Public Class CheckAndRegist

    Private Const MAX_PATH As Integer = 260
    ''' <summary>
    ''' This is the ANSI entry point. getVolumeSerialNumber uses only the serial-number output; the
    ''' name buffers are sized by MAX_PATH.
    ''' </summary>
    Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal pVolumeNameBuffer As StringBuilder, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As ULong, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As StringBuilder, ByVal nFileSystemNameSize As Integer) As Integer

    ''' <summary>
    ''' The license object is stored late-bound. Every later access to oemId, productId, key, key1
    ''' and key2 is resolved at run time, so the object must expose those members, as LicenseInfo
    ''' does.
    ''' </summary>
    Public Sub New(ByRef license As Object)
        oLicenseInfo = license
    End Sub

    ''' <summary>
    ''' This field is handed to WebClientWrapper.getHtml each time a server reply is read.
    ''' </summary>
    Private exException As WebException
    Private oLicenseInfo As Object


    ''' <summary>
    ''' The result is stored as key2 and sent as the mc query field.
    ''' </summary>
    Public Function getFirstMacAddressMD5() As String

        Return getMD5(getFirstNetworkAdapters())

    End Function

    ''' <summary>
    ''' getVolumeSerialNumber already returns an MD5 hex string, so this value is the MD5 of that
    ''' hex text. It is stored as key1 and sent as li. Comparisons stay consistent only because
    ''' every caller goes through this same method.
    ''' </summary>
    Public Function getVolumeSerialNumberMD5() As String

        Return getMD5(getVolumeSerialNumber())

    End Function

    ''' <summary>
    ''' Both paths through the loop leave on the first item. The MAC returned therefore belongs to
    ''' the first adapter WMI enumerates, whether or not it is IP-enabled. A change in enumeration
    ''' order changes key2.
    ''' </summary>
    Private Function getFirstNetworkAdapters() As String
        Dim objMO As ManagementObject = Nothing

        Dim objSearch As New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE MACAddress is not null")
        Dim objMOC As ManagementObjectCollection = objSearch.Get()

        For Each objMO In objMOC
            If Not CBool(objMO.Item("IPEnabled")) Then
                Exit For
            End If
            Dim sIP As String
            Dim ipList As String() = DirectCast(objMO.Item("IPAddress"), String())
            Dim subnets As String() = DirectCast(objMO.Item("IPSubnet"), String())
            For Each sIP In ipList
            Next

            For Each sIP In subnets
            Next
            Exit For
        Next

        Return objMO.Item("MacAddress")
    End Function

    ''' <summary>
    ''' The volume of the system directory is used. On any exception the method returns the MD5 of
    ''' an empty string, so callers always get 32 hex characters.
    ''' </summary>
    Private Function getVolumeSerialNumber() As String
        Dim res As String
        Dim dwVolumeSerialNumber As ULong

        Dim lpMaximumComponentLength, lpFileSystemFlags, dwVolumeNameSize, dwFileSystemNameSize, retVolume As Integer

        Dim pVolumeNameBuffer As New StringBuilder(MAX_PATH)
        Dim lpFileSystemNameBuffer As New StringBuilder(MAX_PATH)
        dwVolumeNameSize = MAX_PATH
        lpMaximumComponentLength = 0
        dwFileSystemNameSize = MAX_PATH

        Try

            ' Left(..., 3) turns a system directory such as C:\Windows\system32 into the root C:\.
            ' The serial is hashed as its decimal text.
            retVolume = GetVolumeInformation(Left(Environment.SystemDirectory, 3), pVolumeNameBuffer, dwVolumeNameSize, dwVolumeSerialNumber, lpMaximumComponentLength, lpFileSystemFlags, lpFileSystemNameBuffer, dwFileSystemNameSize)
            res = getMD5(dwVolumeSerialNumber.ToString)
        Catch ex As Exception
            res = getMD5("")
        End Try
        Return res
    End Function

    ''' <summary>
    ''' The text is ASCII-encoded, so non-ASCII characters become '?' before hashing. BitConverter
    ''' yields hex like "AB-01-...", which is lowercased and stripped of dashes, giving 32 lowercase
    ''' hex characters, for example "ab01...".
    ''' </summary>
    Public Function getMD5(ByVal sText As String) As String

        Dim md5 As New MD5CryptoServiceProvider()
        Dim result As Byte() = md5.ComputeHash(Encoding.ASCII.GetBytes(sText))
        Return BitConverter.ToString(result).ToLower().Replace("-", "")
    End Function

    ''' <summary>
    ''' The given ids are swapped into the shared license object only for the duration of the mode-3
    ''' request, because sendLicenseInfo reads them from there. The previous ids are then restored.
    ''' The key sent is empty, but lo still carries the hash of the stored key.
    ''' </summary>
    Public Function registFirstUse(ByVal oemId As Integer, ByVal productId As Integer) As String
        Dim bckp_oemId As Integer
        Dim bckp_productId As Integer

        bckp_oemId = oLicenseInfo.oemId
        bckp_productId = oLicenseInfo.productId

        oLicenseInfo.oemId = oemId
        oLicenseInfo.productId = productId

        Dim ret As String = sendLicenseInfo("", 3)

        oLicenseInfo.oemId = bckp_oemId
        oLicenseInfo.productId = bckp_productId

        Return ret
    End Function

    ''' <summary>
    ''' Unlike registFirstUse, this overload leaves the given ids in the license object, so a later
    ''' save persists them.
    ''' </summary>
    Public Function checkLicense(ByVal oemId As Integer, ByVal productId As Integer) As Integer

        oLicenseInfo.oemId = oemId
        oLicenseInfo.productId = productId

        Return checkLicense()
    End Function

    ''' <summary>
    ''' With a 32-character stored key, the request is refused locally only when both stored hashes
    ''' differ from this machine's; one matching hash is enough to go on. After the server replies
    ''' "1", key1 and key2 are refreshed, so a single changed component is re-bound to the current
    ''' hardware.
    ''' </summary>
    Public Function checkLicense() As Integer
        If oLicenseInfo.key IsNot Nothing AndAlso oLicenseInfo.key.Length = 32 Then
            If oLicenseInfo.key1 <> getVolumeSerialNumberMD5() AndAlso oLicenseInfo.key2 <> getFirstMacAddressMD5() Then
                Return CheckStatus.REGISTERED_BY_OTHER
            End If

            Dim res_check As String = sendLicenseInfo(oLicenseInfo.key, 0)

            If res_check = CStr(CheckStatus.OK) Then

                oLicenseInfo.key1 = getVolumeSerialNumberMD5()
                oLicenseInfo.key2 = getFirstMacAddressMD5()

            End If
            Return res_check
        Else
            ' Without a 32-character key there is no local hardware comparison, and the server
            ' alone decides.
            Dim res_check As String = sendLicenseInfo(oLicenseInfo.key, 0)

            If res_check = CStr(CheckStatus.OK) Then

                oLicenseInfo.key1 = getVolumeSerialNumberMD5()
                oLicenseInfo.key2 = getFirstMacAddressMD5()


            End If
            Return res_check
        End If

    End Function

    ''' <summary>
    ''' This is mode 1, and the name and mail are sent only when both are given. On reply "1" or
    ''' "2", the key and the current hardware hashes are written into the license object. Nothing
    ''' here saves them to disk.
    ''' </summary>
    Public Function registLicense(ByVal sKey As String, Optional ByVal sName As String = Nothing, Optional ByVal sMail As String = Nothing) As String
        Dim res_regist As String = sendLicenseInfo(sKey, 1, sName, sMail)

        If res_regist = CStr(RegistStatus.OK) OrElse res_regist = CStr(RegistStatus.REGISTERED_BY_ME) Then
            oLicenseInfo.key1 = getVolumeSerialNumberMD5()
            oLicenseInfo.key2 = getFirstMacAddressMD5()
            oLicenseInfo.key = sKey
        End If
        Return res_regist
    End Function

    ''' <summary>
    ''' This is mode 2. It binds the key and the hardware hashes the same way, but only on reply
    ''' "1".
    ''' </summary>
    Public Function resetLicense(ByVal sKey As String) As String
        Dim res_reset As String = sendLicenseInfo(sKey, 2)
        If res_reset = CStr(ResetStatus.OK) Then
            oLicenseInfo.key1 = getVolumeSerialNumberMD5()
            oLicenseInfo.key2 = getFirstMacAddressMD5()
            oLicenseInfo.key = sKey
        End If
        Return res_reset
    End Function

    ''' <summary>
    ''' nMode indexes arURL: 0 check, 1 register, 2 reset, 3 first use. On any exception the user
    ''' chooses Retry, which calls again with the same key and mode, or Cancel, which returns
    ''' Nothing and asks the application to exit.
    ''' </summary>
    Private Function sendLicenseInfo(ByVal sKey As String, ByVal nMode As Integer, Optional ByVal sName As String = Nothing, Optional ByVal sMail As String = Nothing) As String
        Dim sReturn As String
        Dim oWebClient As New WebClientWrapper
        Dim arURL() As String
        Dim sNetworkAddress As String

        Try
            arURL = New String() {"http://203.0.113.10/license/checkLicense3.cgi", "http://203.0.113.10/license/registLicense3.cgi", "http://203.0.113.10/license/resetLicense3.cgi", "http://203.0.113.10/license/registFirstUse3.cgi"}

            ' lo is the hash of the key already stored in the license object, not of sKey, so
            ' during registration it carries the previous key.
            sNetworkAddress = arURL(nMode) & String.Format("?li={0}&mc={1}&key={2}&lo={3}&o={4}&p={5}", getVolumeSerialNumberMD5(), getFirstMacAddressMD5(), sKey, getMD5(oLicenseInfo.key), oLicenseInfo.oemId.ToString, oLicenseInfo.productId.ToString)

            If sName IsNot Nothing AndAlso sMail IsNot Nothing Then

                ' The bytes are URL-encoded first and then DES-encrypted. encryptDES returns
                ' uppercase hex, so the result needs no further escaping in the query.
                sName = encryptDES(UrlEncode(sName, "EUC-JP"), "YOUR_DES_KEY")
                sMail = encryptDES(UrlEncode(sMail, "EUC-JP"), "YOUR_DES_KEY")

                sNetworkAddress += String.Format("&nn={0}&mm={1}", sName, sMail)
            End If


            oWebClient.openUrl(sNetworkAddress, "Shift_JIS", True)

            ' openUrl returns before the reply arrives. Polling isBusy while pumping messages
            ' keeps the UI responsive, and other UI events may run during the wait.
            While oWebClient.isBusy()
                Application.DoEvents()
            End While

            sReturn = oWebClient.getHtml(exException)
        Catch ex As Exception
            If showNetworkError(ex.Message) = DialogResult.Retry Then
                sReturn = sendLicenseInfo(sKey, nMode)
            Else
                sReturn = Nothing
                Application.Exit()
            End If

        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' This shows a Retry/Cancel error dialog that quotes the exception message. sendLicenseInfo
    ''' treats Retry as a retry and any other result as exit.
    ''' </summary>
    Public Function showNetworkError(ByVal sMessage As String) As DialogResult
        Dim sProgramName As String = "プログラム"

        Return MessageBox.Show( _
            "以下のエラーにより " & sProgramName & "の処理が続行できません。" & vbCrLf & vbCrLf & _
            sMessage & vbCrLf & vbCrLf & _
            "しばらくしてからもう一度実行して下さい。" & vbCrLf & vbCrLf & "[キャンセル]ボタンをクリックすると" & sProgramName & "が終了します。", _
            "申し訳ございません", _
            MessageBoxButtons.RetryCancel, _
            MessageBoxIcon.Error)
    End Function

    ''' <summary>
    ''' The dialog suggests that security software may be blocking the connection, and it names the
    ''' running executable taken from the first command-line argument.
    ''' </summary>
    Public Function showNetworkError() As DialogResult
        Dim sProgramName As String = "プログラム"

        Return MessageBox.Show( _
            "ノートン インターネットセキュリティ(パーソナル ファイアウォール)などの" & vbCrLf & _
            "セキュリティソフトによって、" & sProgramName & "(" & System.IO.Path.GetFileName(Environment.GetCommandLineArgs()(0)) & ")の通信が" & vbCrLf & _
            "遮断されている可能性があります。" & vbCrLf & vbCrLf & _
            "お手数ですがセキュリティソフトの設定をご確認ください" & vbCrLf & _
            "(その方法については各ソフトのマニュアルをご覧ください)。" & vbCrLf & vbCrLf & _
            "[キャンセル]ボタンをクリックすると" & sProgramName & "が終了します。", _
            "プログラムがインターネットに接続できませんでした", _
            MessageBoxButtons.RetryCancel, _
            MessageBoxIcon.Error)
    End Function

    ''' <summary>
    ''' The text and key are both EUC-JP encoded. The key is folded to DES's 8 bytes, and the same
    ''' bytes serve as both Key and IV. Each output byte becomes two uppercase hex digits. With the
    ''' provider's default padding, a 5-byte input gives an 8-byte block, which is 16 hex
    ''' characters.
    ''' </summary>
    Public Function encryptDES(ByVal str As String, ByVal key As String) As String
        Dim bytesIn As Byte() = Encoding.GetEncoding("EUC-JP").GetBytes(str)
        Dim bytesOut As Byte()

        Dim csp As New DESCryptoServiceProvider()
        Dim bytesKey As Byte() = Encoding.GetEncoding("EUC-JP").GetBytes(key)

        csp.Key = ResizeBytesArray(bytesKey, csp.Key.Length)
        csp.IV = ResizeBytesArray(bytesKey, csp.IV.Length)

        Dim ms As New System.IO.MemoryStream()
        Dim encStream As ICryptoTransform = csp.CreateEncryptor()

        Dim cs As New CryptoStream(ms, encStream, CryptoStreamMode.Write)

        cs.Write(bytesIn, 0, bytesIn.Length)
        ' The final padded block is written only here, so this must run before ms.ToArray or the
        ' last block would be missing.
        cs.FlushFinalBlock()
        bytesOut = ms.ToArray()
        cs.Close()
        ms.Close()

        Dim strout As String = ""
        For i As Integer = 0 To bytesOut.Length - 1

            strout = strout & String.Format("{0:X2}", bytesOut(i))
        Next
        Return strout
    End Function

    ''' <summary>
    ''' A shorter or equal input is copied and zero-padded. A longer input is XOR-folded cyclically:
    ''' with newSize 8 and 10 bytes b0..b9, the result is b0^b8, b1^b9, b2..b7.
    ''' </summary>
    Private Shared Function ResizeBytesArray(ByVal bytes As Byte(), ByVal newSize As Integer) As Byte()

        Dim newBytes As Byte() = New Byte(newSize - 1) {}
        Dim newBytesIdx As Integer = 0
        Dim i As Integer
        Dim j As Integer
        If bytes.Length <= newSize Then
            For i = 0 To bytes.Length - 1
                newBytes(i) = bytes(i)
            Next
        Else
            newBytesIdx = 0
            For j = 0 To bytes.Length - 1
                newBytes(newBytesIdx) = newBytes(newBytesIdx) Xor bytes(j)
                newBytesIdx += 1

                If newBytesIdx >= newBytes.Length Then
                    newBytesIdx = 0
                End If
            Next
        End If
        Return newBytes
    End Function

    ''' <summary>
    ''' Bytes are escaped one at a time in the chosen encoding. For example, "a b/" becomes
    ''' "a+b%2F", and a two-byte EUC-JP character becomes two %XX groups.
    ''' </summary>
    Private Function UrlEncode(ByVal str As String, Optional ByVal encode As String = "UTF-8") As String

        Dim enc As Encoding = Encoding.GetEncoding(encode)
        Dim bytes As Byte() = enc.GetBytes(str)

        Dim ret As String = ""
        For Each b As Byte In bytes
            If b = Asc(" "c) Then
                ' スペースだけは特別に +に変換する
                ret += "+"
            ElseIf &H27 <= b AndAlso b <= &H2A OrElse &H2D <= b AndAlso b <= &H2E OrElse &H30 <= b AndAlso b <= &H39 OrElse &H41 <= b AndAlso b <= &H5A OrElse b = &H5F OrElse &H61 <= b AndAlso b <= &H7A Then
                ' 非エスケープ文字(a-z A-Z 0-9 - _ . ' ( ) *)はそのまま
                ret += Chr(b)
            Else
                ' それ以外の文字は%16進数の形にする
                ret += String.Format("%{0:X2}", b)
            End If
        Next

        Return ret
    End Function

End Class
