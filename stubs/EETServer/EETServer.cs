// Stand-in for the EET service, which cannot be reached from here. It listens on the address and
// port given as arguments (dotnet EETServer.dll 127.0.0.1 8088) and answers each posted Trzba as
// the EET interface v3 does: Chyba 3 for a request that is not a Trzba with the required Data,
// 4 for a bad WS-Security signature, 5 for a BKP that is not the SHA-1 of the PKP, 0 for a right
// message in verification mode, else a Potvrzeni with a new FIK; Varovani 1 when dic_popl is not
// the DIC in the certificate's CN.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using JADU;

class EETServer
{
    const string EetNs = "http://fs.mfcr.cz/eet/schema/v3";
    const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
    static readonly string[] Required = { "dic_popl", "id_provoz", "id_pokl", "porad_cis", "dat_trzby", "celk_trzba", "rezim" };

    static void Main(string[] args)
    {
        var listener = new HttpListener();
        listener.Prefixes.Add("http://" + args[0] + ":" + args[1] + "/");
        listener.Start();
        Console.WriteLine("EET stand-in listening on " + listener.Prefixes.First());
        while (true)
        {
            var context = listener.GetContext();
            string request = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd();
            byte[] answer = Encoding.UTF8.GetBytes(Answer(request));
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.OutputStream.Write(answer, 0, answer.Length);
            context.Response.Close();
        }
    }

    static string Answer(string request)
    {
        string uuid = null, bkp = null, dic = null, overeni = null, pkp = null;
        var doc = new XmlDocument { PreserveWhitespace = true };
        var ns = new XmlNamespaceManager(doc.NameTable);
        ns.AddNamespace("eet", EetNs);
        ns.AddNamespace("wsse", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd");
        ns.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl);
        try
        {
            doc.LoadXml(request);
            var hlavicka = (XmlElement)doc.SelectSingleNode("//eet:Trzba/eet:Hlavicka", ns);
            var data = (XmlElement)doc.SelectSingleNode("//eet:Trzba/eet:Data", ns);
            uuid = hlavicka.GetAttribute("uuid_zpravy");
            overeni = hlavicka.GetAttribute("overeni");
            dic = data.GetAttribute("dic_popl");
            pkp = doc.SelectSingleNode("//eet:Trzba/eet:KontrolniKody/eet:pkp", ns).InnerText;
            bkp = doc.SelectSingleNode("//eet:Trzba/eet:KontrolniKody/eet:bkp", ns).InnerText;
            if (uuid == "" || Required.Any(name => data.GetAttribute(name) == "")) throw new FormatException();
        }
        catch (Exception)
        {
            return Odpoved(uuid, bkp, 3, "XML zprava nevyhovela kontrole XML schematu", null);
        }

        X509Certificate2 cert;
        try
        {
            cert = X509CertificateLoader.LoadCertificate(Convert.FromBase64String(doc.SelectSingleNode("//wsse:BinarySecurityToken", ns).InnerText));
            var signed = new WsuSignedXml(doc);
            signed.LoadXml((XmlElement)doc.SelectSingleNode("//wsse:Security/ds:Signature", ns));
            var body = (XmlElement)doc.SelectSingleNode("/*/*[local-name()='Body' and namespace-uri()='" + SoapNs + "']");
            bool coversBody = signed.SignedInfo.References.Cast<Reference>().Any(r => r.Uri == "#" + body.GetAttribute("Id", WsuSignedXml.WsuNs));
            if (!coversBody || !signed.CheckSignature(cert, true)) throw new CryptographicException();
        }
        catch (Exception)
        {
            return Odpoved(uuid, bkp, 4, "Neplatny podpis SOAP zpravy", null);
        }

        string hex = Convert.ToHexString(SHA1.HashData(Convert.FromBase64String(pkp)));
        if (!string.Equals(bkp.Replace("-", ""), hex, StringComparison.OrdinalIgnoreCase))
            return Odpoved(uuid, bkp, 5, "Neplatny kontrolni bezpecnostni kod poplatnika (BKP)", null);

        var varovani = dic == cert.GetNameInfo(X509NameType.SimpleName, false)
            ? null
            : new XElement(XName.Get("Varovani", EetNs), new XAttribute("kod_varov", 1), "DIC poplatnika v datove zprave se neshoduje s DIC v certifikatu");
        if (overeni == "true") return Odpoved(uuid, bkp, 0, "Datovou zpravu evidovat v overovacim modu", varovani);
        return Odpoved(uuid, bkp, null, null, varovani);
    }

    // The answer's Hlavicka echoes uuid_zpravy and bkp; a Potvrzeni gets a FIK made for it.
    static string Odpoved(string uuid, string bkp, int? kod, string text, XElement varovani)
    {
        XNamespace eet = EetNs, soap = SoapNs;
        string now = DateTimeOffset.Now.ToString("yyyy-MM-ddTHH:mm:sszzz");
        var hlavicka = new XElement(eet + "Hlavicka",
            string.IsNullOrEmpty(uuid) ? null : new XAttribute("uuid_zpravy", uuid),
            string.IsNullOrEmpty(bkp) ? null : new XAttribute("bkp", bkp),
            new XAttribute(kod == null ? "dat_prij" : "dat_odmit", now));
        var vysledek = kod == null
            ? new XElement(eet + "Potvrzeni", new XAttribute("fik", Guid.NewGuid() + "-" + RandomNumberGenerator.GetInt32(256).ToString("x2")), new XAttribute("test", "true"))
            : new XElement(eet + "Chyba", new XAttribute("kod", kod), new XAttribute("test", "true"), text);
        return new XElement(soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soapenv", SoapNs),
            new XElement(soap + "Body", new XElement(eet + "Odpoved", new XAttribute(XNamespace.Xmlns + "eet", EetNs), hlavicka, vysledek, varovani))).ToString(SaveOptions.DisableFormatting);
    }
}
