''' <summary>
''' One sale for EET: reads the sale text from the accounting program, computes its control
''' codes PKP and BKP, sends it as a signed SOAP message and turns the answer into the result lines.
''' </summary>
Public Class EET
    Private Const eetNS As String = "http://fs.mfcr.cz/eet/schema/v3"
    Private Const soapNS As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const wsseNS As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
    Private Const wsuNS As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"
    Private Const x509v3 As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3"
    Private Const rsaSHA256 As String = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
    Private Const productionURL As String = "https://prod.eet.cz:443/eet/services/EETServiceSOAP/v3"
    Private Const playGroundURL As String = "https://pg.eet.cz/eet/services/EETServiceSOAP/v3"

    Private ReadOnly povinneUdaje As String() = {"dic_popl", "id_provoz", "id_pokl", "porad_cis", "dat_trzby", "celk_trzba", "rezim"}
    Private hlavicka, data As XmlElement
    Private eetCrypto As MYCRYPTO
    Private pkp As Byte(), bkp As String
    Private soapMessage As XmlDocument, soapResponse As String

    Public ResultForUcto As String

    Public ReadOnly Property GetClearBKP As String
        Get
            Return UCase(bkp)
        End Get
    End Property

    ''' <summary>
    ''' The PKP in base64, broken after its 171st character.
    ''' </summary>
    Public ReadOnly Property GetPKP2Lines As String
        Get
            Dim pkp64 As String = Convert.ToBase64String(pkp)
            Return pkp64.Substring(0, 171) & Environment.NewLine & pkp64.Substring(171)
        End Get
    End Property

    Public Sub Compute_PKP_BKP()
        Try
            ' The signed text: dic_popl|id_provoz|id_pokl|porad_cis|dat_trzby|celk_trzba, the amount
            ' with two decimals and a dot.
            Dim plainText As String = String.Join("|", data.GetAttribute("dic_popl"), data.GetAttribute("id_provoz"), data.GetAttribute("id_pokl"), data.GetAttribute("porad_cis"), data.GetAttribute("dat_trzby"), Decimal.Parse(data.GetAttribute("celk_trzba"), Globalization.CultureInfo.InvariantCulture).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
            pkp = eetCrypto(Encoding.UTF8.GetBytes(plainText))
            ' The BKP is the SHA-1 of the PKP bytes in hex, in five groups of eight joined by "-".
            bkp = Regex.Replace(BitConverter.ToString(eetCrypto.GetSHA1(pkp)).Replace("-", "").ToLower, "(.{8})(?!$)", "$1-")
        Catch ex As Exception
            Throw New ApplicationException(MYERRORS.BkpPkpErr)
        End Try
    End Sub

    Public Sub CreateSignedSOAPmessage()
        Compute_PKP_BKP()
        Try
            CryptoConfig.AddAlgorithm(GetType(RSAPKCS1SHA256SignatureDescription), rsaSHA256)
            soapMessage = New XmlDocument With {.PreserveWhitespace = True}
            soapMessage.LoadXml(String.Format("<soap:Envelope xmlns:soap=""{0}""><soap:Header><wsse:Security xmlns:wsse=""{1}"" xmlns:wsu=""{2}"" soap:mustUnderstand=""1"">" &
                "<wsse:BinarySecurityToken wsu:Id=""cert"" ValueType=""{3}"" EncodingType=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary"">{4}</wsse:BinarySecurityToken>" &
                "</wsse:Security></soap:Header><soap:Body xmlns:wsu=""{2}"" wsu:Id=""body""><Trzba xmlns=""{5}""><Hlavicka/><Data/><KontrolniKody>" &
                "<pkp digest=""SHA256"" cipher=""RSA2048"" encoding=""base64"">{6}</pkp><bkp digest=""SHA1"" encoding=""base16"">{7}</bkp></KontrolniKody></Trzba></soap:Body></soap:Envelope>",
                soapNS, wsseNS, wsuNS, x509v3, Convert.ToBase64String(eetCrypto.GetEETCert.RawData), eetNS, Convert.ToBase64String(pkp), bkp))

            Dim trzba As XmlElement = soapMessage.GetElementsByTagName("Trzba", eetNS)(0)
            With trzba("Hlavicka", eetNS)
                .SetAttribute("uuid_zpravy", Guid.NewGuid.ToString)
                .SetAttribute("dat_odesl", Now.ToString("yyyy-MM-ddTHH:mm:sszzz"))
                For Each udaj In {"prvni_zaslani", "overeni"}
                    If Not IsNothing(hlavicka) AndAlso hlavicka.HasAttribute(udaj) Then .SetAttribute(udaj, hlavicka.GetAttribute(udaj))
                Next
            End With
            For Each atribut As XmlAttribute In data.Attributes
                If atribut.Name <> "on_line" Then trzba("Data", eetNS).SetAttribute(atribut.Name, atribut.Value)
            Next

            ' WS-Security: the soap Body signed by exclusive c14n and RSA-SHA256, KeyInfo pointing at the
            ' BinarySecurityToken.
            Dim signer As New WsuSignedXml(soapMessage) With {.SigningKey = eetCrypto.GetRSAEnh}
            signer.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl
            signer.SignedInfo.SignatureMethod = rsaSHA256
            Dim reference As New Reference("#body") With {.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"}
            reference.AddTransform(New XmlDsigExcC14NTransform)
            signer.AddReference(reference)
            Dim tokenReference As XmlElement = soapMessage.CreateElement("wsse", "SecurityTokenReference", wsseNS)
            Dim tokenLink As XmlElement = tokenReference.AppendChild(soapMessage.CreateElement("wsse", "Reference", wsseNS))
            tokenLink.SetAttribute("URI", "#cert")
            tokenLink.SetAttribute("ValueType", x509v3)
            signer.KeyInfo.AddClause(New KeyInfoNode(tokenReference))
            signer.ComputeSignature()
            soapMessage.GetElementsByTagName("Security", wsseNS)(0).AppendChild(soapMessage.ImportNode(signer.GetXml, True))
        Catch ex As Exception
            Throw New ApplicationException(MYERRORS.SOAPsignErr)
        End Try
    End Sub

    Public Sub SendReceiveSOAPmsg()
        Dim url As String = If(isPlayGround, playGroundURL, productionURL)
        If Environment.GetEnvironmentVariable("EET_URL") <> "" Then url = Environment.GetEnvironmentVariable("EET_URL")

        Try
            Using client As New WebClient With {.Encoding = Encoding.UTF8}
                client.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
                client.Headers("SOAPAction") = "http://fs.mfcr.cz/eet/OdeslaniTrzby"
                soapResponse = client.UploadString(url, soapMessage.OuterXml)
            End Using
        Catch ex As WebException When ex.Status = WebExceptionStatus.SecureChannelFailure OrElse ex.Status = WebExceptionStatus.TrustFailure
            Throw New ApplicationException(MYERRORS.SSLConnectionErr)
        Catch ex As Exception
            Throw New ApplicationException(MYERRORS.SOAPsendErr)
        End Try
    End Sub

    ''' <summary>
    ''' Fills ResultForUcto from eet:Odpoved: FIK, BKP, dat_prij, uuid_zpravy, dat_odmit, "kod text" of
    ''' the error, the PKP on two lines, then "kod_varov text" of each warning. Without eet:Odpoved it
    ''' stays Nothing.
    ''' </summary>
    Public Sub ParseSOAPresponseMsg()
        Try
            Dim answer As New XmlDocument
            answer.LoadXml(soapResponse)
            Dim ns As New XmlNamespaceManager(answer.NameTable)
            ns.AddNamespace("eet", eetNS)
            Dim odpoved As XmlNode = answer.SelectSingleNode("//eet:Odpoved", ns)
            If IsNothing(odpoved) Then Return

            Dim odpovedHlavicka As XmlElement = odpoved.SelectSingleNode("eet:Hlavicka", ns)
            Dim potvrzeni As XmlElement = odpoved.SelectSingleNode("eet:Potvrzeni", ns)
            Dim chyba As XmlElement = odpoved.SelectSingleNode("eet:Chyba", ns)
            Dim lines As New List(Of String) From {
                potvrzeni?.GetAttribute("fik"),
                UCase(odpovedHlavicka.GetAttribute("bkp")),
                odpovedHlavicka.GetAttribute("dat_prij"),
                odpovedHlavicka.GetAttribute("uuid_zpravy"),
                odpovedHlavicka.GetAttribute("dat_odmit"),
                If(IsNothing(chyba), "", chyba.GetAttribute("kod") & " " & chyba.InnerText),
                GetPKP2Lines}
            For Each varovani As XmlElement In odpoved.SelectNodes("eet:Varovani", ns)
                lines.Add(varovani.GetAttribute("kod_varov") & " " & varovani.InnerText)
            Next
            ResultForUcto = String.Join(Environment.NewLine, lines)
        Catch ex As Exception
            Throw New ApplicationException(MYERRORS.ResponseParseErr)
        End Try
    End Sub

    Public Sub New(ByVal _txtTrzba As String, ByVal _myCrypto As MYCRYPTO)
        Dim xmlTrzba As New XmlDocument

        eetCrypto = _myCrypto
        Try
            xmlTrzba.LoadXml(_txtTrzba)
            hlavicka = xmlTrzba.SelectSingleNode("/*[local-name()='Trzba']/*[local-name()='Hlavicka']")
            data = xmlTrzba.SelectSingleNode("/*[local-name()='Trzba']/*[local-name()='Data']")
        Catch ex As Exception
        End Try

        If IsNothing(data) Then Throw New ApplicationException(MYERRORS.XMLdataErr)
        For Each udaj In povinneUdaje
            If data.GetAttribute(udaj) = "" Then Throw New ApplicationException(MYERRORS.MinDataErr)
        Next
    End Sub

    ''' <summary>
    ''' SignedXml finds only Id/id/ID attributes by itself; the soap Body carries wsu:Id.
    ''' </summary>
    Private Class WsuSignedXml
        Inherits SignedXml

        Public Overrides Function GetIdElement(ByVal _document As XmlDocument, ByVal _idValue As String) As XmlElement
            Return If(MyBase.GetIdElement(_document, _idValue), _document.SelectSingleNode(String.Format("//*[@*[local-name()='Id' and namespace-uri()='{0}']='{1}']", wsuNS, _idValue)))
        End Function

        Public Sub New(ByVal _document As XmlDocument)
            MyBase.New(_document)
        End Sub
    End Class
End Class
