Imports System.Xml.Serialization
Imports System.Windows.Forms

Public Class ManipulateUserInfo

    ''' <summary>
    ''' The file lives in the application's startup folder and is set hidden after each save.
    ''' </summary>
    Private sFileName As String = ".target.bin"
    Public oData As Object
    Private tType As Type

    Public Sub New()

    End Sub

    Public Sub New(ByRef data As Object, ByVal type As Type, Optional ByVal filename As String = "")

        loadUserInfoFromFile(data, type, filename)

    End Sub

    ''' <summary>
    ''' data must expose FileExists and setData late-bound, as LicenseInfo does. type is what
    ''' XmlSerializer is built for. An empty filename keeps the current one.
    ''' </summary>
    Public Sub loadUserInfoFromFile(ByRef data As Object, ByVal type As Type, Optional ByVal filename As String = "")

        If filename <> "" Then

            sFileName = filename

        End If

        oData = data
        tType = type

        loadUserInfoFromFile()

    End Sub

    Private Sub loadUserInfoFromFile()

        'クラスをシリアライズできるようにする 
        Dim srXML As XmlSerializer
        Try

            srXML = New XmlSerializer(tType)
        Catch ex As Exception
            ' If serializer creation fails, the method waits two seconds and tries again,
            ' repeating for as long as it keeps failing.
            System.Threading.Thread.Sleep(2000)
            loadUserInfoFromFile()
            Exit Sub
        End Try


        Dim fs As System.IO.FileStream
        ' Read or deserialize errors are swallowed, so data keeps its prior values. The after-load
        ' hook runs in every case.
        Try

            oData.FileExists = System.IO.File.Exists(Application.StartupPath & "\" & sFileName)
            If oData.FileExists = True Then

                'XMLファイルをデシリアライズする 
                fs = New System.IO.FileStream(Application.StartupPath & "\" & sFileName, System.IO.FileMode.Open)

                oData.setData(srXML.Deserialize(fs))


                'ファイルを閉じる 
                fs.Close()

            End If
        Catch ex As Exception
        End Try
        AfterLoadLicenseInfoFromFile()
    End Sub

    ''' <summary>
    ''' The before-save hook runs first. The existing hidden file is deleted because opening a
    ''' hidden file with FileMode.Create fails. The method returns False on any error.
    ''' </summary>
    Public Function saveUserInfoToFile() As Boolean
        Dim fs As System.IO.FileStream
        'クラスをシリアライズできるようにする 
        Dim srXML As New XmlSerializer(tType)

        BeforeSaveLicenseInfoToFile()

        Try

            If System.IO.File.Exists(Application.StartupPath & "\" & sFileName) Then

                System.IO.File.Delete(Application.StartupPath & "\" & sFileName)

            End If

            'XMLファイルに保存する 
            fs = New System.IO.FileStream(Application.StartupPath & "\" & sFileName, System.IO.FileMode.Create)
            srXML.Serialize(fs, oData)

            'ファイルを閉じる 
            fs.Close()
            System.IO.File.SetAttributes(Application.StartupPath & "\" & sFileName, System.IO.FileAttributes.Hidden)

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' These are empty hooks for subclasses, run after every load attempt and before every save.
    ''' </summary>
    Protected Overridable Sub AfterLoadLicenseInfoFromFile()
    End Sub
    Protected Overridable Sub BeforeSaveLicenseInfoToFile()
    End Sub
End Class
