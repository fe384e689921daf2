''' <summary>
''' Checks the enveloped XML signature of a licence document against an RSA public key given as
''' RSAKeyValue XML.
''' </summary>
Public NotInheritable Class XmlDocumentSigning
    Private Sub New()
    End Sub

    ''' <summary>
    ''' True only when the document holds exactly one signature, that signature covers the whole
    ''' document and it verifies with publicKey.
    ''' </summary>
    Public Shared Function VerifyXmlDocument(ByVal document As Xml.XmlDocument, ByVal publicKey As Xml.XmlDocument) As Boolean
        Dim signatures As Xml.XmlNodeList = document.GetElementsByTagName("Signature", Security.Cryptography.Xml.SignedXml.XmlDsigNamespaceUrl)
        If signatures.Count <> 1 Then Return False

        Dim signed As New Security.Cryptography.Xml.SignedXml(document)
        signed.LoadXml(DirectCast(signatures(0), Xml.XmlElement))
        If signed.SignedInfo.References.Count <> 1 OrElse DirectCast(signed.SignedInfo.References(0), Security.Cryptography.Xml.Reference).Uri <> "" Then Return False

        Using key As New Security.Cryptography.RSACryptoServiceProvider
            key.FromXmlString(publicKey.OuterXml)
            Return signed.CheckSignature(key)
        End Using
    End Function
End Class
