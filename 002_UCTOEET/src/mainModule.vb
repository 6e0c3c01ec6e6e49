' Runs as a command-line step that reads one parameter file, loads a signing certificate, and then
' either computes the sale's security codes locally or sends a signed SOAP message and writes the
' answer to an output file. Main calls GetParams to fill the shared module fields: output path,
' certificate path and password, mode flags and the sale text. MYCRYPTO then finds the certificate
' in a file or in the Personal stores, and EET uses both to build, send and parse the message.
' Every failure is raised as an ApplicationException carrying a MYERRORS value as its message, and
' Main maps that value to a Czech text written into the same output file.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Module MAINMODULE
    ''' <summary>
    ''' Values run from 0 upward in declaration order. Each value travels as an ApplicationException
    ''' message, and Main's When filters compare it back, so reordering members changes which text a
    ''' thrown code shows.
    ''' </summary>
    Public Enum MYERRORS
        ParametersErr = 0
        ParametersFileNotFound
        XMLdataErr
        CertificateTestOK
        CertificateNotFound
        CertificateNotSelected
        CertificateFileNotFound
        CertificateVerifyErr
        CertificateErr
        SSLConnectionErr
        BkpPkpErr
        SOAPsignErr
        SOAPsendErr
        ResponseParseErr
        MinDataErr
    End Enum

    ''' <summary>
    ''' fileOutput receives every result and error text; txtTrzba is the sale markup after its
    ''' dat_trzby value has been normalised.
    ''' </summary>
    Private fileOutput, txtTrzba As String
    ''' <summary>
    ''' Set only when the plain parameter file has no sale text; the certificate finders then end
    ''' with CertificateTestOK instead of returning a certificate.
    ''' </summary>
    Public jenTestCertifikátu As Boolean = False
    Private offLine As Boolean

    ''' <summary>
    ''' An empty fileCertEET makes Main search the certificate stores instead of loading a file.
    ''' </summary>
    Public fileCertEET, passwordEET As String
    Public isPlayGround, fromFM As Boolean, myEET As EET, myCrypto As MYCRYPTO

    ''' <summary>
    ''' _cmdLine arrives upper-cased from Main, so the ".FMK" test is effectively case-insensitive.
    ''' </summary>
    Private Sub GetParams(ByRef _cmdLine As String)
        Try
            Dim _parSR As New StreamReader(_cmdLine), pattern As String, match As Match, datTrzby As DateTime, repackDatTrzby As String, rgx As Regex

            ' A path containing .FMK after its first character holds one text of vertical-tab
            ' separated fields: output path, certificate path, password, mode, then the sale.
            If _cmdLine.IndexOf(".FMK") > 0 Then
                Const szDelim As String = vbVerticalTab
                Dim szParams As String() = _parSR.ReadToEnd.Split(szDelim)
                _parSR.Close()
                fileOutput = szParams(0)
                fileCertEET = szParams(1)
                passwordEET = szParams(2)
                isPlayGround = (szParams(3).IndexOf("PG") <> -1)
                ' The first four fields are blanked and everything is joined again. For "out",
                ' "cert", "pw", "PG", "<Trzba…>" this gives four leading spaces before the sale,
                ' which Trim removes; any further tab-separated pieces are rejoined with single
                ' spaces.
                szParams.SetValue("", 0)
                szParams.SetValue("", 1)
                szParams.SetValue("", 2)
                szParams.SetValue("", 3)
                txtTrzba = Trim(Join(szParams, " "))
                fromFM = True
            Else
                Dim fileForCheck As String = My.Computer.FileSystem.GetParentPath(My.Application.Info.DirectoryPath) + "\modul01.pro"
                ' End stops the whole process at once, with no output written, when modul01.pro is
                ' absent from the parent of the program folder.
                If Not My.Computer.FileSystem.FileExists(fileForCheck) Then End

                fileOutput = _parSR.ReadLine
                fileCertEET = _parSR.ReadLine
                passwordEET = _parSR.ReadLine
                ' isPlayGround becomes True when the fourth line contains PG in any letter case.
                isPlayGround = UCase(_parSR.ReadLine).IndexOf("PG") <> -1
                ' Everything after the fourth line is the sale, with line breaks turned into
                ' spaces so it forms one text.
                txtTrzba = _parSR.ReadToEnd.Replace(vbCrLf, " ")
                _parSR.Close()
                ' With no sale text, the sub returns before the date and ON_LINE handling, so
                ' offLine keeps its default of False.
                If Trim(txtTrzba) = "" Then
                    jenTestCertifikátu = True
                    Return
                End If
            End If

            ' Captures the quoted dat_trzby value. With no match the captured text is empty,
            ' DateTime.Parse throws, and the result is ParametersErr.
            pattern = "dat_trzby=\""([^\""]*)\"""
            match = Regex.Match(txtTrzba, pattern, RegexOptions.IgnoreCase)
            datTrzby = DateTime.Parse(match.Groups(1).Value)
            ' The value is parsed in the current culture and rewritten as yyyy-MM-ddTHH:mm:ss
            ' followed by the local UTC offset, for example +01:00.
            repackDatTrzby = datTrzby.ToString("yyyy-MM-ddTHH:mm:sszzz")
            rgx = New Regex(pattern, RegexOptions.IgnoreCase)
            txtTrzba = rgx.Replace(txtTrzba, "dat_trzby=""" + repackDatTrzby + """")

            ' offLine is True exactly when the sale contains ON_LINE="FALSE" in any case. Then the
            ' codes are only computed locally and nothing is sent.
            offLine = txtTrzba.ToUpper.Contains("ON_LINE=""FALSE""")

        Catch ex As FileNotFoundException
            ' The StreamReader opened on a missing parameter file lands here.
            Throw New ApplicationException(MYERRORS.ParametersFileNotFound)
        Catch ex As Exception
            Throw New ApplicationException(MYERRORS.ParametersErr)
        End Try
    End Sub

    Private Sub WriteResult(ByVal _result As String)
        Try
            If fromFM Then
                ' When the parameters came from a .FMK file, each line break becomes "|". The
                ' error layout "{0}{0}{0}{0}{0}{1}{0}{0}" is then written as "|||||text||".
                My.Computer.FileSystem.WriteAllText(fileOutput, _result.Replace(Environment.NewLine, "|"), False, System.Text.Encoding.GetEncoding("windows-1250"))
            Else
                My.Computer.FileSystem.WriteAllText(fileOutput, _result, False, System.Text.Encoding.GetEncoding("windows-1250"))
            End If
        Catch ex As Exception
            ' A write failure is only shown in a message box and is not rethrown.
            MsgBox(String.Format("Nelze zapsat výsledek na disk:{0}Chyba: {1}", Environment.NewLine, ex.Message), MsgBoxStyle.Critical, "Hlášení programu UCTOEET.EXE...")
        End Try
    End Sub

    Sub Main()
        Dim eMSG As String = Nothing

        Try
            With My.Application.CommandLineArgs
                ' Any count of arguments other than one ends the program without writing anything.
                If .Count <> 1 Then
                    EndPgm()
                    Exit Sub
                End If

                Dim _cmdLine As String = .Item(0).ToUpper

                ' This must run first, because the certificate lookup reads fileCertEET,
                ' passwordEET and jenTestCertifikátu, which it sets.
                GetParams(_cmdLine)

                myCrypto = New MYCRYPTO()

                If fileCertEET <> "" Then
                    myCrypto.FindExplEETCert()
                Else
                    myCrypto.FindImplEETCert()
                End If

                ' EET gets the normalised sale text and the crypto object, whose certificate is
                ' already set at this point.
                myEET = New EET(txtTrzba, myCrypto)
                With myEET
                    If offLine Then
                        .Compute_PKP_BKP()
                        WriteResult(String.Format("{0}{1}{0}{0}{0}{0}{0}{2}", Environment.NewLine, .GetClearBKP, .GetPKP2Lines))
                    Else
                        ' Order matters: the message is signed before it is sent, and the response
                        ' is parsed only after it has been received.
                        .CreateSignedSOAPmessage()
                        .SendReceiveSOAPmsg()
                        .ParseSOAPresponseMsg()
                        If Not IsNothing(.ResultForUcto) Then
                            WriteResult(.ResultForUcto)
                        Else
                            WriteResult(String.Format("{0}{0}{0}{0}{0}{1}{0}{0}", Environment.NewLine, "Odpověď neobsahuje element eet:Odpoved"))
                        End If
                    End If
                End With
            End With
        Catch ex As Exception When ex.Message = MYERRORS.ParametersFileNotFound
            eMSG = "Soubor s daty z ucta neexistuje."
        Catch ex As Exception When ex.Message = MYERRORS.ParametersErr
            eMSG = "Chyba pri cteni parametru."
        Catch ex As Exception When ex.Message = MYERRORS.XMLdataErr
            eMSG = "Chyba v elementu Trzba/Data."
        Catch ex As Exception When ex.Message = MYERRORS.MinDataErr
            eMSG = "Data neobsahuji vsechny povinne udaje."
        Catch ex As Exception When ex.Message = MYERRORS.CertificateTestOK
            ' In certificate-test mode success also arrives as an exception, so no sale is
            ' signed or sent.
            eMSG = "Certifikat pro EET je nainstalovan."
        Catch ex As Exception When ex.Message = MYERRORS.CertificateNotFound
            eMSG = "Certifikat pro EET neni nainstalovan."
        Catch ex As Exception When ex.Message = MYERRORS.CertificateNotSelected
            eMSG = "Vyber certifikatu byl ukoncen klavesou Storno."
        Catch ex As Exception When ex.Message = MYERRORS.CertificateErr
            eMSG = "Chyba pri hledani EET certifikatu."
        Catch ex As Exception When ex.Message = MYERRORS.CertificateFileNotFound
            eMSG = "Soubor s certifikatem na zadanem miste neexistuje."
        Catch ex As Exception When ex.Message = MYERRORS.CertificateVerifyErr
            eMSG = "Zadany certifikat nelze pro EET pouzit."
        Catch ex As Exception When ex.Message = MYERRORS.SSLConnectionErr
            eMSG = "Problem s SSL pripojenim. Podani nelze odeslat."
        Catch ex As Exception When ex.Message = MYERRORS.BkpPkpErr
            eMSG = "Chyba pri vypoctu BKP/PKP kodu."
        Catch ex As Exception When ex.Message = MYERRORS.SOAPsignErr
            eMSG = "SOAP zpravu se nepodarilo podepsat."
        Catch ex As Exception When ex.Message = MYERRORS.SOAPsendErr
            eMSG = "Selhalo odeslani nebo prijem zpravy."
        Catch ex As Exception When ex.Message = MYERRORS.ResponseParseErr
            eMSG = "Chyba pri zpracovani odpovedi."
        Finally
            ' Only recognised codes set eMSG. Any other exception writes nothing and leaves Main
            ' after this Finally block.
            If Not IsNothing(eMSG) Then WriteResult(String.Format("{0}{0}{0}{0}{0}{1}{0}{0}", Environment.NewLine, "UCTOEET: " & eMSG))
            EndPgm()
        End Try
    End Sub

    ''' <summary>
    ''' Drops the shared EET and crypto references; it runs on every exit path of Main.
    ''' </summary>
    Public Sub EndPgm()
        myEET = Nothing
        myCrypto = Nothing
    End Sub
