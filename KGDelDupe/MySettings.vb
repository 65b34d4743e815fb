''' <summary>
''' Holds a set of Boolean options that XmlSerializer writes under a UserInfo root, one element per
''' public field. setData copies every serialized flag from another instance into this one, so an
''' existing object can take over loaded values in place.
''' </summary>
<System.Xml.Serialization.XmlRoot("UserInfo")> _
Public Class MySettings
    ''' <summary>
    ''' Left out of the XML and not copied by setData, so it keeps whatever the caller set on this
    ''' instance.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
      Public FileExists As Boolean

    <System.Xml.Serialization.XmlElement("name")> _
      Public name As Boolean

    <System.Xml.Serialization.XmlElement("address")> _
       Public address As Boolean

    <System.Xml.Serialization.XmlElement("tel")> _
      Public tel As Boolean

    <System.Xml.Serialization.XmlElement("fax")> _
     Public fax As Boolean

    <System.Xml.Serialization.XmlElement("mail")> _
    Public mail As Boolean

    <System.Xml.Serialization.XmlElement("toOneFile")> _
       Public toOneFile As Boolean

    <System.Xml.Serialization.XmlElement("toOriginal")> _
      Public toOriginal As Boolean

    <System.Xml.Serialization.XmlElement("delAllDupe")> _
        Public delAllDupe As Boolean

    ''' <summary>
    ''' Throws NullReferenceException if data is Nothing.
    ''' </summary>
    Public Sub setData(ByVal data As MySettings)
        Me.name = data.name
        Me.address = data.address
        Me.tel = data.tel
        Me.fax = data.fax
        Me.mail = data.mail
        Me.toOneFile = data.toOneFile
        Me.toOriginal = data.toOriginal
        Me.delAllDupe = data.delAllDupe
    End Sub
End Class
