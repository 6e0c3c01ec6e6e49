// Replacement for the JADU.EETXP library, which cannot be had: a small working EET client with
// only the members that 001_EETXP/src/EETXPPgm.cs uses. Crypto computes the control codes PKP and
// BKP with the taxpayer's .p12 certificate; Trzba also builds the signed Trzba message, posts it
// to SetURL and reads the service's answer into FIK, EETinOff, oChyba, Chyba_Text and oVar.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;

namespace JADU
{
    public class OdpovedChybaType
    {
        public int kod;
    }

    public class OdpovedVarovaniType
    {
        public int kod_varov;
        public string[] Text;
    }

    public class EETXP
    {
        const string EetNs = "http://fs.mfcr.cz/eet/schema/v3";
        const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        const string WsseNs = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd";
        const string X509v3 = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3";

        public string DIC { get; set; }
        public string DICZast { get; set; }
        public string SetURL { get; set; }
        public string CertSb { get; set; }
        public string CertHeslo { get; set; }
        public int Rezim { get; set; }
        public bool Overeni { get; set; }
        public string IDProvoz { get; set; }
        public string IDPokl { get; set; }
        public string FIK { get; private set; }
        public string BKP { get; private set; }
        public string PKP { get; private set; }
        public string UUID { get; private set; }
        public string EETinOff { get; private set; } = "0001-01-01T00:00:00+00:00";
        public string Chyba_Text { get; private set; }
        public OdpovedChybaType oChyba { get; private set; }
        public OdpovedVarovaniType[] oVar { get; private set; }

        X509Certificate2 cert;

