using System;
using System.Collections;

using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Asn1.Esf;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Utilities.IO.Pem;
using Org.BouncyCastle.Utilities;
using Org.BouncyCastle.Utilities.Collections;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;
using Org.BouncyCastle.X509.Extension;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Asn1.Tsp;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Security.Certificates;

using KontrolIslemleri;

namespace ImzaDogrulamaKutuphanesi
{
    /// <summary>
    /// Delivers functions for verification of signatures that consist of 
    /// base CAdES-BES plus additional certificate values and revocation values in unsigned attributes.
    /// </summary>
    public partial class ArsivlemeNesnesi
    {
        /// <summary>
        /// Extracts the certificates from CertificateValues attribute and returns as an ArrayList
        /// </summary>
        /// <param name="signatureBytes">CMSSignedData as bytes</param>
        /// <returns>An ArrayList of X509Certificates extracted from the CertificateValues attribute</returns>
        private ArrayList getAllCertificateValuesInESCXLong(byte[] signatureBytes)
        {
            try
            {
                CmsSignedData cms_signed_data = new CmsSignedData(signatureBytes);
                ContentInfo content_info = cms_signed_data.ContentInfo;
                Asn1InputStream aIn = new Asn1InputStream(content_info.Content.GetDerEncoded());
                Asn1Sequence seq1 = (Asn1Sequence)aIn.ReadObject();

                SignedData signed_data = SignedData.GetInstance(seq1);
                // Only the first SignerInfo is read; the casts throw for other encodings and the
                // exception path handles that.
                DerSequence signer_infoSeq = (DerSequence)signed_data.SignerInfos[0];
                SignerInfo firstSignerInfo = new SignerInfo(signer_infoSeq);

                for (int k = 0; k < firstSignerInfo.UnauthenticatedAttributes.Count; k++)
                {
                    DerSequence unauth_attrs = (DerSequence)firstSignerInfo.UnauthenticatedAttributes[k];
                    Org.BouncyCastle.Asn1.Cms.Attribute attrVal = new Org.BouncyCastle.Asn1.Cms.Attribute(unauth_attrs);

                    if (attrVal.AttrType.Id.Equals(CERTIFICATE_VALUES_ATTRIBUTE_OBJ_ID))
                    {
                        DerSequence certValuesAttrValSeq = (DerSequence)attrVal.AttrValues[0];
                        CertificateValues certValues = CertificateValues.GetInstance((DerSequence)certValuesAttrValSeq);

                        X509CertificateStructure[] certificates_in_certValues = certValues.GetCertificates();
                        ArrayList retval = new ArrayList();

                        for (int m = 0; m < certificates_in_certValues.Length; m++)
                        {
                            X509Certificate x509_cert = new X509Certificate(certificates_in_certValues[m]);
                            retval.Add(x509_cert);
                        }

                        return retval;
                    }
                }

                // Null means either no CertificateValues attribute or an exception; only the
                // exception sets escxlongDogrulamaException, which lets a caller tell the two
                // apart.
                return null;
            }
            catch (System.Exception exception)
            {
                System.Console.WriteLine(exception.Message);
                System.Console.WriteLine(exception.StackTrace);
                escxlongDogrulamaException = exception;
                return null;
            }
        }


