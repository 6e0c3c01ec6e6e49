// Part of the stand-ins in stubs/: SignedXml that also finds an element by its wsu:Id, as the
// WS-Security header of an EET message refers to the soap Body. Shared by the JADU.EETXP
// replacement (signs) and the stand-in EET server (checks).
using System.Security.Cryptography.Xml;
using System.Xml;

namespace JADU
{
    public class WsuSignedXml : SignedXml
    {
        public const string WsuNs = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd";

        public WsuSignedXml(XmlDocument document) : base(document) { }

        public override XmlElement GetIdElement(XmlDocument document, string idValue)
        {
            return base.GetIdElement(document, idValue)
                ?? (XmlElement)document.SelectSingleNode("//*[@*[local-name()='Id' and namespace-uri()='" + WsuNs + "']='" + idValue + "']");
        }
    }
}
