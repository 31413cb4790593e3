/*
 * Checks three parts of a signer's X.509 certificate and returns an ArsivlemeNesnesi result code
 * for each. The first check is whether the QCStatements extension lists both required statement
 * OIDs. The second is whether a user-notice policy qualifier's explicit text contains the
 * BTK_IBARESI string. The third is whether the key usage sets non-repudiation. The three methods
 * keep no state and do not depend on each other, so they can be called in any order on the same
 * certificate.
 */
using System;
using System.Collections;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1.X509.Qualified;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Extension;
using ImzaDogrulamaKutuphanesi;

namespace KontrolIslemleri
{
    /// <summary>
    /// İmza sahibi sertifikasının içerik kontrolleri: nitelikli sertifika beyanları (QCStatements),
    /// sertifika ilkeleri ve anahtar kullanımı. Kodlar ArsivlemeNesnesi'ndeki NITELIKLI*, ILKELER* ve
    /// ANAHTAR_KULLANIMI* sabitleridir.
    /// </summary>
    public class SertifikaIcerikKontrolleri
    {
        private const String ETSI_NITELIKLI_OID = "0.4.0.1862.1.1";
        private const String BTK_NITELIKLI_OID = "2.16.792.1.61.0.1.5070.1.1";
        private const String BTK_IBARESI = "5070";

        public int niteliklilikKontroluYap(X509Certificate sertifika)
        {
            // GetExtensionValue gives the extension value wrapped in a DER octet string, or null
            // when the extension is absent. FromExtensionValue unwraps it before it is read as a
            // sequence of statements.
            Asn1OctetString uzanti = sertifika.GetExtensionValue(X509Extensions.QCStatements);
            if (uzanti == null)
                return ArsivlemeNesnesi.NITELIKLI_DEGIL_QC_UZANTI_EKSIK;
            Asn1Sequence beyanlar = Asn1Sequence.GetInstance(X509ExtensionUtilities.FromExtensionValue(uzanti));
            if (beyanlar.Count == 0)
                return ArsivlemeNesnesi.NITELIKLI_DEGIL_QC_ACIKLAMA_EKSIK;
            // Both flags must end up true. The order of the statements does not matter, a repeated
            // OID only sets its flag again, and statements with any other OID are skipped.
            bool etsi = false, btk = false;
            foreach (Asn1Encodable beyan in beyanlar)
            {
                String oid = QCStatement.GetInstance(beyan).StatementId.Id;
                if (oid.Equals(ETSI_NITELIKLI_OID)) etsi = true;
                else if (oid.Equals(BTK_NITELIKLI_OID)) btk = true;
            }
            // ETSI is tested first, so a certificate missing both OIDs reports the ETSI code, not
            // the BTK one.
            if (!etsi)
                return ArsivlemeNesnesi.NITELIKLI_DEGIL_ETSI_OID_EKSIK;
            if (!btk)
                return ArsivlemeNesnesi.NITELIKLI_DEGIL_BTK_OID_EKSIK;
            return ArsivlemeNesnesi.NITELIKLI;
        }

        public int ilkeKontroluYap(X509Certificate sertifika)
        {
            Asn1OctetString uzanti = sertifika.GetExtensionValue(X509Extensions.CertificatePolicies);
            if (uzanti == null)
                return ArsivlemeNesnesi.ILKELER_UZANTISI_EKSIK;
            Asn1Sequence ilkeler = Asn1Sequence.GetInstance(X509ExtensionUtilities.FromExtensionValue(uzanti));
            // Returns ILKELER_UYGUN at the first user notice whose explicit text contains the
            // string. Policies without qualifiers, and qualifiers of other kinds, are skipped. An
            // empty policy sequence falls through to ILKELER_BTK_IBARESI_EKSIK.
            foreach (Asn1Encodable ilke in ilkeler)
            {
                PolicyInformation pi = PolicyInformation.GetInstance(ilke);
                if (pi.PolicyQualifiers == null)
                    continue;
                foreach (Asn1Encodable n in pi.PolicyQualifiers)
                {
                    PolicyQualifierInfo pq = PolicyQualifierInfo.GetInstance(n);
                    if (!pq.PolicyQualifierId.Equals(PolicyQualifierID.IdQtUnotice))
                        continue;
                    UserNotice bildirim = UserNotice.GetInstance(pq.Qualifier);
                    // A notice that has only a notice reference and no explicit text never
                    // matches, even if the referenced text would contain the string.
                    if (bildirim.ExplicitText != null && bildirim.ExplicitText.GetString().Contains(BTK_IBARESI))
                        return ArsivlemeNesnesi.ILKELER_UYGUN;
                }
            }
            return ArsivlemeNesnesi.ILKELER_BTK_IBARESI_EKSIK;
        }

        public int anahtarKullanimiKontroluYap(X509Certificate sertifika)
        {
            bool[] kullanim = sertifika.GetKeyUsage();
            // GetKeyUsage gives null when the certificate has no key usage extension, which is
            // reported separately from a key usage that lacks bit 1.
            if (kullanim == null)
                return ArsivlemeNesnesi.ANAHTAR_KULLANIMI_UZANTISI_EKSIK;
            // KeyUsage bit 1: nonRepudiation (contentCommitment)
            return kullanim[1] ? ArsivlemeNesnesi.ANAHTAR_KULLANIMI_INKAR_EDILEMEZLIK_TAMAM : ArsivlemeNesnesi.ANAHTAR_KULLANIMI_INKAR_EDILEMEZLIK_EKSIK;
        }
    }
}