        // Signs the pipe-joined text with the certificate's key (PKP) and hashes the signature (BKP).
        // Returns "0", or the reason why the certificate cannot be used.
        public string Crypto(string text)
        {
            try
            {
                if (!File.Exists(CertSb)) return "Soubor s certifikátem " + CertSb + " neexistuje.";
                cert = new X509Certificate2(CertSb, CertHeslo);
                byte[] pkp = ((RSA)cert.PrivateKey).SignData(Encoding.UTF8.GetBytes(text), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
                string hex = BitConverter.ToString(SHA1.Create().ComputeHash(pkp)).Replace("-", "").ToLowerInvariant();
                PKP = Convert.ToBase64String(pkp);
                BKP = string.Join("-", Enumerable.Range(0, 5).Select(i => hex.Substring(i * 8, 8)));
                return "0";
            }
            catch (Exception ex)
            {
                return "Certifikát " + CertSb + " nelze použít: " + ex.Message;
            }
        }

        public string Trzba(string uuid, bool prvniZaslani, string poradCis, string datTrzby, string datOdesl, decimal celkTrzba,
            decimal zaklNepodlDph, decimal zaklDan1, decimal dan1, decimal zaklDan2, decimal dan2, decimal zaklDan3, decimal dan3,
            decimal pouzitZboz1, decimal pouzitZboz2, decimal pouzitZboz3, decimal cestSluz, decimal urcenoCerpZuct, decimal cerpZuct)
        {
            string celk = Castka(celkTrzba);
            string crypto = Crypto(string.Join("|", DIC, IDProvoz, IDPokl, poradCis, datTrzby, celk));
            if (crypto != "0") throw new Exception(crypto);
            UUID = uuid;

            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.LoadXml("<soap:Envelope xmlns:soap='" + SoapNs + "'><soap:Header><wsse:Security xmlns:wsse='" + WsseNs + "' xmlns:wsu='" + WsuSignedXml.WsuNs + "' soap:mustUnderstand='1'>"
                + "<wsse:BinarySecurityToken wsu:Id='cert' ValueType='" + X509v3 + "' EncodingType='http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary'>"
                + Convert.ToBase64String(cert.RawData) + "</wsse:BinarySecurityToken></wsse:Security></soap:Header>"
                + "<soap:Body xmlns:wsu='" + WsuSignedXml.WsuNs + "' wsu:Id='body'><Trzba xmlns='" + EetNs + "'><Hlavicka/><Data/><KontrolniKody>"
                + "<pkp digest='SHA256' cipher='RSA2048' encoding='base64'>" + PKP + "</pkp><bkp digest='SHA1' encoding='base16'>" + BKP + "</bkp>"
                + "</KontrolniKody></Trzba></soap:Body></soap:Envelope>");
            var hlavicka = (XmlElement)doc.GetElementsByTagName("Hlavicka", EetNs)[0];
            hlavicka.SetAttribute("uuid_zpravy", uuid);
            hlavicka.SetAttribute("dat_odesl", datOdesl);
            hlavicka.SetAttribute("prvni_zaslani", prvniZaslani ? "true" : "false");
            hlavicka.SetAttribute("overeni", Overeni ? "true" : "false");
            var data = (XmlElement)doc.GetElementsByTagName("Data", EetNs)[0];
            data.SetAttribute("dic_popl", DIC);
            if (!string.IsNullOrEmpty(DICZast)) data.SetAttribute("dic_poverujiciho", DICZast);
            data.SetAttribute("id_provoz", IDProvoz);
            data.SetAttribute("id_pokl", IDPokl);
            data.SetAttribute("porad_cis", poradCis);
            data.SetAttribute("dat_trzby", datTrzby);
            data.SetAttribute("celk_trzba", celk);
            var castky = new[] { "zakl_nepodl_dph", "zakl_dan1", "dan1", "zakl_dan2", "dan2", "zakl_dan3", "dan3", "cest_sluz", "pouzit_zboz1", "pouzit_zboz2", "pouzit_zboz3", "urceno_cerp_zuct", "cerp_zuct" };
            var hodnoty = new[] { zaklNepodlDph, zaklDan1, dan1, zaklDan2, dan2, zaklDan3, dan3, cestSluz, pouzitZboz1, pouzitZboz2, pouzitZboz3, urcenoCerpZuct, cerpZuct };
            for (int i = 0; i < castky.Length; i++)
            {
                if (hodnoty[i] != 0) data.SetAttribute(castky[i], Castka(hodnoty[i]));
            }
            data.SetAttribute("rezim", Rezim.ToString(CultureInfo.InvariantCulture));
            Sign(doc);

            string answer;
            try
            {
                using (var client = new WebClient { Encoding = Encoding.UTF8 })
                {
                    client.Headers[HttpRequestHeader.ContentType] = "text/xml; charset=utf-8";
                    client.Headers["SOAPAction"] = "http://fs.mfcr.cz/eet/OdeslaniTrzby";
                    answer = client.UploadString(SetURL, doc.OuterXml);
                }
            }
            catch (Exception ex)
            {
                Chyba_Text = ex.Message;
                return BKP;
            }
            ReadAnswer(answer);
            return BKP;
        }

        static string Castka(decimal castka)
        {
            return castka.ToString("F2", CultureInfo.InvariantCulture);
        }

        // WS-Security: an exclusive-c14n RSA-SHA256 signature of the soap Body, whose KeyInfo points at
        // the BinarySecurityToken.
        void Sign(XmlDocument doc)
        {
            var signer = new WsuSignedXml(doc) { SigningKey = cert.PrivateKey };
            signer.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl;
            signer.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256";
            var reference = new Reference("#body") { DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256" };
            reference.AddTransform(new XmlDsigExcC14NTransform());
            signer.AddReference(reference);
            var tokenReference = doc.CreateElement("wsse", "SecurityTokenReference", WsseNs);
            var link = (XmlElement)tokenReference.AppendChild(doc.CreateElement("wsse", "Reference", WsseNs));
            link.SetAttribute("URI", "#cert");
            link.SetAttribute("ValueType", X509v3);
            signer.KeyInfo.AddClause(new KeyInfoNode(tokenReference));
            signer.ComputeSignature();
            doc.GetElementsByTagName("Security", WsseNs)[0].AppendChild(doc.ImportNode(signer.GetXml(), true));
        }

        void ReadAnswer(string answer)
        {
            var doc = new XmlDocument();
            doc.LoadXml(answer);
            var ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("eet", EetNs);
            var hlavicka = (XmlElement)doc.SelectSingleNode("//eet:Odpoved/eet:Hlavicka", ns);
            var potvrzeni = (XmlElement)doc.SelectSingleNode("//eet:Odpoved/eet:Potvrzeni", ns);
            var chyba = (XmlElement)doc.SelectSingleNode("//eet:Odpoved/eet:Chyba", ns);
            if (hlavicka == null) throw new Exception("Odpověď neobsahuje element eet:Odpoved");
            if (potvrzeni != null)
            {
                FIK = potvrzeni.GetAttribute("fik");
                EETinOff = hlavicka.GetAttribute("dat_prij");
            }
            if (chyba != null)
            {
                oChyba = new OdpovedChybaType { kod = int.Parse(chyba.GetAttribute("kod")) };
                Chyba_Text = chyba.InnerText;
            }
            oVar = doc.SelectNodes("//eet:Odpoved/eet:Varovani", ns).Cast<XmlElement>()
                .Select(v => new OdpovedVarovaniType { kod_varov = int.Parse(v.GetAttribute("kod_varov")), Text = new[] { v.InnerText } })
                .ToArray();
        }
    }
}
