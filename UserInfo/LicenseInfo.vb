Imports System.Xml.Serialization
''' <summary>
''' Persisted through XmlSerializer with short element names; byteKey3 is written as base64. key and
''' FileExists are XmlIgnore, so a deserialized instance carries no key.
''' </summary>
<XmlRoot("UserInfo")> _
Public Class LicenseInfo


    Sub New()

    End Sub
    <XmlIgnore()> _
    Public key As String

    <XmlIgnore()> _
    Public FileExists As Boolean

    <XmlElement("O")> _
    Public oemId As Integer

    <XmlElement("P")> _
    Public productId As Integer

    <XmlElement("K1")> _
    Public key1 As String

    <XmlElement("K2")> _
    Public key2 As String

    <XmlElement("K3")> _
    Public byteKey3() As Byte

    ''' <summary>
    ''' Every field except FileExists is copied, so the flag set by the loader before this call
    ''' survives.
    ''' </summary>
    Sub setData(ByVal data As LicenseInfo)

        oemId = data.oemId
        productId = data.productId
        key = data.key
        key1 = data.key1
        key2 = data.key2
        byteKey3 = data.byteKey3

    End Sub

End Class