        /// <summary>
        /// Verifies the signer certificate inside the CertificateValues attribute and returns issuer chain of the signer certificate
        /// </summary>
        /// <param name="signatureBytes">CMSSignedData as bytes</param>
        /// <returns>The intermediate issuer certificates of the signer certificate if it is verified, null if it is not verifed</returns>
        private ArrayList verifySignerCertInESCXLongReturnIssuerChain(byte[] signatureBytes)
        {
            try
            {
                X509Certificate signer_cert = DogrulamaNesnesi.getSignerCertFromSignature(signatureBytes);

                if (signer_cert == null)
                    return null;

                CmsSignedData cms_signed_data = new CmsSignedData(signatureBytes);
                ContentInfo content_info = cms_signed_data.ContentInfo;
                Asn1InputStream aIn = new Asn1InputStream(content_info.Content.GetDerEncoded());
                Asn1Sequence seq1 = (Asn1Sequence)aIn.ReadObject();

                SignedData signed_data = SignedData.GetInstance(seq1);
                DerSequence signer_infoSeq = (DerSequence)signed_data.SignerInfos[0];
                SignerInfo firstSignerInfo = new SignerInfo(signer_infoSeq);

                for (int k = 0; k < firstSignerInfo.UnauthenticatedAttributes.Count; k++)
                {
                    DerSequence unauth_attrs = (DerSequence)firstSignerInfo.UnauthenticatedAttributes[k];
                    Org.BouncyCastle.Asn1.Cms.Attribute attrVal = new Org.BouncyCastle.Asn1.Cms.Attribute(unauth_attrs);

                    if (attrVal.AttrType.Id.Equals(CERTIFICATE_VALUES_ATTRIBUTE_OBJ_ID))
                    {
                        DerSequence certValuesAttrValSeq = (DerSequence)attrVal.AttrValues[0];
                        CertificateValues certValues = CertificateValues.GetInstance((DerSequence)certValuesAttrValSeq);

                        X509CertificateStructure[] certificates_in_certValues = certValues.GetCertificates();
                        ArrayList certs = new ArrayList();

                        for (int m = 0; m < certificates_in_certValues.Length; m++)
                        {
                            X509Certificate x509_cert = new X509Certificate(certificates_in_certValues[m]);
                            certs.Add(x509_cert);
                        }

                        SertifikaZincirIslemleri zincirIslemleri = new SertifikaZincirIslemleri();
                        ZincirKontrolSonucu result = zincirIslemleri.zincirDogrulaVeOlustur(signer_cert, certs);

                        // Zero means the chain verified. The returned chain starts from the root,
                        // and the last element is removed; the list is cloned first so the chain
                        // held by the result object is left unchanged.
                        if (result.dogrulamaSonucuAl() == 0) {
                            ArrayList certs_except_kok = (ArrayList)result.kokleBaslayanZincirAl().Clone();
                            certs_except_kok.RemoveAt(certs_except_kok.Count - 1);
                            return certs_except_kok;
                        }

                        // Only the first CertificateValues attribute is used; if its chain does
                        // not verify, no other attribute is tried.
                        return null;
                    }
                }

                return null;
            }
            catch (System.Exception exception)
            {
                System.Console.WriteLine(exception.Message);
                System.Console.WriteLine(exception.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Revocation of the signer certificate is checked with the CRLs and OCSP responses
        /// in the RevocationValues attribute, for the given reference date.
        /// </summary>
        /// <param name="signatureBytes">CMS Signed data as bytes</param>
        /// <param name="issuerCert">Issuer certificate of the signer certificate</param>
        /// <param name="trustedCerts">A collection of trusted certificates</param>
        /// <param name="referansZaman">The date for which it is wanted to verify that the certificate is not revoked</param>
        /// <returns>IPTAL_KAYDI_KONTROLUNDE_HATA_OLUSTU if the signer certificate cannot be read or an error occurs in the revocation check of the certificate</returns>
        /// <returns>Otherwise the result of the revocation check of the signer certificate</returns>
        private int checkRevocationOfSignerCertInESCXLong(byte[] signatureBytes, X509Certificate issuerCert, ArrayList trustedCerts, DateTime referansZaman)
        {
            try
            {
                X509Certificate signer_cert = DogrulamaNesnesi.getSignerCertFromSignature(signatureBytes);
                // Without a signer certificate there is nothing to look up, so this is reported as
                // an error rather than as no revocation record found.
                if (signer_cert == null)
                {
                    return IPTAL_KAYDI_KONTROLUNDE_HATA_OLUSTU;
                }
                else
                {
                    return checkRevocationOfCertInESCXLong(signatureBytes, signer_cert, issuerCert, trustedCerts, referansZaman);
                }
            }
            catch (System.Exception exception)
            {
                System.Console.WriteLine(exception.Message);
                System.Console.WriteLine(exception.StackTrace);
                return IPTAL_KAYDI_KONTROLUNDE_HATA_OLUSTU;
            }
        }

        /// <summary>
        /// CRL or OCSP of the given certificate is checked for revocation.
        /// The given certificate being revoked before referansZaman is checked
        /// </summary>
        /// <param name="signatureBytes">CMS Signed data as bytes</param>
        /// <param name="toBeValidatedCert">Certificate for which it is wanted to be validated</param>
        /// <param name="issuerCert">Issuer certificate of the signer certificate</param>
        /// <param name="trustedCerts">A collection of trusted certificates</param>
        /// <param name="referansZaman">The date for which it is wanted to verify that the given certificate is not revoked</param>
        /// <returns>IPTAL_KAYDI_KONTROLUNDE_HATA_OLUSTU if an error occurs in the revocation check of the certificate</returns>
        /// <returns>IPTAL_KAYDI_BULUNAMADI if no CRLs or OCSPs for the certificate can be found in the signature</returns>
        /// <returns>Otherwise the result of the first OCSP response or CRL that concerns the certificate</returns>
        private int checkRevocationOfCertInESCXLong(byte[] signatureBytes, X509Certificate toBeValidatedCert, X509Certificate issuerCert, ArrayList trustedCerts, DateTime referansZaman)
        {   
            try
            {
                CmsSignedData cms_signed_data = new CmsSignedData(signatureBytes);
                ContentInfo content_info = cms_signed_data.ContentInfo;
                Asn1InputStream aIn = new Asn1InputStream(content_info.Content.GetDerEncoded());
                Asn1Sequence seq1 = (Asn1Sequence)aIn.ReadObject();

                SignedData signed_data = SignedData.GetInstance(seq1);
                DerSequence signer_infoSeq = (DerSequence)signed_data.SignerInfos[0];

                SignerInfo firstSignerInfo = new SignerInfo(signer_infoSeq);

                for (int k = 0; k < firstSignerInfo.UnauthenticatedAttributes.Count; k++)
                {
                    DerSequence unauth_attrs = (DerSequence)firstSignerInfo.UnauthenticatedAttributes[k];
                    Org.BouncyCastle.Asn1.Cms.Attribute unauthenticated_attr = new Org.BouncyCastle.Asn1.Cms.Attribute(unauth_attrs);

                    if (unauthenticated_attr.AttrType.Id.Equals(REVOCATION_VALUES_ATTRIBUTE_OBJ_ID))
                    {
                        DerSequence attr_value_seq = (DerSequence)unauthenticated_attr.AttrValues[0];

                        DerSequence revVals = attr_value_seq;

                        DerSequence ocspValsInRevVals = null;
                        DerSequence crlValsInRevVals = null;

                        for (int j = 0; j < revVals.Count; j++)
                        {
                            DerTaggedObject tagged_obj = (DerTaggedObject)revVals[j];

                            if (tagged_obj.TagNo == 0)
                            {
                                crlValsInRevVals = (DerSequence)tagged_obj.GetObject();
                            }
                            else if (tagged_obj.TagNo == 1)
                            {
                                ocspValsInRevVals = (DerSequence)tagged_obj.GetObject();
                            }
                        }

                        ArrayList crlListInRevVals = null;
                        if (crlValsInRevVals != null) // there is crl value in revocation values
                        {
                            crlListInRevVals = new ArrayList();

                            for (int i = 0; i < crlValsInRevVals.Count; i++)
                            {
                                DerSequence crlInRevValUnparsed = (DerSequence)crlValsInRevVals[i];
                                CertificateList crlInRevValParsed = CertificateList.GetInstance(crlInRevValUnparsed);
                                crlListInRevVals.Add(crlInRevValParsed);
                            }
                        }

                        if (ocspValsInRevVals != null) // there is ocsp value in revocation values
                        {
                            for (int i = 0; i < ocspValsInRevVals.Count; i++)
                            {
                                DerSequence ocspInRevValUnparsed = (DerSequence)ocspValsInRevVals[i];
                                BasicOcspResponse ocspInRevValParsed = BasicOcspResponse.GetInstance(ocspInRevValUnparsed);

                                System.Console.WriteLine("Checking OCSP resp");
                                // The CRL list is passed along with each OCSP response; it is null
                                // when RevocationValues holds no CRLs.
                                int ocspCheckResult = checkCertWithGivenBasicOCSPResp(toBeValidatedCert, issuerCert, trustedCerts, ocspInRevValParsed, referansZaman, crlListInRevVals);
                                
                                // 136 is taken to mean the response does not concern this
                                // certificate, so the next response is tried; any other result
                                // ends the check. OCSP responses are always checked before any
                                // CRL.
                                if (ocspCheckResult != OCSP_CEVABI_VERILEN_SERTIFIKA_ICIN_DEGIL)
                                {
                                    return ocspCheckResult;
                                }
                            }
                        }


                        if (crlValsInRevVals != null) // there is crl value in revocation values
                        {
                            for (int i = 0; i < crlValsInRevVals.Count; i++)
                            {
                                DerSequence crlInRevValUnparsed = (DerSequence)crlValsInRevVals[i];
                                CertificateList crlInRevValParsed = CertificateList.GetInstance(crlInRevValUnparsed);

                                int crlCheckResult = checkCertWithGivenCRL(toBeValidatedCert, issuerCert, crlInRevValParsed, referansZaman);
                                
                                // The first CRL that concerns this certificate decides the result,
                                // whether it reports revoked or good.
                                if (crlCheckResult != IPTAL_LISTESI_VERILEN_SERTIFIKA_ICIN_DEGIL)
                                {
                                    return crlCheckResult;
                                }
                            }
                        }

                        // Only the first RevocationValues attribute is used; a value that concerns
                        // no reference yields IPTAL_KAYDI_BULUNAMADI, as does a missing attribute.
                        return IPTAL_KAYDI_BULUNAMADI;
                    }
                }

                return IPTAL_KAYDI_BULUNAMADI;
            }
            catch (System.Exception exception)
            {
                escxlongDogrulamaException = exception;
                System.Console.WriteLine(exception.Message);
                System.Console.WriteLine(exception.StackTrace);
                return IPTAL_KAYDI_KONTROLUNDE_HATA_OLUSTU;
            }
        }


        /// <summary>
        /// Checks the certificate references in the ESCXLon signature. 
        /// For each certificate in the CertValues attribute, an OtherCertID in CompleteCertRefAttr = CompleteCertRefs
        /// must be existing which matches issuer dn, serial number and hash of the concerned certificate
        /// </summary>
        /// <param name="signatureBytes">CMS Signed data as bytes</param>
        /// <returns>CERT_REF_OK: if the signature is OK </returns>
        /// <returns>CERT_REF_CHECK_EXCEPTION: if there is an error in the certificate reference check due to an exception</returns>
        /// <returns>CERT_VALS_ATTRIBUTE_NOT_FOUND: if the CertficateValues attribute is not found </returns>
        /// <returns>CERT_REF_ATTRIBUTE_NOT_FOUND: if the CertficateReferences attribute is not found </returns>
        /// <returns>CERT_REF_COUNT_MORE_THAN_VAL_COUNT: if the size of CertficateReferences is larger than the size of CertficateValues </returns>
        /// <returns>CERT_REF_HASH_ERROR:  hash of a certificate according to IssuerSerial data inside the CertificateReferences does not match with the data inside the CertficateValues </returns>
        /// <returns>CERT_REF_UNMATCHED_CERT: if a certificate inside CertificateValues could not be matched with an OtherCertID inside CompleteCertificateRefs </returns>
        private int checkCertificateReferencesInESCXLong(byte[] signatureBytes)
        {
            try
            {
                CmsSignedData cms_signed_data = new CmsSignedData(signatureBytes);
                ContentInfo content_info = cms_signed_data.ContentInfo;
                Asn1InputStream aIn = new Asn1InputStream(content_info.Content.GetDerEncoded());
                Asn1Sequence seq1 = (Asn1Sequence)aIn.ReadObject();

                SignedData signed_data = SignedData.GetInstance(seq1);
                DerSequence signer_infoSeq = (DerSequence)signed_data.SignerInfos[0];

                SignerInfo firstSignerInfo = new SignerInfo(signer_infoSeq);

                ArrayList certs_in_certs_value_attr = new ArrayList();
                
                Boolean cert_vals_attr_found = false;
                for (int k = 0; k < firstSignerInfo.UnauthenticatedAttributes.Count; k++)
                {
                    DerSequence unauth_attrs = (DerSequence)firstSignerInfo.UnauthenticatedAttributes[k];
                    Org.BouncyCastle.Asn1.Cms.Attribute unauthenticated_attr = new Org.BouncyCastle.Asn1.Cms.Attribute(unauth_attrs);

                    if (unauthenticated_attr.AttrType.Id.Equals(CERTIFICATE_VALUES_ATTRIBUTE_OBJ_ID))
                    {
                        cert_vals_attr_found = true;
                        DerSequence attr_value_seq = (DerSequence)unauthenticated_attr.AttrValues[0];
                        CertificateValues certValues = CertificateValues.GetInstance((DerSequence)attr_value_seq);

                        foreach (X509CertificateStructure cert_struct in certValues.GetCertificates())
                        {
                            X509Certificate bc_cert = new X509Certificate(cert_struct);
                            certs_in_certs_value_attr.Add(bc_cert);
                        }

                        break;
                    }
                }

                // An attribute that is present but holds no certificates passes this check and
                // leaves an empty list.
                if (!cert_vals_attr_found)
                {
                    return CERT_VALS_ATTRIBUTE_NOT_FOUND;
                }

                OtherCertID[] other_cert_ids_in_cert_refs = null;
                Boolean cert_refs_attr_found = false;
                for (int k = 0; k < firstSignerInfo.UnauthenticatedAttributes.Count; k++)
                {
                    DerSequence unauth_attrs = (DerSequence)firstSignerInfo.UnauthenticatedAttributes[k];
                    Org.BouncyCastle.Asn1.Cms.Attribute unauthenticated_attr = new Org.BouncyCastle.Asn1.Cms.Attribute(unauth_attrs);

                    if (unauthenticated_attr.AttrType.Id.Equals(CERTIFICATE_REFS_ATTRIBUTE_OBJ_ID))
                    {
                        cert_refs_attr_found = true;
                        DerSequence attr_value_seq = (DerSequence)unauthenticated_attr.AttrValues[0];
                        CompleteCertificateRefs compCertRefs = CompleteCertificateRefs.GetInstance((DerSequence)attr_value_seq);
                        other_cert_ids_in_cert_refs = compCertRefs.GetOtherCertIDs();

                        break;
                    }
                }

                if (!cert_refs_attr_found)
                {
                    return CERT_REF_ATTRIBUTE_NOT_FOUND;
                }

                // More references than certificate values fails at once; fewer references than
                // values ends with CERT_REF_UNMATCHED_CERT once a certificate finds no matching
                // reference.
                if (other_cert_ids_in_cert_refs.Length > certs_in_certs_value_attr.Count)
                {
                    return CERT_REF_COUNT_MORE_THAN_VAL_COUNT;
                }

                int iter2 = 0;
                for (int iter1 = 0; iter1 < certs_in_certs_value_attr.Count; iter1++)
                {
                    X509Certificate cert_to_match = (X509Certificate)certs_in_certs_value_attr[iter1];
                    byte[] cert_bytes = cert_to_match.GetEncoded();
                    Boolean cert_matched = false;

                    for (int iter3 = 0; iter3 < other_cert_ids_in_cert_refs.Length; iter3++)
                    {
                        IssuerSerial issuer_serial = other_cert_ids_in_cert_refs[iter3].IssuerSerial;
                        // Only the first general name of the issuer is read, and it is taken to be
                        // a directory name.
                        X509Name x509Name = X509Name.GetInstance(issuer_serial.Issuer.GetNames()[0].Name.ToAsn1Object());

                        if (x509Name.Equivalent(cert_to_match.IssuerDN))
                        {
                            if (issuer_serial.Serial.Value.CompareTo(cert_to_match.SerialNumber) == 0)
                            {
                                String hash_algo_oid = null;

                                // A missing hash algorithm falls back to SHA-1.
                                if (other_cert_ids_in_cert_refs[iter3].OtherCertHash.HashAlgorithm != null) {
                                    hash_algo_oid = other_cert_ids_in_cert_refs[iter3].OtherCertHash.HashAlgorithm.ObjectID.Id;
                                }
                                else {
                                    hash_algo_oid = SHA_1;
                                }

                                System.Console.WriteLine("Hash comparison with " + hash_algo_oid);
                                IDigest digest = getDigestObject(hash_algo_oid);

                                digest.BlockUpdate(cert_bytes, 0, cert_bytes.Length);
                                byte[] calculated_hash = new byte[digest.GetDigestSize()];
                                digest.DoFinal(calculated_hash, 0);

                                // The first reference with the same issuer and serial decides: a
                                // differing hash fails the whole check instead of trying any other
                                // reference with that issuer and serial.
                                if (compareByteArrays(calculated_hash, other_cert_ids_in_cert_refs[iter3].OtherCertHash.GetHashValue()) == 0)
                                {
                                    cert_matched = true;
                                    iter2++;
                                    break;
                                }
                                else
                                {
                                    System.Console.WriteLine("Hash mismatch");
                                    unmatchedCertCNInEscxlong = (String)cert_to_match.SubjectDN.GetValues(new DerObjectIdentifier("2.5.4.3"))[0];
                                    return CERT_REF_HASH_ERROR;
                                }
                            }
                            else
                            {
                                System.Console.WriteLine("Serial number mismatch");
                            }
                        }
                        else
                        {
                            System.Console.WriteLine("Issuer DN mismatch");
                        }
                    }

                    if (!cert_matched)
                    {
                        unmatchedCertCNInEscxlong = (String)cert_to_match.SubjectDN.GetValues(new DerObjectIdentifier("2.5.4.3"))[0];
                        return CERT_REF_UNMATCHED_CERT;
                    }
                }
                // Every certificate that reaches here has matched, so iter2 equals the count; the
                // else branch cannot be reached from the loop above.
                if (iter2 == certs_in_certs_value_attr.Count)
                {
                    return CERT_REF_OK;
                }
                else
                {
                    return CERT_REF_UNMATCHED_CERT;
                }
            }
            catch (System.Exception exception)
            {
                System.Console.WriteLine(exception.Message);
                System.Console.WriteLine(exception.StackTrace);
                escxlongDogrulamaException = exception;
                return CERT_REF_CHECK_EXCEPTION;
            }
        }

        /// <summary>
        /// Checks the revocation references in the ESCXLon signature. 
        /// Each CRL and OCSP response in the RevocationValues must match an unused reference in the RevocationRefs.
        /// </summary>
        /// <param name="signatureBytes">CMS Signed data as bytes</param>
        /// <param name="signerCert">The signer certificate</param>
        /// <param name="certsFromESCXLongCertValues">The certificates following the signer certificate, in reference order</param>
        /// <returns>REV_REF_OK: if the signature is OK </returns>
        /// <returns>REV_REV_CHECK_EXCEPTION: if there is an error in the revocation reference check due to an exception</returns>
        /// <returns>REV_VAL_EMPTY: if RevocationValues holds neither CRLs nor OCSP responses</returns>
        /// <returns>REV_REF_ATTRIBUTE_NOT_FOUND: if the RevocationRefs attribute is not found </returns>
        /// <returns>REV_VALS_ATTRIBUTE_NOT_FOUND: if the RevocationValues attribute is not found </returns>
        /// <returns>REV_REF_UNMATCHED_CRL: if one of the CRLs inside RevocationValues could not be matched and there are fewer references than values </returns>
        /// <returns>REV_REF_MISMATCH_CRL:  if one of the CRLs inside RevocationValues has a hash error or could not be matched otherwise </returns>
        /// <returns>REV_REF_UNMATCHED_OCSP: if one of the OCSP responses inside RevocationValues could not be matched and there are fewer references than values </returns>
        /// <returns>REV_REF_MISMATCH_OCSP: if one of the OCSP responses inside RevocationValues has a hash error or could not be matched otherwise </returns>
        /// <returns>REV_REF_UNMATCHED_REFERENCE: if a reference without a value belongs to a certificate that has no OCSP no-check extension and either has a CRL address or does not verify </returns>
        private int checkRevocationReferencesInESCXLong(byte[] signatureBytes, X509Certificate signerCert, ArrayList certsFromESCXLongCertValues)
        {
            try
            {
                CmsSignedData cms_signed_data = new CmsSignedData(signatureBytes);
                ContentInfo content_info = cms_signed_data.ContentInfo;
                Asn1InputStream aIn = new Asn1InputStream(content_info.Content.GetDerEncoded());
                Asn1Sequence seq1 = (Asn1Sequence)aIn.ReadObject();

                SignedData signed_data = SignedData.GetInstance(seq1);
                DerSequence signer_infoSeq = (DerSequence)signed_data.SignerInfos[0];
                SignerInfo firstSignerInfo = new SignerInfo(signer_infoSeq);

                DerSequence ocspValsInRevVals = null;
                DerSequence crlValsInRevVals = null;

                Boolean rev_vals_attr_found = false;
                // The loop does not break, so when several RevocationValues attributes exist the
                // last one decides.
                for (int k = 0; k < firstSignerInfo.UnauthenticatedAttributes.Count; k++)
                {
                    DerSequence unauth_attrs = (DerSequence)firstSignerInfo.UnauthenticatedAttributes[k];
                    Org.BouncyCastle.Asn1.Cms.Attribute unauthenticated_attr = new Org.BouncyCastle.Asn1.Cms.Attribute(unauth_attrs);

                    if (unauthenticated_attr.AttrType.Id.Equals(REVOCATION_VALUES_ATTRIBUTE_OBJ_ID))
                    {
                        rev_vals_attr_found = true;
                        DerSequence attr_value_seq = (DerSequence)unauthenticated_attr.AttrValues[0];
                        DerSequence revVals = attr_value_seq;

                        // Within RevocationValues, tag 0 holds the CRL values and tag 1 the OCSP
                        // values; other tags are ignored, and a repeated tag keeps the last one
                        // seen.
                        for (int i = 0; i < revVals.Count; i++)
                        {
                            DerTaggedObject tagged_obj = (DerTaggedObject)revVals[i];
                            if (tagged_obj.TagNo == 0)
                            {
                                crlValsInRevVals = (DerSequence)tagged_obj.GetObject();
                            }
                            else if (tagged_obj.TagNo == 1)
                            {
                                ocspValsInRevVals = (DerSequence)tagged_obj.GetObject();
                            }
                        }
                    }
                }

                if (!rev_vals_attr_found)
                {
                    return REV_VALS_ATTRIBUTE_NOT_FOUND;
                }

                ArrayList crlListInRevVals = new ArrayList();
                if (crlValsInRevVals != null) // there is crl value in revocation values
                {
                    for (int i = 0; i < crlValsInRevVals.Count; i++)
                    {
                        CertificateList crlInRevValParsed = CertificateList.GetInstance(crlValsInRevVals[i]);
                        crlListInRevVals.Add(crlInRevValParsed);
                    }
                }

                ArrayList ocspListInRevVals = new ArrayList();
                if (ocspValsInRevVals != null) // there is ocsp value in revocation values
                {
                    for (int i = 0; i < ocspValsInRevVals.Count; i++)
                    {
                        BasicOcspResponse ocspInRevValParsed = BasicOcspResponse.GetInstance(ocspValsInRevVals[i]);
                        ocspListInRevVals.Add(ocspInRevValParsed);
                    }
                }

                // An attribute that holds neither a tag 0 CRL list nor a tag 1 OCSP list, or holds
                // only empty lists, counts as empty.
                if (crlListInRevVals.Count == 0 && ocspListInRevVals.Count == 0)
                {
                    return REV_VAL_EMPTY;
                }

                Boolean rev_refs_attrs_found = false;
                DerSequence revocation_refs_der_seq = null;
                for (int k = 0; k < firstSignerInfo.UnauthenticatedAttributes.Count; k++)
                {
                    DerSequence unauth_attrs = (DerSequence)firstSignerInfo.UnauthenticatedAttributes[k];
                    Org.BouncyCastle.Asn1.Cms.Attribute unauthenticated_attr = new Org.BouncyCastle.Asn1.Cms.Attribute(unauth_attrs);

                    if (unauthenticated_attr.AttrType.Id.Equals(REVOCATION_REFS_ATTRIBUTE_OBJ_ID))
                    {
                        rev_refs_attrs_found = true;
                        DerSequence refsInRevRef = (DerSequence)unauthenticated_attr.AttrValues[0];
                        revocation_refs_der_seq = refsInRevRef;
                        break;
                    }
                }

                if (!rev_refs_attrs_found)
                {
                    return REV_REF_ATTRIBUTE_NOT_FOUND;
                }

                // Used below to tell an unmatched value (fewer references than values) from a
                // mismatched one.
                int totalRevValObjCount = crlListInRevVals.Count + ocspListInRevVals.Count;
                
                // One slot per reference; -1 marks a reference not yet claimed, and any other
                // value is the index of the CRL or OCSP value that claimed it.
                int[] validationObjIndexesThatAreUsed = new int[revocation_refs_der_seq.Count];

                for (int i = 0; i < validationObjIndexesThatAreUsed.Length; i++)
                    validationObjIndexesThatAreUsed[i] = -1;
                
                for (int i = 0; i < crlListInRevVals.Count; i++)
                {
                    CertificateList crl_in_rev_vals = (CertificateList)crlListInRevVals[i];

                    Boolean crlMatched = false;
                    Boolean crlHashErrorFound = false;

                    for (int j = 0; j < revocation_refs_der_seq.Count; j++)
                    {
                        if (validationObjIndexesThatAreUsed[j] != -1)
                            continue;

                        CrlOcspRef ocspRef = CrlOcspRef.GetInstance(revocation_refs_der_seq[j]);

                        if (ocspRef.CrlIDs != null)
                        {
                            CrlValidatedID[] crl_refs = ocspRef.CrlIDs.GetCrls();
                            // Only the first CrlValidatedID of each reference is compared; any
                            // further entries in the same CrlOcspRef are not looked at.
                            CrlValidatedID crlValidatedID = crl_refs[0];
                            
                            int crlCheckResult = compareCrlRefWithValue(crlValidatedID, crl_in_rev_vals);

                            if (crlCheckResult == REF_CRL_OK)
                            {
                                crlMatched = true;
                                validationObjIndexesThatAreUsed[j] = i;
                                break;
                            }
                            else if (crlCheckResult == REF_CRL_HASH_ERROR)
                            {
                                crlMatched = false;
                                crlHashErrorFound = true;
                                break;
                            }                            
                        }
                    }

                    if (!crlMatched)
                    {
                        referansKontrolundeUnmatchedCrl = crl_in_rev_vals;

                        if (crlHashErrorFound) {
                            return REV_REF_MISMATCH_CRL;
                        }
                        else {
                            // With fewer references than values, an unmatched CRL is reported as
                            // unmatched; otherwise every value had a reference slot available, so
                            // the failure is reported as a mismatch.
                            if (revocation_refs_der_seq.Count < totalRevValObjCount) {
                                return REV_REF_UNMATCHED_CRL;
                            }
                            else {
                                return REV_REF_MISMATCH_CRL;
                            }
                        }
                    }
                }

                for (int i = 0; i < ocspListInRevVals.Count; i++)
                {
                    BasicOcspResponse ocsp_in_rev_vals = (BasicOcspResponse)ocspListInRevVals[i];

                    Boolean ocspMatched = false;
                    Boolean ocspHashErrorFound = false;

                    for (int j = 0; j < revocation_refs_der_seq.Count; j++)
                    {
                        if (validationObjIndexesThatAreUsed[j] != -1)
                            continue;

                        CrlOcspRef ocspRef = CrlOcspRef.GetInstance(revocation_refs_der_seq[j]);

                        if (ocspRef.OcspIDs != null)
                        {
                            OcspResponsesID[] ocsp_refs = ocspRef.OcspIDs.GetOcspResponses();
                            // Only the first OcspResponsesID of each reference is compared, as
                            // with CRLs.
                            OcspResponsesID ocspResponseID = ocsp_refs[0];
                            int ocspResult = compareOcspRefWithValue(ocspResponseID, ocsp_in_rev_vals);

                            if (ocspResult == REF_OCSP_OK)
                            {
                                ocspMatched = true;
                                validationObjIndexesThatAreUsed[j] = i;
                                break;
                            }
                            else if (ocspResult == REF_OCSP_HASH_ERROR)
                            {
                                ocspMatched = false;
                                ocspHashErrorFound = true;

                                System.Console.WriteLine("OCSP ref hash error");
                            }
                        }
                    }

                    if (!ocspMatched)
                    {
                        referansKontrolundeUnmatchedOcspResp = ocsp_in_rev_vals;

                        if (ocspHashErrorFound) {
                            return REV_REF_MISMATCH_OCSP;
                        }
                        else {
                            if (revocation_refs_der_seq.Count < totalRevValObjCount) {
                                return REV_REF_UNMATCHED_OCSP;
                            }
                            else {
                                return REV_REF_MISMATCH_OCSP;
                            }
                        }
                    }
                }

                // A reference that no value in RevocationValues matched is accepted only when its certificate
                // carries the OCSP no-check extension, or has no CRL address and verifies.

                for (int i = 0; i < revocation_refs_der_seq.Count; i++)
                {
                    X509Certificate certToBeValidated = null;

                    if (i == 0)
                        certToBeValidated = signerCert;
                    else
                        certToBeValidated = (X509Certificate)certsFromESCXLongCertValues[i - 1];
                    System.Console.WriteLine("r=" + i + " , valIndex = " + validationObjIndexesThatAreUsed[i]);

                    // Only references that no CRL or OCSP value claimed need a further check;
                    // claimed ones hold the index of the value that matched them.
                    if (validationObjIndexesThatAreUsed[i] == -1)
                    {
                        // A non-null value means the certificate carries the extension with this
                        // identifier, and the reference is then accepted without a matching value.
                        Asn1OctetString crl_ext_val = certToBeValidated.GetExtensionValue(new DerObjectIdentifier("1.3.6.1.5.5.7.48.1.5"));

                        if (crl_ext_val == null)
                        {
                            CRLIslemleri crlIslemleri = new CRLIslemleri();
                            String crlAddress = crlIslemleri.getCRLAddressFromCert(certToBeValidated);

                            SertifikaZincirIslemleri sertifikaZincirIslemleri = new SertifikaZincirIslemleri();
                            // The certificate is verified against itself, so this is expected to
                            // hold only for a self-signed certificate.
                            int aiaCheckResult = sertifikaZincirIslemleri.verifyCertificate(certToBeValidated, certToBeValidated);

                            // A reference without a value is rejected when the certificate names a
                            // CRL address, or when it does not verify against itself.
                            if ((crlAddress != null) || (aiaCheckResult != sertifikaZincirIslemleri.SERTIFIKA_GECERLI))
                            {
                                certCNOfUnmatchedRevRef = getCommonName(certToBeValidated.SubjectDN);
                                return REV_REF_UNMATCHED_REFERENCE;
                            }
                        }
                    }
                }

                return REV_REF_OK;
            }
            catch (System.Exception exception)
            {
                System.Console.WriteLine(exception.Message);
                System.Console.WriteLine(exception.StackTrace);
                return REV_REV_CHECK_EXCEPTION;
            }
        }
    }
}
