// Stand-in for the TÜBİTAK ESYA API: the e-signature program imports these two namespaces but calls nothing
// from them; each holds one internal marker so that the namespace exists.
namespace tr.gov.tubitak.uekae.esya.api.xmlsignature
{
    internal static class NamespaceMarker { }
}

namespace tr.gov.tubitak.uekae.esya.api.signature
{
    internal static class NamespaceMarker { }
}
