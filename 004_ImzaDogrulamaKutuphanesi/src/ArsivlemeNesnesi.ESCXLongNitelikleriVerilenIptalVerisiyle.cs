using System;
using System.Collections;

using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.Esf;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities.Collections;
using Org.BouncyCastle.Utilities.Encoders;
using Org.BouncyCastle.Utilities.IO;
using Org.BouncyCastle.X509;

using KontrolIslemleri;

namespace ImzaDogrulamaKutuphanesi
{
    public partial class ArsivlemeNesnesi
    {
        /// <summary>
        /// Fonksiyonel Amac: Verilen SignerInfo nesnesinin, CertificateRefs, RevocationRefs, CertificateValues ve RevocationValues
        ///                   alanlarýna verilen ESHS sertifika ve crl / ocsp bilgilerini
        ///                   ekleyip geri doner.
        /// 
        /// fonksiyon gerekli icerigi ekler
        /// </summary>
        /// <param name="sinfo">CertificateRefs, RevocationRefs, CertificateValues ve RevocationValues bilgilerinin eklenecegi SignerInfo nesnesi</param>
        /// <param name="signerCert">signerCert.Verify(cert.GetPublicKey())) seklinde imzalayan sertifikasindan bir onceki sertifikanin imzalayan sertifikamizi
        ///                          dogrulamasindan faydalanilarak chain olusturulabiliyor. Sertifika Chain Listesi arraylisti icindeki elemanlari
        ///                          bahsedilen sekilde sýrali listemize ekleyebilmek icin gerekli bir bilgi.
        /// </param>        
        /// <param name="eshsSertifikaByteDizileri">ESHS sertfikalarinin byte dizilerinin bulundugu arraylist</param>
        /// <param name="imzaSahibiSertifikaOCSPCevabi">imza atan sertifikanin ocsp cevabi. bu ve bir altindaki parametreden(imzaSahibiSertifikaCRLBytes) birisi null olacak.</param>
        /// <param name="imzaSahibiSertifikaCRLBytes">imza atan sertifikanin crl baglantisindan donen arraylist verisi</param>
        /// <param name="eshsCRLByteDizileri">ESHS sertifikalarinin crl baglantilarindan donen crl byte dizilerinin bulundugu arraylist
        ///                                   (imzaSahibiSertifikaCRLBytes haric. onu ayrýca gonderiyoruz parametreden)
        ///                                   null olmasi durumunda 0 eleman ile arraylist gonderilebilir
        /// </param> 
        private SignerInfo updateSignerInfoForESCXLong(SignerInfo sinfo, X509Certificate signerCert, ArrayList eshsSertifikaByteDizileri, byte[] imzaSahibiSertifikaOCSPCevabi, byte[] imzaSahibiSertifikaCRLBytes, ArrayList eshsCRLByteDizileri)
        {
            try
            {
                // ESHS sertifika certificate bytearray arraylistini x509 certificate arraylistine ceviriyoruz
                X509CertificateParser x509CertificateParser = new X509CertificateParser();
                ArrayList eshsSertifikaListesi = new ArrayList();

                // Every element must be a byte[]; any other type throws InvalidCastException,
                // which the catch below turns into a null result. An empty list reaches
                // sortIssuerChain with no certificates.
                IEnumerator etor = eshsSertifikaByteDizileri.GetEnumerator();
                X509Certificate x509EshsSertifika;
                while (etor.MoveNext())
                {
                    x509EshsSertifika = x509CertificateParser.ReadCertificate((Byte[])etor.Current);
                    eshsSertifikaListesi.Add(x509EshsSertifika);
                }

                // Sorted olmasý gereken Esxl long chain listesi gerekli. (imza sahibi sertifika haric) Bunu gerekli hale getirecek metodu cagiriyoruz.
                ArrayList sortedEshsSertifikaListesi = sortIssuerChain(signerCert, eshsSertifikaListesi);

                // A null from sortIssuerChain means the ESHS certificates could not be ordered
                // into a chain for signerCert. The error code is set and the caller gets null
                // instead of a partial SignerInfo.
                if (sortedEshsSertifikaListesi == null)
                {
                    escxLongHataKodu = ArsivlemeNesnesi.ESCXLONG_OLUSTURULMADI_ESHS_SERTIFIKA_LISTESI_GECERSIZ;
                    return null;
                }

                ArrayList tumSerfitikaListesi = new ArrayList(); // imza sahibi sertifika + tum esxl long sertifika listesi imza atan alt sertifikadan itibaren
                tumSerfitikaListesi.Add(signerCert);
                // Walk the sorted list backwards so the result runs from the certificate nearest
                // the signer upward, with signerCert at index 0. This relies on sortIssuerChain
                // returning the chain root first.
                for (int i = sortedEshsSertifikaListesi.Count - 1; i >= 0; i--)
                {
                    tumSerfitikaListesi.Add(sortedEshsSertifikaListesi[i]);
                }

                // ESHS sertifika listesini sorted hale getirelim. Chain ROOT dan itibaren devam eden liste.
                ArrayList sortedEshsSertifikaRootItibariyle = new ArrayList();
                // Same reversal without signerCert, giving the issuer chain root first. The CRL
                // sort, CertificateRefs and CertificateValues all follow this order.
                for (int i = sortedEshsSertifikaListesi.Count - 1; i >= 0; i--)
                {
                    sortedEshsSertifikaRootItibariyle.Add(sortedEshsSertifikaListesi[i]);
                }

                // CompleteRevocationRefs alaninda ESHS crl refleri imzalayan sertifika crl refi ve imzalayan sertifika OCSP refi var.
                // Sýrasýyla bunlarý olusturuyoruz.
                // CRLOCSPREF[] nesnesi hazirlaniyor. imzalayan sertifika crl ve ocsp refi ve ardindan sertifika listesine gore crl refler
                CrlOcspRef[] arrCROCSP = new CrlOcspRef[1 + eshsCRLByteDizileri.Count];
                // Slot 0 of arrCROCSP always holds the signer's own reference, OCSP if a response
                // was given and CRL otherwise. The ESHS CRL references fill slots 1 to
                // eshsCRLByteDizileri.Count.
                CrlOcspRef imzaSahibiSertifikaCROCSP = null;

                // imzalayanin ocsp cevap degerinden imzaSahibiSertifikaCROCSP degerini olusturuyorum.
                if (imzaSahibiSertifikaOCSPCevabi != null)
                {
                    Asn1InputStream ocspCevapAsn1Nesnesi = new Asn1InputStream(imzaSahibiSertifikaOCSPCevabi);
                    // The bytes must decode to a BasicOCSPResponse SEQUENCE itself, not a full
                    // OCSPResponse wrapper, or GetInstance or the cast fails.
                    Asn1Sequence ocspCevapAsn1Sequence = (Asn1Sequence)ocspCevapAsn1Nesnesi.ReadObject();
                    BasicOcspResponse ocspCevap = BasicOcspResponse.GetInstance(ocspCevapAsn1Sequence);

                    // The identifier is the responder ID plus producedAt, so a verifier can match
                    // the reference to the response stored in RevocationValues.
                    OcspIdentifier responderId = new OcspIdentifier(ocspCevap.TbsResponseData.ResponderID, ocspCevap.TbsResponseData.ProducedAt.ToDateTime());

                    Sha1Digest sha1 = new Sha1Digest();
                    // The hash covers the exact input bytes as given. If the bytes are not
                    // canonical DER, this hash differs from one taken over the re-encoded response
                    // written to RevocationValues.
                    sha1.BlockUpdate(imzaSahibiSertifikaOCSPCevabi, 0, imzaSahibiSertifikaOCSPCevabi.Length);
                    // SHA-1 output is always 20 bytes, so this buffer size is fixed to the digest.
                    byte[] hash = new byte[20];
                    sha1.DoFinal(hash, 0);

                    OtherHash my_oHash = new OtherHash(hash);
                    OcspResponsesID ocspId = new OcspResponsesID(responderId, my_oHash);
                    OcspResponsesID[] ocspResponsesID = new OcspResponsesID[1];
                    ocspResponsesID[0] = ocspId;
                    OcspListID ocspListID = new OcspListID(ocspResponsesID);

                    imzaSahibiSertifikaCROCSP = new CrlOcspRef(null, ocspListID, null);
                }
                else  // imzalayanin byte dizisindeki CRL degerinden imzaSahibiSertifikaCROCSP degerini olusturuyorum.
                {
                    // This branch runs whenever the OCSP response is null, so
                    // imzaSahibiSertifikaCRLBytes must then be non-null. Otherwise it throws and
                    // the method returns null.
                    Asn1InputStream rootCRLInputStream = new Asn1InputStream(imzaSahibiSertifikaCRLBytes);
                    Asn1Sequence rootCRLSeq = (Asn1Sequence)rootCRLInputStream.ReadObject();
                    CertificateList rootCRL = CertificateList.GetInstance(rootCRLSeq);

                    CrlIdentifier crlIdmc = new CrlIdentifier(rootCRL.Issuer, rootCRL.ThisUpdate.ToDateTime());

                    Sha1Digest sha1 = new Sha1Digest();
                    sha1.BlockUpdate(imzaSahibiSertifikaCRLBytes, 0, imzaSahibiSertifikaCRLBytes.Length);
                    byte[] hash1 = new byte[20];
                    sha1.DoFinal(hash1, 0);
                    OtherHash oHash1 = new OtherHash(hash1);

                    CrlValidatedID crLid = new CrlValidatedID(oHash1, crlIdmc);

                    CrlValidatedID[] crlValidatedId = new CrlValidatedID[1];
                    crlValidatedId[0] = crLid;

                    CrlListID crlListID = new CrlListID(crlValidatedId);
                    imzaSahibiSertifikaCROCSP = new CrlOcspRef(crlListID, null, null);
                }

                arrCROCSP[0] = imzaSahibiSertifikaCROCSP;

                // imzalayaný ve esxl long chain listesindeki sertifikalar için CrlOcspRef olusturuluyor.
                // CrlOcspRef[] nesnesine ESHS sertifikalar için crl dizilerinin eklenmesi
                ArrayList crlCertList = new ArrayList();
                // Parse every ESHS CRL first; they are ordered below against the root-first chain,
                // not in the order received.
                IEnumerator etorCrlByteDizileri = eshsCRLByteDizileri.GetEnumerator();
                while (etorCrlByteDizileri.MoveNext())
                {
                    Byte[] crlByte = (Byte[])etorCrlByteDizileri.Current;

                    Asn1InputStream inStr = new Asn1InputStream(crlByte);
                    Asn1Sequence seq = (Asn1Sequence)inStr.ReadObject();
                    CertificateList crl = CertificateList.GetInstance(seq);

                    crlCertList.Add(crl);
                }

                // sorted olmasý gereken crllist olusturuluyor. ESHS CRL lerini ROOT tan itibaren sýraya koyarak
                ArrayList crlSorted = sortCRLChain(crlCertList, sortedEshsSertifikaRootItibariyle);

                IEnumerator etorCRL = crlSorted.GetEnumerator();
                // Starts at 1 because slot 0 already holds the signer reference. If sortCRLChain
                // returned more entries than eshsCRLByteDizileri has, this index would run past
                // the array. If it returned fewer, trailing slots stay null.
                int crlArraySirasi = 1;
                while (etorCRL.MoveNext())
                {
                    CertificateList crl = (CertificateList)etorCRL.Current;

                    CrlIdentifier crlIdmc = new CrlIdentifier(crl.Issuer, crl.ThisUpdate.ToDateTime());

                    Sha1Digest sha1 = new Sha1Digest();
                    // Unlike the signer CRL, these hashes are taken over the re-encoded CRL,
                    // matching the bytes that go into RevocationValues.
                    byte[] enc = crl.GetEncoded();
                    sha1.BlockUpdate(enc, 0, enc.Length);
                    byte[] hash = new byte[20];
                    sha1.DoFinal(hash, 0);
                    OtherHash oHash = new OtherHash(hash);

                    CrlValidatedID crLid = new CrlValidatedID(oHash, crlIdmc);

                    CrlValidatedID[] crlValidatedId = new CrlValidatedID[1];
                    crlValidatedId[0] = crLid;

                    CrlListID crlListID = new CrlListID(crlValidatedId);
                    CrlOcspRef crloc = new CrlOcspRef(crlListID, null, null);

                    arrCROCSP[crlArraySirasi] = crloc;
                    crlArraySirasi++;
                }

                // CompleteRevocationRefs attributeu olusturuluyor.
                CompleteRevocationRefs completeRevocationRefs = new CompleteRevocationRefs(arrCROCSP);

                // RevocationValues attribute icin DerSequence lar olusturuluyor. (gerekli tum revocation listelerini byte halinde sequence icinde taþýyacak.)
                DerSequence revValsSeq = null;
                // RevocationValues uses tag [0] for the CRL sequence and tag [1] for the OCSP
                // responses. On the OCSP path the signer has no CRL, so only the ESHS CRLs go
                // under [0].
                if (imzaSahibiSertifikaOCSPCevabi != null) // imza sahibi sertifikasinin ocsp cevabindan revocation degeri olusturuyorum
                {
                    // Copying into a typed array is required because DerSequence takes
                    // Asn1Encodable[], and an ArrayList cannot be passed directly.
                    CertificateList[] arrCrlOut = new CertificateList[crlSorted.Count];
                    for (int i = 0; i < crlSorted.Count; i++)
                    {
                        arrCrlOut[i] = (CertificateList)crlSorted[i];
                    }

                    BasicOcspResponse[] arrBasicOcspResponse = new BasicOcspResponse[1];
                    Asn1InputStream ocspCevapAsn1InputStr = new Asn1InputStream(imzaSahibiSertifikaOCSPCevabi);
                    Asn1Sequence ocspCevapAsn1Seq = (Asn1Sequence)ocspCevapAsn1InputStr.ReadObject();
                    BasicOcspResponse ocspCevap = BasicOcspResponse.GetInstance(ocspCevapAsn1Seq);
                    arrBasicOcspResponse[0] = ocspCevap;

                    DerSequence derCrlOut = new DerSequence(arrCrlOut);
                    DerSequence derOcspCevaplari = new DerSequence(arrBasicOcspResponse);

                    DerTaggedObject derTaggedCrl = new DerTaggedObject(true, 0, derCrlOut);
                    DerTaggedObject derTaggedOcsp = new DerTaggedObject(true, 1, derOcspCevaplari);

                    Asn1Encodable[] revValsEnc = new Asn1Encodable[2];
                    revValsEnc[0] = derTaggedCrl;
                    revValsEnc[1] = derTaggedOcsp;
                    revValsSeq = new DerSequence(revValsEnc);

                }
                else // imzalayanin crl dizisinden revocation degeri olusturuyorum
                {
                    // One extra slot puts the signer CRL first, followed by the root-first ESHS
                    // CRLs. No [1] element is written, since there is no OCSP response.
                    CertificateList[] arrCrlOut = new CertificateList[crlSorted.Count + 1]; // imzalayan sertifika CRL + ESHS sertifikalar CRL

                    Asn1InputStream hs = new Asn1InputStream(imzaSahibiSertifikaCRLBytes);
                    Asn1Sequence imzaSahibiCrlSeq = (Asn1Sequence)hs.ReadObject();
                    CertificateList imzaSahibiCrl = CertificateList.GetInstance(imzaSahibiCrlSeq);
                    arrCrlOut[0] = imzaSahibiCrl;

                    for (int i = 0; i < crlSorted.Count; i++)
                    {
                        arrCrlOut[i + 1] = (CertificateList)crlSorted[i];
                    }

                    DerSequence seqOfCRL = new DerSequence(arrCrlOut);
                    DerTaggedObject crlObjTag = new DerTaggedObject(true, 0, seqOfCRL);
                    Asn1Encodable[] revValsEnc = new Asn1Encodable[1];
                    revValsEnc[0] = crlObjTag;
                    revValsSeq = new DerSequence(revValsEnc);
                }

                // CertificateRefs attrý icin OtherCertID ler olusturuluyor
                OtherCertID[] ocids = new OtherCertID[sortedEshsSertifikaRootItibariyle.Count];
                X509CertificateStructure[] x509CertStructureBytes = new X509CertificateStructure[sortedEshsSertifikaRootItibariyle.Count];

                // Bu döngü ile Certificate Refs alaný için ESHS sertifikalarýnýn hashlerini olusturuyoruz.
                // Bu hash olusturulurken sertifikanin normal byte degeri hashleniyor arasinda hic bir
                // sifreleme islemi gormuyor.
                for (int i = 0; i < sortedEshsSertifikaRootItibariyle.Count; i++)
                {
                    X509Certificate cert = (X509Certificate)sortedEshsSertifikaRootItibariyle[i];
                    Sha1Digest sha1 = new Sha1Digest();
                    byte[] enc = cert.GetEncoded();
                    sha1.BlockUpdate(enc, 0, enc.Length);
                    byte[] hash = new byte[20];
                    sha1.DoFinal(hash, 0);

                    OtherHash oHash = new OtherHash(hash);

                    // The reference pairs the certificate's own issuer name and serial number with
                    // a SHA-1 over its DER encoding.
                    GeneralName gn = new GeneralName(cert.IssuerDN);
                    GeneralNames gns = new GeneralNames(gn);
                    IssuerSerial certIDv2 = new IssuerSerial(gns, new DerInteger(cert.SerialNumber));

                    OtherCertID certid = new OtherCertID(oHash, certIDv2);
                    ocids[i] = certid;

                    X509CertificateStructure x509CertificateStructure = convertCertificateToStructure(cert);
                    x509CertStructureBytes[i] = x509CertificateStructure;

                }

                // CompleteCertificateRefs olusturuluyor. CertificateRefs attributeu bunu iceriyor.
                CompleteCertificateRefs completeCertificateRefs = new CompleteCertificateRefs(ocids);

                // CertificateValues olusturuluyor. CertificatesValues attributelarý bunu iceriyor.
                CertificateValues certificateValues = new CertificateValues(x509CertStructureBytes);


                // su ana kadar olusturlan nesneleri ASN.1 formatinda LRTV attributelarý olarak encapsule ediyoruz.
                DerObjectIdentifier id_aa_ets_certificateRefs = new DerObjectIdentifier(CERTIFICATE_REFS_ATTRIBUTE_OBJ_ID);
                Asn1Encodable[] id_aa_ets_certificateRefsEC = new Asn1Encodable[1];
                id_aa_ets_certificateRefsEC[0] = completeCertificateRefs;
                Asn1EncodableVector id_aa_ets_certificateRefsEV = new Asn1EncodableVector(id_aa_ets_certificateRefsEC);
                DerSet id_aa_ets_certificateRefsD = new DerSet(id_aa_ets_certificateRefsEV);
                Org.BouncyCastle.Asn1.Cms.Attribute atCerRefs = new Org.BouncyCastle.Asn1.Cms.Attribute(id_aa_ets_certificateRefs, id_aa_ets_certificateRefsD);

                DerObjectIdentifier id_aa_ets_revocationRefs = new DerObjectIdentifier(REVOCATION_REFS_ATTRIBUTE_OBJ_ID);
                Asn1Encodable[] id_aa_ets_revocationRefsEC = new Asn1Encodable[1];
                id_aa_ets_revocationRefsEC[0] = completeRevocationRefs;
                Asn1EncodableVector id_aa_ets_revocationRefsEV = new Asn1EncodableVector(id_aa_ets_revocationRefsEC);
                DerSet id_aa_ets_revocationRefsD = new DerSet(id_aa_ets_revocationRefsEV);

                Org.BouncyCastle.Asn1.Cms.Attribute atRevocRefs = new Org.BouncyCastle.Asn1.Cms.Attribute(id_aa_ets_revocationRefs, id_aa_ets_revocationRefsD);

                DerObjectIdentifier id_aa_ets_certValues = new DerObjectIdentifier(CERTIFICATE_VALUES_ATTRIBUTE_OBJ_ID);
                Asn1Encodable[] id_aa_ets_certValueEC = new Asn1Encodable[1];
                id_aa_ets_certValueEC[0] = certificateValues;
                Asn1EncodableVector id_aa_ets_certValueEV = new Asn1EncodableVector(id_aa_ets_certValueEC);
                DerSet id_aa_ets_certValueD = new DerSet(id_aa_ets_certValueEV);
                Org.BouncyCastle.Asn1.Cms.Attribute atCertVals = new Org.BouncyCastle.Asn1.Cms.Attribute(id_aa_ets_certValues, id_aa_ets_certValueD);

                DerObjectIdentifier id_aa_ets_revValues = new DerObjectIdentifier(REVOCATION_VALUES_ATTRIBUTE_OBJ_ID);
                Asn1Encodable[] id_aa_ets_revValueEC = new Asn1Encodable[1];
                id_aa_ets_revValueEC[0] = revValsSeq;
                Asn1EncodableVector id_aa_ets_revValueEV = new Asn1EncodableVector(id_aa_ets_revValueEC);
                DerSet id_aa_ets_revValueD = new DerSet(id_aa_ets_revValueEV);
                Org.BouncyCastle.Asn1.Cms.Attribute atRevVals = new Org.BouncyCastle.Asn1.Cms.Attribute(id_aa_ets_revValues, id_aa_ets_revValueD);

                // unauthenticated atttribute lake LTV attributelari imzayi bozmadan ekleniyor
                DerSet seti = (DerSet)sinfo.UnauthenticatedAttributes;

                // Four slots are added after the existing attributes, which are copied first in
                // their original order.
                Asn1Encodable[] asn1EncArr = new Asn1Encodable[seti.Count + 4];
                IEnumerator e = seti.GetEnumerator();

                int sira = 0;
                while (e.MoveNext())
                {
                    // Each existing element is cast to DerSequence. An attribute carried as
                    // another Asn1Sequence type would throw, and the call would return null.
                    DerSequence s = (DerSequence)e.Current;

                    asn1EncArr[sira] = s;
                    sira++;
                }
                asn1EncArr[seti.Count] = atCerRefs;
                asn1EncArr[seti.Count + 1] = atRevocRefs;
                asn1EncArr[seti.Count + 2] = atCertVals;
                asn1EncArr[seti.Count + 3] = atRevVals;
                // DerSet sorts its members by encoding, so the final order of the attributes is
                // not the insertion order above.
                DerSet newset = new DerSet(asn1EncArr);

                // Only the unsigned attributes change. The signed attributes and the signature
                // value are reused unchanged, so the existing signature stays valid.
                SignerInfo ns = new SignerInfo(sinfo.SignerID, sinfo.DigestAlgorithm, sinfo.AuthenticatedAttributes, sinfo.DigestEncryptionAlgorithm, sinfo.EncryptedDigest, newset);

                return ns;
            }
            catch (Exception e)
            {
                // Every failure, parse or cast alike, ends here as a null return with the
                // processing-error code. Callers tell this case apart from the invalid-chain case
                // through escxLongHataKodu.
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_ISLEM_SIRASINDA_HATA;
                return null;
            }
        }

    }
}