End Module

''' <summary>
''' Holds the one certificate used for signing. One of the two Find methods must set it before
''' GetRSAEnh or the signing property are read.
''' </summary>
Public Class MYCRYPTO
    Private Const issuerName As String = "EET"
    Private certForEET As X509Certificates.X509Certificate2

    Public ReadOnly Property GetEETCert As X509Certificates.X509Certificate2
        Get
            Return certForEET
        End Get
    End Property

    Public ReadOnly Property GetRSAEnh As System.Security.Cryptography.RSACryptoServiceProvider
        Get
            ' The key container is reopened with the provider type and name of a default
            ' RSACryptoServiceProvider, so SignHash accepts SHA-256. A key with no container to
            ' reopen (Mono gives none, from a .p12 file or its store) signs as it is, since an
            ' empty name would open a fresh random key. DirectCast throws if the private key is
            ' not an RSA CSP key.
            Dim rsaPrivKey = DirectCast(certForEET.PrivateKey, RSACryptoServiceProvider)
            If rsaPrivKey.CspKeyContainerInfo.KeyContainerName = "" Then Return rsaPrivKey
            Dim defaultRsa As RSACryptoServiceProvider = New RSACryptoServiceProvider

            Dim csp As CspKeyContainerInfo = defaultRsa.CspKeyContainerInfo
            Dim cp = New CspParameters(csp.ProviderType, csp.ProviderName, rsaPrivKey.CspKeyContainerInfo.KeyContainerName)
            Dim rsa = New RSACryptoServiceProvider(cp)

            rsa.KeySize = 2048
            Return rsa
        End Get
    End Property

    Default Public ReadOnly Property SignRSAWithSHA256(ByVal _data As Byte()) As Byte()
        Get
            ' Hashes the data with SHA-256 and signs that hash with PKCS#1 v1.5 RSA. Because this
            ' is the default property, callers can write myCrypto(bytes).
            Return GetRSAEnh.SignHash(GetSHA256(_data), CryptoConfig.MapNameToOID("SHA256"))
        End Get
    End Property

    ''' <summary>
    ''' A new provider is created on each call; the result is 20 bytes.
    ''' </summary>
    Public ReadOnly Property GetSHA1(ByVal _data As Byte()) As Byte()
        Get
            Dim sha1Provider As SHA1CryptoServiceProvider
            sha1Provider = New SHA1CryptoServiceProvider()
            Return sha1Provider.ComputeHash(_data)
        End Get
    End Property

    ''' <summary>
    ''' A new provider is created on each call; the result is 32 bytes.
    ''' </summary>
    Public ReadOnly Property GetSHA256(ByVal _data As Byte()) As Byte()
        Get
            Dim sha256Provider As SHA256CryptoServiceProvider
            sha256Provider = New SHA256CryptoServiceProvider()
            Return sha256Provider.ComputeHash(_data)
        End Get
    End Property

    Public Sub FindExplEETCert()
        ' eEET starts at 0, which is ParametersErr, but it only reaches the throw when no
        ' certificate was loaded, and each such path sets it first.
        Dim eEET As MYERRORS

        Try
            If My.Computer.FileSystem.FileExists(fileCertEET) Then
                certForEET = New X509Certificates.X509Certificate2(fileCertEET, passwordEET)
            Else
                eEET = MYERRORS.CertificateFileNotFound
            End If
        Catch ex As Exception
            ' A wrong password or an unreadable file ends up here.
            eEET = MYERRORS.CertificateVerifyErr
        End Try

        If IsNothing(certForEET) Then Throw New ApplicationException(eEET)
        ' In test mode a successfully loaded file is reported through the CertificateTestOK
        ' exception.
        If jenTestCertifikátu Then Throw New ApplicationException(MYERRORS.CertificateTestOK)
    End Sub

    Public Sub FindImplEETCert()
        Dim eEET As MYERRORS = MYERRORS.CertificateErr

        ' Every StoreLocation value is tried in turn, each time with its Personal ("My") store.
        Dim locations As X509Certificates.StoreLocation() = CType([Enum].GetValues(GetType(X509Certificates.StoreLocation)), X509Certificates.StoreLocation())
        For Each storeLocation As X509Certificates.StoreLocation In locations
            Dim store As New X509Certificates.X509Store(X509Certificates.StoreName.My, storeLocation)
            Try
                store.Open(X509Certificates.OpenFlags.[ReadOnly])
                ' Both Find calls pass validOnly True, so only certificates that pass validation
                ' remain, narrowed by issuer name and then by validity at the current time.
                Dim filtered1Collection As X509Certificates.X509Certificate2Collection = store.Certificates.Find(X509Certificates.X509FindType.FindByIssuerName, issuerName, True)
                Dim filtered2Collection As X509Certificates.X509Certificate2Collection = filtered1Collection.Find(X509Certificates.X509FindType.FindByTimeValid, Now, True)
                Select Case True
                    ' In test mode certForEET is never set, so finding any certificate still leads
                    ' to the throw at the end, now carrying CertificateTestOK.
                    Case jenTestCertifikátu
                        Select Case filtered2Collection.Count
                            Case 0
                                eEET = MYERRORS.CertificateNotFound
                            Case Else
                                eEET = MYERRORS.CertificateTestOK
                                Exit For
                        End Select
                    Case Else
                        Select Case filtered2Collection.Count
                            Case 0
                                eEET = MYERRORS.CertificateNotFound
                            Case 1
                                ' A single match is kept but the loop continues. A match in a
                                ' later location replaces it, while a later location with none
                                ' leaves it set.
                                certForEET = filtered2Collection(0)
                            Case Else
                                ' With several matches the user picks one in a dialog. Cancelling
                                ' records CertificateNotSelected and moves on to the next
                                ' location.
                                Dim certsSelected As X509Certificates.X509Certificate2Collection = X509Certificates.X509Certificate2UI.SelectFromCollection(filtered2Collection, "VÝBĚR CERTIFIKÁTU PRO EET", "Vyberte ze seznamu certifikát pro podání EET účtenky...", X509Certificates.X509SelectionFlag.SingleSelection)
                                If certsSelected.Count > 0 Then
                                    certForEET = certsSelected(0)
                                    Exit For
                                Else
                                    eEET = MYERRORS.CertificateNotSelected
                                End If
                        End Select
                End Select
            Catch e As Exception
            Finally
                ' Failures inside one location are ignored and that store is still closed, so the
                ' search goes on with the next location.
                store.Close()
            End Try
        Next

        ' The error thrown is the one recorded for the last location visited, or CertificateErr if
        ' every location failed before recording one.
        If IsNothing(certForEET) Then Throw New ApplicationException(eEET)
    End Sub

    Public Sub New()
        certForEET = Nothing
    End Sub
