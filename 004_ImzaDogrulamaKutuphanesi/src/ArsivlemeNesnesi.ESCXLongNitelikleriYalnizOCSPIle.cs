/*
 * Extends a CMS signer's unsigned attributes to the extended long form using OCSP data only, with
 * no CRL data. The signer certificate's issuer chain is sorted first. The signer's OCSP response
 * and the responses for the chain certificates then become OCSP references and OCSP values, and
 * the chain certificates become certificate references and certificate values. These four results
 * are appended as attributes after any existing unsigned attributes in a rebuilt SignerInfo.
 * Errors return null and set escxLongHataKodu, except a missing signer OCSP response, which
 * returns null without setting it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Asn1.Esf;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.Utilities;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.X509.Store;
using KontrolIslemleri;
using Org.BouncyCastle.X509.Extension;
using ImzaDogrulamaKutuphanesi;
using Org.BouncyCastle.Asn1.Ocsp;
namespace ImzaDogrulamaKutuphanesi
{
    public partial class ArsivlemeNesnesi
    {
        /// <summary>
        /// Returns a new SignerInfo, or null. Both OCSP inputs are DER bytes of a BasicOCSPResponse
        /// sequence, not of the outer OCSPResponse wrapper, and eshsSertifikaOCSPCevaplari holds
        /// one byte array per response.
        /// </summary>
        private SignerInfo updateSignerInfoForESCXLongUseOCSP(SignerInfo sinfo, X509Certificate signerCert, ArrayList eshsSertifikalari, byte[] imzaSahibiSertifikaOCSPCevabi, ArrayList eshsSertifikaOCSPCevaplari)
        {
            try
            {
                ArrayList sortedIssuerChain = sortIssuerChain(signerCert, eshsSertifikalari);
                // A null result means the signer certificate and eshsSertifikalari could not be
                // ordered into a chain, so nothing is built.
                if (sortedIssuerChain == null)
                {
                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_ESHS_SERTIFIKA_LISTESI_GECERSIZ;
                    return null;
                }


                ArrayList certList = new ArrayList();
                certList.Add(signerCert);
                for (int i = sortedIssuerChain.Count - 1; i >= 0; i--)
                {
                    certList.Add(sortedIssuerChain[i]);
                }
                // chain2 holds the sorted chain in reverse order, without the signer certificate.
                // Only chain2 feeds the certificate references and values, so the signer
                // certificate appears in neither, and this order sets their order.
                ArrayList chain2 = new ArrayList();
                for (int i = sortedIssuerChain.Count - 1; i >= 0; i--)
                {
                    chain2.Add(sortedIssuerChain[i]);
                }



                // Slot 0 is for the signer's response and the rest hold one slot per chain
                // response. With 2 chain responses the array has length 3: index 0 for the signer,
                // 1 and 2 for the chain. A null list throws here and ends in the catch block.
                CrlOcspRef[] crlOcspRefs = new CrlOcspRef[1 + eshsSertifikaOCSPCevaplari.Count];
                CrlOcspRef crlOcspRef = null;

                BasicOcspResponse ocspResp = null;
                // Without the signer's response the else branch returns null before any attribute
                // is built, and escxLongHataKodu is left unchanged.
                if (imzaSahibiSertifikaOCSPCevabi != null)
                {
                    Asn1InputStream aIn = new Asn1InputStream(imzaSahibiSertifikaOCSPCevabi);
                    // If the bytes hold another ASN.1 type, the cast throws and the catch block
                    // handles it.
                    Asn1Sequence seq = (Asn1Sequence)aIn.ReadObject();
                    ocspResp = BasicOcspResponse.GetInstance(seq);
                    OcspIdentifier ocspId = new OcspIdentifier(ocspResp.TbsResponseData.ResponderID, ocspResp.TbsResponseData.ProducedAt.ToDateTime());

                    // The SHA-1 hash (20 bytes) is taken over the exact input bytes of the
                    // signer's response.
                    Sha1Digest digest = new Sha1Digest();
                    digest.BlockUpdate(imzaSahibiSertifikaOCSPCevabi, 0, imzaSahibiSertifikaOCSPCevabi.Length);
                    byte[] hash = new byte[20];
                    digest.DoFinal(hash, 0);
                    OtherHash hOb = new OtherHash(hash);

                    OcspResponsesID oriOb = new OcspResponsesID(ocspId, hOb);
                    var array = new OcspResponsesID[1];
                    array[0] = oriOb;
                    OcspListID olOb = new OcspListID(array);
                    // The reference fills only the OCSP part; the CRL and other-reference parts
                    // stay null.
                    crlOcspRef = new CrlOcspRef(null, olOb, null);
                }
                else
                    return null;
                crlOcspRefs[0] = crlOcspRef;



                ArrayList respList = new ArrayList();
                IEnumerator en2 = eshsSertifikaOCSPCevaplari.GetEnumerator();
                while (en2.MoveNext())
                {
                    byte[] ocspCevabi = (byte[])en2.Current;

                    Asn1InputStream aIn = new Asn1InputStream(ocspCevabi);
                    Asn1Sequence seq = (Asn1Sequence)aIn.ReadObject();
                    BasicOcspResponse ocspResp1 = BasicOcspResponse.GetInstance(seq);
                    respList.Add(ocspResp1);

                }
                // ordered is the same list object as respList, in input order. That order fixes
                // each response's position in both the references and the values.
                ArrayList ordered = respList;

                IEnumerator en = ordered.GetEnumerator();
                // j starts at 1 because slot 0 already holds the signer's reference.
                int j = 1;
                while (en.MoveNext())
                {
                    BasicOcspResponse basicOcspRespOb = (BasicOcspResponse)en.Current;

                    OcspIdentifier ocspId = new OcspIdentifier(basicOcspRespOb.TbsResponseData.ResponderID, basicOcspRespOb.TbsResponseData.ProducedAt.ToDateTime());

                    Sha1Digest digest = new Sha1Digest();
                    // Here the hash is taken over the re-encoding of the parsed response, not over
                    // the original input bytes.
                    byte[] basicOcspRespEncodedByte = basicOcspRespOb.GetEncoded();
                    digest.BlockUpdate(basicOcspRespEncodedByte, 0, basicOcspRespEncodedByte.Length);
                    byte[] hash = new byte[20];
                    digest.DoFinal(hash, 0);
                    OtherHash hOb = new OtherHash(hash);

                    OcspResponsesID oriOb = new OcspResponsesID(ocspId, hOb);
                    OcspResponsesID[] array = new OcspResponsesID[1];
                    array[0] = oriOb;
                    OcspListID olOb = new OcspListID(array);
                    CrlOcspRef crlOcspRefOb1 = new CrlOcspRef(null, olOb, null);
                    crlOcspRefs[j] = crlOcspRefOb1;
                    j++;
                }
                CompleteRevocationRefs completeRevocationRefs = new CompleteRevocationRefs(crlOcspRefs);
                /**
                 * Create the RevocationValues attribute
                 **/
                DerSequence revocationValues = null;


                // Values follow the same layout as the references: signer first, then the chain
                // responses in list order. Index i here therefore matches index i in crlOcspRefs.
                BasicOcspResponse[] basicOcspResponses = new BasicOcspResponse[1 + ordered.Count];
                basicOcspResponses[0] = ocspResp;
                for (int i = 0; i < ordered.Count; i++)
                {
                    basicOcspResponses[i + 1] = (BasicOcspResponse)ordered[i];
                }
                DerSequence basicOcspResponseDerSeq = new DerSequence(basicOcspResponses);
                // Explicit tag [1] selects the OCSP-values field of the RevocationValues
                // structure; no [0] CRL field is written.
                DerTaggedObject basicOcspResponseDerObject = new DerTaggedObject(true, 1, basicOcspResponseDerSeq);
                revocationValues = new DerSequence(basicOcspResponseDerObject);







                // Each chain certificate yields one reference and one value at the same index.
                OtherCertID[] otherCertIDs = new OtherCertID[chain2.Count];
                X509CertificateStructure[] certs = new X509CertificateStructure[chain2.Count];
                for (int i = 0; i < chain2.Count; i++)
                {
                    X509Certificate cert = (X509Certificate)chain2[i];

                    // The reference hash is SHA-1 over the certificate's DER encoding.
                    Sha1Digest digest = new Sha1Digest();
                    byte[] certEncodedByte = cert.GetEncoded();
                    digest.BlockUpdate(certEncodedByte, 0, certEncodedByte.Length);
                    byte[] hash = new byte[20];
                    digest.DoFinal(hash, 0);
                    OtherHash hOb = new OtherHash(hash);

                    // The reference identifies the certificate by its issuer's DN, wrapped as a
                    // single GeneralName, plus its serial number.
                    GeneralName issuerName = new GeneralName(cert.IssuerDN);
                    GeneralNames issuerNames = new GeneralNames(issuerName);
                    IssuerSerial issuerSerial = new IssuerSerial(issuerNames, new DerInteger(cert.SerialNumber));
                    OtherCertID otherCertID = new OtherCertID(hOb, issuerSerial);
                    otherCertIDs[i] = otherCertID;

                    X509CertificateStructure certStructure = convertCertificateToStructure(cert);
                    certs[i] = certStructure;
                }



                /**
                 * Create the CompleteCertificateRefs attribute
                 **/
                CompleteCertificateRefs completeCertificateRefs = new CompleteCertificateRefs(otherCertIDs);

                /**
                 * Create the CertificateValues attribute
                 **/
                CertificateValues certificateValues = new CertificateValues(certs);


                // Each of the four attributes pairs its OID constant with a set holding exactly
                // one value.
                DerObjectIdentifier aaOidCertRef = new DerObjectIdentifier(CERTIFICATE_REFS_ATTRIBUTE_OBJ_ID);
                Asn1EncodableVector aaVCertRef = new Asn1EncodableVector(completeCertificateRefs);
                DerSet aSetCertRef = new DerSet(aaVCertRef);
                Org.BouncyCastle.Asn1.Cms.Attribute attributeCertRef = new Org.BouncyCastle.Asn1.Cms.Attribute(aaOidCertRef, aSetCertRef);


                DerObjectIdentifier aaOidRevocationRef = new DerObjectIdentifier(REVOCATION_REFS_ATTRIBUTE_OBJ_ID);
                Asn1EncodableVector aaVRevocationRef = new Asn1EncodableVector(completeRevocationRefs);
                DerSet aSetRevocationRef = new DerSet(aaVRevocationRef);
                Org.BouncyCastle.Asn1.Cms.Attribute attributeRevocationRef = new Org.BouncyCastle.Asn1.Cms.Attribute(aaOidRevocationRef, aSetRevocationRef);


                DerObjectIdentifier aaOidCertVal = new DerObjectIdentifier(CERTIFICATE_VALUES_ATTRIBUTE_OBJ_ID);
                Asn1EncodableVector aaVCertVal = new Asn1EncodableVector(certificateValues);
                DerSet aSetCertVal = new DerSet(aaVCertVal);
                Org.BouncyCastle.Asn1.Cms.Attribute attributeCertVal = new Org.BouncyCastle.Asn1.Cms.Attribute(aaOidCertVal, aSetCertVal);

                DerObjectIdentifier aaOidRevocationVal = new DerObjectIdentifier(REVOCATION_VALUES_ATTRIBUTE_OBJ_ID);
                Asn1EncodableVector aaVRevocationVal = new Asn1EncodableVector(revocationValues);
                DerSet aSetRevocationVal = new DerSet(aaVRevocationVal);
                Org.BouncyCastle.Asn1.Cms.Attribute attributeRevocationVal = new Org.BouncyCastle.Asn1.Cms.Attribute(aaOidRevocationVal, aSetRevocationVal);








                // The cast requires the existing unsigned attributes to be a DerSet; any other set
                // type throws and ends in the catch block. Each existing element is copied as a
                // DerSequence.
                DerSet unsignedAttributesSet = (DerSet)sinfo.UnauthenticatedAttributes;
                int attrCount = 0;
                Asn1Encodable[] newUnsignedAttrsArr = null;
                if (unsignedAttributesSet != null)
                {
                    attrCount = unsignedAttributesSet.Count;
                    // Four extra slots are reserved for the new attributes. For example, with 3
                    // existing attributes the array has 7 slots and the new ones go at indices 3
                    // to 6; with none, they fill indices 0 to 3.
                    newUnsignedAttrsArr = new Asn1Encodable[unsignedAttributesSet.Count + 4];
                    IEnumerator enU = unsignedAttributesSet.GetEnumerator();
                    int k = 0;
                    while (enU.MoveNext())
                    {
                        DerSequence attribOb = (DerSequence)enU.Current;
                        newUnsignedAttrsArr[k] = attribOb;
                        k++;
                    }
                }
                else
                {
                    newUnsignedAttrsArr = new Asn1Encodable[4];
                }
                newUnsignedAttrsArr[attrCount] = attributeCertRef;
                newUnsignedAttrsArr[attrCount + 1] = attributeRevocationRef;
                newUnsignedAttrsArr[attrCount + 2] = attributeCertVal;
                newUnsignedAttrsArr[attrCount + 3] = attributeRevocationVal;

                DerSet newUnsignedAttr = new DerSet(newUnsignedAttrsArr);
                // Signer ID, algorithms, signed attributes and encrypted digest are carried over
                // unchanged and only the unsigned attributes are replaced. Because unsigned
                // attributes are outside what the signature covers, the original signature still
                // verifies.
                return new SignerInfo(sinfo.SignerID, sinfo.DigestAlgorithm, sinfo.AuthenticatedAttributes, sinfo.DigestEncryptionAlgorithm, sinfo.EncryptedDigest, newUnsignedAttr);
            }
            catch (System.Exception ex)
            {
                // Any exception is reduced to console output, the processing-error code and a
                // null return.
                System.Console.WriteLine(ex.Message);
                System.Console.WriteLine(ex.StackTrace);
                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_ISLEM_SIRASINDA_HATA;
                return null;
            }
        }
    }
}
