''' <summary>
''' Builds an XML document in memory, encrypts chosen elements with RSA keys kept in named CSP key
''' containers, and saves the result to a file. The document field is shared state, so
''' createDocument must run first. Elements are then added under the root or under a returned
''' element, and encryptXML and saveDocument follow. updateKeys stores keys under the container
''' names lurits and sasams, which encryptXML's keyName selects, and deleteKey removes a container.
''' </summary>
Public Class SASamsInterfaceXMLProcessor

    Dim document As XmlDocument

    Public Sub createDocument()
        document = New XmlDocument()
        ' The declaration comes first, so the first addChildOfRoot becomes the document element,
        ' and XmlDocument rejects a second element at root level.
        document.AppendChild(document.CreateXmlDeclaration("1.0", "utf-8", Nothing))
    End Sub

    Public Sub deleteKey(ByVal keyName As String)
        Dim rsa As RSACryptoServiceProvider = getKey(keyName)
        rsa.PersistKeyInCsp = False
        rsa.Clear()
    End Sub

    Public Sub updateKeys(ByVal luritsKey As String, ByVal sasamsKey As String)
        importKey("lurits", luritsKey)
        importKey("sasams", sasamsKey)
    End Sub

    Public Function addChildOfRoot(ByVal name As String, ByVal attributeName As String, ByVal attributeValue As String, ByVal value As String) As XmlElement
        Return addChild(document, name, attributeName, attributeValue, value)
    End Function

    Public Function addChildOfChild(ByVal parent As XmlNode, ByVal name As String, ByVal attributeName As String, ByVal attributeValue As String, ByVal value As String) As XmlElement
        Return addChild(parent, name, attributeName, attributeValue, value)
    End Function

    ' W3C XML Encryption of the element under a fresh AES session key, which the named RSA key wraps
    Public Sub encryptXML(ByVal elementName As String, ByVal keyName As String)
        ' Only the first element with that tag is encrypted; with no match, element is Nothing and
        ' the encryption below fails.
        Dim element As XmlElement = document.GetElementsByTagName(elementName)(0)
        Dim sessionKey As New RijndaelManaged With {.KeySize = 256}

        ' False selects PKCS#1 v1.5 padding rather than OAEP, which matches the RSA 1.5 URL
        ' declared for this key.
        Dim encryptedKey As New EncryptedKey With {
            .CipherData = New CipherData(EncryptedXml.EncryptKey(sessionKey.Key, getKey(keyName), False)),
            .EncryptionMethod = New EncryptionMethod(EncryptedXml.XmlEncRSA15Url)}
        ' The container name is written into the output so that a decryptor can map it to its own
        ' copy of the key.
        encryptedKey.KeyInfo.AddClause(New KeyInfoName(keyName))

        Dim encryptedData As New EncryptedData With {
            .Type = EncryptedXml.XmlEncElementUrl,
            .EncryptionMethod = New EncryptionMethod(EncryptedXml.XmlEncAES256Url),
            .CipherData = New CipherData(New EncryptedXml().EncryptData(element, sessionKey, False))}
        encryptedData.KeyInfo.AddClause(New KeyInfoEncryptedKey(encryptedKey))

        EncryptedXml.ReplaceElement(element, encryptedData, False)
    End Sub

    Public Sub saveDocument(ByVal path As String)
        document.Save(path)
    End Sub

    Private Function addChild(ByVal parent As XmlNode, ByVal name As String, ByVal attributeName As String, ByVal attributeValue As String, ByVal value As String) As XmlElement
        Dim element As XmlElement = document.CreateElement(name)
        If attributeName IsNot Nothing Then element.SetAttribute(attributeName, attributeValue)
        ' Nothing or an empty string leaves the element without text.
        If value <> "" Then element.InnerText = value
        Return parent.AppendChild(element)
    End Function

    Private Function getKey(ByVal keyName As String) As RSACryptoServiceProvider
        Return New RSACryptoServiceProvider(New CspParameters With {.KeyContainerName = keyName})
    End Function

    Private Sub importKey(ByVal keyName As String, ByVal keyXml As String)
        Dim rsa As RSACryptoServiceProvider = getKey(keyName)
        rsa.FromXmlString(keyXml)
        ' Keeping the key in the container lets later getKey calls with this name find it.
        rsa.PersistKeyInCsp = True
    End Sub

End Class