End Class

''' <summary>
''' Binds an RSA key with SHA-256 to PKCS#1 v1.5 signature creation and checking. Both factory
''' methods reject a Nothing key.
''' </summary>
Public NotInheritable Class RSAPKCS1SHA256SignatureDescription
    Inherits SignatureDescription

    Public Overrides Function CreateDeformatter(key As AsymmetricAlgorithm) As AsymmetricSignatureDeformatter
        If key Is Nothing Then
            Throw New ArgumentNullException("key")
        End If
        ' The deformatter verifies signatures over SHA-256 hashes with the given key.
        Dim Deformatter As RSAPKCS1SignatureDeformatter = New RSAPKCS1SignatureDeformatter(key)
        Deformatter.SetHashAlgorithm("SHA256")
        Return Deformatter
    End Function

    Public Overrides Function CreateFormatter(key As AsymmetricAlgorithm) As AsymmetricSignatureFormatter
        If key Is Nothing Then
            Throw New ArgumentNullException("key")
        End If
        ' The formatter creates signatures over SHA-256 hashes with the given key.
        Dim Formatter As RSAPKCS1SignatureFormatter = New RSAPKCS1SignatureFormatter(key)
        Formatter.SetHashAlgorithm("SHA256")
        Return Formatter
    End Function

    Public Sub New()
        ' The base class uses these type names to create the key, digest, formatter and
        ' deformatter objects by name.
        KeyAlgorithm = GetType(RSACryptoServiceProvider).FullName
        DigestAlgorithm = GetType(System.Security.Cryptography.SHA256Managed).FullName
        FormatterAlgorithm = GetType(RSAPKCS1SignatureFormatter).FullName
        DeformatterAlgorithm = GetType(RSAPKCS1SignatureDeformatter).FullName
    End Sub
End Class
