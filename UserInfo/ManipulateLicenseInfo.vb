Public Class ManipulateLicenseInfo
    Inherits ManipulateUserInfo
#Region "コンストラクタ・初期化処理"
    ''' <summary>
    ''' 新規でインスタンスを生成します。
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        ' NOP
    End Sub
    ''' <summary>
    ''' 既存データを元に新しいインスタンスを生成します。
    ''' </summary>
    ''' <param name="data">参照する生成済みのデータ（新規で作成する場合は<c>byval</c>：値渡し）</param>
    ''' <param name="type">伴データ型のType</param>
    ''' <param name="filename">ファイル名（空文字列の場合はデフォルト）</param>
    ''' <remarks>初期化処理を行うというよりも、新しく生成したものであるかの判定を行っている</remarks>
    Sub New(ByRef data As Object, ByVal type As Type, Optional ByVal filename As String = "")
        MyBase.New(data, type, filename)
    End Sub
#End Region
#Region "ライセンス認証"
    ''' <summary>
    ''' ライセンスを認証します。
    ''' </summary>
    ''' <param name="nMinProductId">対象とする製品ID（下限）</param>
    ''' <param name="nMaxProductId">対象とする製品ID（上限）</param>
    ''' <param name="nMyProductId">対象の製品ID（認証されたもの）が返ります</param>
    ''' <param name="nOemId">OEMID（省略可能<c>既定パラメータ：0</c>）</param>
    ''' <returns>0:未設定,1:初回起動,2:キー未認証,3:キー認証済（サーバーでのチェックあり）,4:キー認証済（サーバーでのチェックなし）,5:認証失敗</returns>
    ''' <remarks></remarks>
    Function checkWithServer(ByVal nMinProductId As Integer, ByVal nMaxProductId As Integer, ByRef nMyProductId As Integer, Optional ByVal nOemId As Integer = 0) As Integer
        Dim nResult As Integer
        If oData Is Nothing Then
            Return 0
        End If

        '' オブジェクトを生成
        Dim car As New CheckAndRegist(oData)

        nMyProductId = 0
        If oData.key = "" Then
            '' 未登録
            If oData.FileExists = False Then
                '' 初回起動
                nResult = 1
                car.registFirstUse(nOemId, nMinProductId)
            ElseIf oData.key1 = "" Then
                '' 登録していない
                nResult = 0
            Else
                '' キーの入力がない
                nResult = 2
            End If

        ElseIf LicenseStatus.NOT_REGISTERED < oData.productId AndAlso 1 = checkLincenseToServer() Then
            '' 登録済みである
            '' →そのまま返す
            nMyProductId = oData.productId
            nResult = 3
        Else
            '' キーが間違っている
            '' 自分に該当する製品IDを探す
            nResult = 5
            For i As Integer = nMaxProductId To nMinProductId Step -1
                If 1 = car.checkLicense(oData.oemId, i) Then
                    nResult = 4
                    nMyProductId = i
                    Exit For
                End If
            Next
            If nResult = 5 Then
                nMyProductId = 0
            End If
        End If
        Return nResult
    End Function

    ''' <summary>
    ''' ライセンスキーを認証します（既に登録済みであることを前提とする）。
    ''' </summary>
    ''' <param name="car">CheckAndRegistのインスタンス（省略可能）</param>
    ''' <returns>1:成功、0:失敗</returns>
    ''' <remarks>サーバーへの問い合わせ（ライセンス認証）を行います。</remarks>
    Function checkLincenseToServer(Optional ByVal car As CheckAndRegist = Nothing) As Integer
        If oData Is Nothing Then
            Return 0
        End If
        If car Is Nothing Then
            '' オブジェクトを生成
            car = New CheckAndRegist(oData)
        End If

        Return car.checkLicense(oData.oemId, oData.productId)
    End Function

    ''' <summary>
    ''' ライセンスキーをサーバーに登録します。
    ''' </summary>
    ''' <param name="car">CheckAndRegistのインスタンス（省略可能）</param>
    ''' <returns>1:成功（または認証済み）、0:失敗</returns>
    ''' <remarks></remarks>
    Function registLicenseToServer(Optional ByVal car As CheckAndRegist = Nothing) As Integer
        '' 登録処理（既存データ）
        Return registLicenseToServer(Nothing, Nothing, car)
    End Function
    ''' <summary>
    ''' ライセンスキーをサーバーに登録します。
    ''' </summary>
    ''' <param name="name">ユーザー名</param>
    ''' <param name="mail">メールアドレス</param>
    ''' <param name="car">CheckAndRegistのインスタンス（省略可能）</param>
    ''' <returns>1:成功（または認証済み）、0:失敗</returns>
    ''' <remarks>
    ''' 既存データに対するプロパティの変更を行ったのち、サーバーに登録を行います。
    ''' </remarks>
    Function registLicenseToServer(ByVal name As String, ByVal mail As String, Optional ByVal car As CheckAndRegist = Nothing) As Integer
        If oData Is Nothing Then
            Return 0
        End If

        If car Is Nothing Then
            '' オブジェクトを生成
            car = New CheckAndRegist(oData)
        End If
        If name Is Nothing Then
            Return car.registLicense(oData.key, Nothing, Nothing)
        End If
        oData.key = getMD5(mail)
        Return car.registLicense(oData.key, name, mail)
    End Function

    ''' <summary>
    ''' ライセンスの初期化を行います。（既存データが前提）
    ''' </summary>
    ''' <param name="car">CheckAndRegistのインスタンス（省略可能）</param>
    ''' <returns>1:成功、0:失敗</returns>
    ''' <remarks></remarks>
    Function resetLicenseToServer(Optional ByVal car As CheckAndRegist = Nothing) As Integer
        If oData Is Nothing Then
            Return 0
        End If
        If car Is Nothing Then
            '' オブジェクトを生成
            car = New CheckAndRegist(oData)
        End If
        Return car.resetLicense(oData.key)
    End Function

    ''' <summary>
    ''' 文字列(Ascii)をMD5(Hex)に変換します。
    ''' </summary>
    ''' <param name="sText">対象の文字列</param>
    ''' <returns>変換後の文字列</returns>
    ''' <remarks></remarks>
    Function getMD5(ByVal sText As String) As String
        '' オブジェクトを生成
        Dim car As New CheckAndRegist(oData)
        Return car.getMD5(sText)
    End Function
    ''' <summary>
    ''' ファイルからユーザー情報を読み込み、アプリケーションのデータとして変換します。
    ''' </summary>
    ''' <remarks>UserInfo.LoadUserInfoToFileとUserInfo.DoSavingAllで処理が実行されます。</remarks>
    Protected Overrides Sub AfterLoadLicenseInfoFromFile()
        oData.byteKey3 = decryptRC2(oData.byteKey3)
        If oData.byteKey3 Is Nothing Then
            oData.key = ""
        Else
            oData.key = System.Text.Encoding.ASCII.GetString(oData.byteKey3)
        End If
    End Sub

    ''' <summary>
    ''' アプリケーションのデータをファイルに書き込む用にユーザー情報を変換します。
    ''' </summary>
    ''' <remarks>UserInfo.SaveUserInfoToFileとUserInfo.DoSavingAllで処理が実行されます。</remarks>
    Protected Overrides Sub BeforeSaveLicenseInfoToFile()
        oData.byteKey3 = encryptRC2(oData.key)
    End Sub

    ''' <summary>
    ''' [サンプル]RC2による暗号化(sKey:longlongpassword,sIV:password)
    ''' </summary>
    ''' <param name="sSource">暗号化対象の文字列(Ascii)</param>
    ''' <returns>暗号化後のバイト配列</returns>
    ''' <remarks></remarks>
    Protected Function encryptRC2(ByVal sSource As String) As Byte()
        Return encryptRC2("longlongpassword", "password", sSource)
    End Function
    ''' <summary>
    ''' [サンプル]RC2による暗号化
    ''' </summary>
    ''' <param name="sKey">鍵（8byte-16byteの間）</param>
    ''' <param name="sIV">初期ベクター（長さは問わない）</param>
    ''' <param name="sSource">暗号化対象の文字列(Ascii)</param>
    ''' <returns>暗号化後のバイト配列</returns>
    ''' <remarks></remarks>
    Protected Function encryptRC2(ByVal sKey As String, ByVal sIV As String, ByVal sSource As String) As Byte()
        Return encryptRC2(System.Text.Encoding.ASCII.GetBytes(sKey), System.Text.Encoding.ASCII.GetBytes(sIV), sSource)
    End Function
    ''' <summary>
    ''' [サンプル]RC2による暗号化
    ''' </summary>
    ''' <param name="rc2Key">鍵（8byte-16byteの間）</param>
    ''' <param name="rc2IV">初期ベクター（長さは問わない）</param>
    ''' <param name="sSource">暗号化対象の文字列(Ascii)</param>
    ''' <returns>暗号化後のバイト配列</returns>
    ''' <remarks></remarks>
    Protected Function encryptRC2(ByVal rc2Key As Byte(), ByVal rc2IV As Byte(), ByVal sSource As String) As Byte()
        Dim rc2 As New System.Security.Cryptography.RC2CryptoServiceProvider()
        Dim byteSource As Byte() = System.Text.Encoding.ASCII.GetBytes(sSource)

        ' The stream used to store the encrypted data.
        Dim output As New System.IO.MemoryStream()

        ' Create a CryptoStream.
        Dim cryptStream As New System.Security.Cryptography.CryptoStream(output, _
            rc2.CreateEncryptor(rc2Key, rc2IV), System.Security.Cryptography.CryptoStreamMode.Write)

        ' Insert the value into the Cryptography Stream and encrypt it.
        cryptStream.Write(byteSource, 0, byteSource.Length)
        cryptStream.Close()

        ' Convert the encrypted stream to an array of bytes.
        Dim byteResult As Byte() = output.ToArray
        output.Close()
        Return byteResult
    End Function

    ''' <summary>
    ''' [サンプル]RC2による復号(sKey:longlongpassword,sIV:password)
    ''' </summary>
    ''' <param name="byteSource">暗号化されたバイト配列</param>
    ''' <returns>元の文字列(Ascii)</returns>
    ''' <remarks></remarks>
    Protected Function decryptRC2(ByVal byteSource As Byte()) As Byte()
        Return decryptRC2("longlongpassword", "password", byteSource)
    End Function

    ''' <summary>
    ''' [サンプル]RC2による復号
    ''' </summary>
    ''' <param name="sKey">鍵（8byte-16byteの間）</param>
    ''' <param name="sIV">初期ベクター（長さは問わない）</param>
    ''' <param name="byteSource">暗号化されたバイト配列</param>
    ''' <returns>元の文字列(Ascii)</returns>
    ''' <remarks></remarks>
    Protected Function decryptRC2(ByVal sKey As String, ByVal sIV As String, ByVal byteSource As Byte()) As Byte()
        If byteSource Is Nothing Then
            Return Nothing
        End If
        Return decryptRC2(System.Text.Encoding.ASCII.GetBytes(sKey), System.Text.Encoding.ASCII.GetBytes(sIV), byteSource)
    End Function

    ''' <summary>
    ''' [サンプル]RC2による復号
    ''' </summary>
    ''' <param name="rc2Key">鍵（8byte-16byteの間）</param>
    ''' <param name="rc2IV">初期ベクター（長さは問わない）</param>
    ''' <param name="byteSource">暗号化されたバイト配列</param>
    ''' <returns>元の文字列(Ascii)</returns>
    ''' <remarks>復号に失敗した場合は、Nothingが返ります。</remarks>
    Protected Function decryptRC2(ByVal rc2Key As Byte(), ByVal rc2IV As Byte(), ByVal byteSource As Byte()) As Byte()
        Dim byteResult As Byte()
        Dim rc2 As New System.Security.Cryptography.RC2CryptoServiceProvider()

        ' The stream used to store the decrypted data.
        Dim output As New System.IO.MemoryStream()

        ' Create a CryptoStream.
        Dim cryptStream As New System.Security.Cryptography.CryptoStream(output, _
            rc2.CreateDecryptor(rc2Key, rc2IV), System.Security.Cryptography.CryptoStreamMode.Write)

        ' Insert the value into the Cryptography Stream and decrypt it.
        Try
            cryptStream.Write(byteSource, 0, byteSource.Length)
            cryptStream.Close()

            ' Convert the decrypted stream to an array of bytes.
            byteResult = output.ToArray
        Catch ex As Exception
            byteResult = Nothing
        End Try
        output.Close()
        Return byteResult
    End Function

#End Region

End Class
