using System.Collections;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;

namespace ImzaDogrulamaKutuphanesi
{
    /// <summary>
    /// X509Name.GetValues(oid) eski BouncyCastle sürümlerinde ArrayList döndürüyordu; yeni sürümlerde
    /// aynı değerler GetValueList ile alınır.
    /// </summary>
    internal static class X509NameUzantilari
    {
        internal static ArrayList GetValues(this X509Name isim, DerObjectIdentifier oid)
        {
            return new ArrayList(isim.GetValueList(oid));
        }
    }
}
