/*
 * Checks and extends CAdES signatures held as DER byte arrays, in a partial class whose result
 * codes, messages and trusted root list (kokler) are shared with its other parts. Verification
 * parses the signature, rebuilds the signer's chain from the embedded certificate values and
 * requires its root to be byte-equal to a trusted root. It then checks the signing time, the
 * certificate and revocation references, the embedded revocation data for the chain and the
 * time-stamp authority, a live status query for the root, and finally the signature itself.
 * Archive creation hashes the signed data, obtains a time stamp, gathers OCSP or CRL data for the
 * time-stamp issuer's chain and appends the result as an archive time-stamp attribute. The getters
 * return codes and messages left in instance fields, so they are meaningful only after the
 * matching call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Utilities.Collections;
using System.Collections;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509.Store;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.Utilities;
using Org.BouncyCastle.X509.Extension;
using KontrolIslemleri;

namespace ImzaDogrulamaKutuphanesi
{
    public partial class ArsivlemeNesnesi
    {
        /// <summary>
        /// Runs the checks as a fixed sequence of gates, each returning its own
        /// ESCXLONG_DOGRULAMA_* code on failure, so later checks never run once an earlier one
        /// fails. The detail goes to escxlongDogrulamaHataMesaji and, for revocation failures, to
        /// iptalKontrolDurumuKodu. ayrikImzaOrijinalVeriDosyaAdi is read only when ayrikImza is
        /// true, for a detached signature whose signed data sits in that file.
        /// </summary>
        public int imzaESCXLongYapisiDogrula(byte[] imzaByteDizisi, bool ayrikImza, String ayrikImzaOrijinalVeriDosyaAdi)
        {
            // Only the message, exception and chain info are reset here; iptalKontrolDurumuKodu
            // and kokCevrimiciIptalKontrolSonucu keep whatever an earlier call left in them unless
            // this call overwrites them.
            escxlongDogrulamaHataMesaji = null;
            escxlongDogrulamaException = null;
            zincirDogrulamaInfo = null;

            try
            {
                CmsSignedData cmsSignedData1;
                try
                {
                    // The parsed object is not used later; the parse only decides whether the
                    // bytes have CMS structure at all.
                    cmsSignedData1 = new CmsSignedData(imzaByteDizisi);
                }
                catch (Exception e)
                {
                    escxlongDogrulamaHataMesaji = "İmza CAdES yapısında değil";
                    escxlongDogrulamaException = e;
                    return ESCXLONG_DOGRULAMA_YAPI_HATASI;
                }

                X509Certificate signerCert = DogrulamaNesnesi.getSignerCertFromSignature(imzaByteDizisi);

                if (signerCert == null)
                {
                    escxlongDogrulamaHataMesaji = "İmzada imza sahibi sertifika bulunamadı";
                    return ESCXLONG_DOGRULAMA_IMZA_SAHIBI_SERTIFIKA_BULUNAMADI;
                }

                // These are the certificate values stored in the signature itself; the chain is
                // built only from them, not from outside sources.
                ArrayList certs = getAllCertificateValuesInESCXLong(imzaByteDizisi);

                if (certs == null)
                {
                    escxlongDogrulamaHataMesaji = "İmzada sertifika zinciri değerleri bulunamadı";
                    return ESCXLONG_DOGRULAMA_YAPI_HATASI;
                }

                ArrayList issuerChain = null;
                ArrayList fullChain = null;

                SertifikaZincirIslemleri sertifikaZincirIslemleri = new SertifikaZincirIslemleri();

                // A result of 0 means the chain was built and verified; any other value ends the
                // check with the helper's own message appended.
                ZincirKontrolSonucu zincirKontrolSonucu = sertifikaZincirIslemleri.zincirDogrulaVeOlustur(signerCert, certs);

                if (zincirKontrolSonucu.dogrulamaSonucuAl() == 0)
                {
                    // The chain starts at the root and ends at the signer, so dropping the last
                    // element leaves only the issuers. For example, root R, sub CA S and signer E
                    // give fullChain [R, S, E] and issuerChain [R, S], so issuerChain[0] is the
                    // root and the last element is the signer's direct issuer.
                    fullChain = (ArrayList)zincirKontrolSonucu.kokleBaslayanZincirAl().Clone();
                    issuerChain = (ArrayList)zincirKontrolSonucu.kokleBaslayanZincirAl().Clone();
                    issuerChain.RemoveAt(issuerChain.Count - 1);
                } else
                {
                    escxlongDogrulamaHataMesaji = "İmzada sertifika zinciri bulunamadı, detay: " + zincirKontrolSonucu.dogrulamaSonucMesajiAl();
                    return ESCXLONG_DOGRULAMA_SERTIFIKA_ZINCIRI_BULUNAMADI;
                }

                Console.WriteLine("Full chain size = " + fullChain.Count);
                Console.WriteLine("Issuer chain size = " + issuerChain.Count);

                //kokun guvenilir listede olup olmadigina bak
                X509Certificate imzaSahibiKok = (X509Certificate)issuerChain[0];

                // Trust is decided by comparing full DER encodings against each entry of kokler;
                // compareByteArrays returning 0 means equal. A root with the same name but
                // different bytes is not accepted.
                Byte[] imzaSahibiKokBytelari = imzaSahibiKok.GetEncoded();
                bool bulundu = false;
                for (int i = 0; i < kokler.Count; i++)
                {
                    Byte[] eshsKokBytelari = ((X509Certificate)kokler[i]).GetEncoded();

                    if (compareByteArrays(imzaSahibiKokBytelari, eshsKokBytelari) == 0)
                    {
                        bulundu = true;
                        break;
                    }
                }

                if (!bulundu)
                {
                    escxlongDogrulamaHataMesaji = "İmza sahibi sertifikayı doğrulayan zincirin kök sertifikası verilen güvenilir listede değil";
                    return ESCXLONG_DOGRULAMA_KOK_GUVENILIR_LISTEDE_DEGIL;
                }

                //zaman damgasini al
                ZamanDamgasiNesnesi zn = new ZamanDamgasiNesnesi();
                ZamanDamgasiBilgileri zdBilgi = null;

                // The signature time stamp gives the trusted signing time used by every later
                // validity and revocation check. If it cannot be read, the exception lands in the
                // outer catch and the call returns the generic error code.
                zdBilgi = zn.imzaZamanDamgasiBilgisiAl(imzaByteDizisi);

                DateTime zaman = zdBilgi.getZaman();

                X509Certificate tsa = zdBilgi.getZamanDamgasiSertifikasi(); //just for further use

                //check the signing time
                if (signerCert.NotBefore.CompareTo(zaman) > 0 || signerCert.NotAfter.CompareTo(zaman) < 0)
                {
                    escxlongDogrulamaHataMesaji = "İmza zamanı, imza sahibi sertifikanın geçerlilik süresinin dışında";
                    return ESCXLONG_DOGRULAMA_IMZA_ZAMANI_SERTIFIKA_GECERLILIK_SURESININ_DISINDA;
                }

                //check the references
                int referansKontrolu = checkCertificateReferencesInESCXLong(imzaByteDizisi);

                if (referansKontrolu != CERT_REF_OK)
                {
                    if (referansKontrolu == CERT_REF_ATTRIBUTE_NOT_FOUND)
                    {
                        escxlongDogrulamaHataMesaji = "İmza yapısında sertifika referansları bulunamadı";
                    } else if (referansKontrolu == CERT_REF_HASH_ERROR)
                    {
                        escxlongDogrulamaHataMesaji = "Sertifika referansı hatalı sertifika: " + unmatchedCertCNInEscxlong;
                    } else if (referansKontrolu == CERT_REF_UNMATCHED_CERT)
                    {
                        escxlongDogrulamaHataMesaji = "Sertifika referansı bulunamayan sertifika: " + unmatchedCertCNInEscxlong;
                    } else if (referansKontrolu == CERT_REF_CHECK_EXCEPTION)
                    {
                        escxlongDogrulamaHataMesaji = "Sertifika referansları doğrulama işleminde hata oluştu";
                    } else if (referansKontrolu == CERT_REF_COUNT_MORE_THAN_VAL_COUNT)
                    {
                        escxlongDogrulamaHataMesaji = "Sertifika referans sayısı sertifika değer sayısından fazla";
                    }
                    return ESCXLONG_DOGRULAMA_SERTIFIKA_ZINCIRI_REFERANSLARI_GECERSIZ;
                }

                // Both REV_REF_OK and REV_REF_COUNT_MORE_THAN_VAL_COUNT let the check continue;
                // every other value falls to the message branches after this block and returns the
                // revocation-reference code.
                int revocationReferansKontrolu = checkRevocationReferencesInESCXLong(imzaByteDizisi, signerCert, certs);

                if (revocationReferansKontrolu == REV_REF_OK || revocationReferansKontrolu == REV_REF_COUNT_MORE_THAN_VAL_COUNT)
                {
                    //check signer cert status
                    //signer sertifikas iptal edilmis mi
                    int iptalSonucu = checkRevocationOfCertInESCXLong(imzaByteDizisi, signerCert, (X509Certificate)issuerChain[issuerChain.Count - 1], certs, zaman);

                    if (iptalSonucu == OCSP_SERTIFIKA_GECERLI || iptalSonucu == CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI)
                    {
                        //ara sertifikalar iptal edilmis mi
                        for (int i = issuerChain.Count - 1; i >= 0; i--)
                        {
                            X509Certificate currCert = (X509Certificate)issuerChain[i];
                            X509Certificate issuerCert;
                            if (i > 0)
                            {
                                issuerCert = (X509Certificate)issuerChain[i - 1];
                            }
                            else
                            {
                                issuerCert = currCert;
                            }

                            int iptalCheck = checkRevocationOfCertInESCXLong(imzaByteDizisi, currCert, issuerCert, certs, zaman);

                            //zinciri doğrulayan sertifikanın kontrol sonucu her halükarda iptal edilmemiş olmalı
                            if (i == 0 && iptalCheck == IPTAL_KAYDI_BULUNAMADI)
                            {
                                //burada durmamalı
                            } else if (iptalCheck != OCSP_SERTIFIKA_GECERLI && iptalCheck != CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI)
                            {
                                iptalKontrolDurumuKodu = iptalCheck;
                                escxlongDogrulamaHataMesaji = getMessageForRevocationCheckResult(iptalCheck, currCert);
                                return ESCXLONG_DOGRULAMA_SERTIFIKA_ZINCIRINDE_GECERSIZ_SERTIFIKA;
                            }
                        }

                        //kok sertifikanin durumunu gercek zamanli olarak kontrol et
                        OCSPIslemleri ocspIslemleri = new OCSPIslemleri();
                        ocspIslemleri.eshsSertifikaListesiYukle(kokler);

                        // Unlike the embedded checks above, this queries the root's current status
                        // online, with the root as its own issuer and the time-stamp time as
                        // reference.
                        int ocspResponse = ocspIslemleri.sertifikaOCSPSorgusuYap(imzaSahibiKok, imzaSahibiKok, zaman);

                        // When no OCSP address exists or no connection can be made, the root falls
                        // back to a CRL check; a CRL "valid" result or result code 121 lets the
                        // check go on.
                        if (ocspResponse == OCSP_ADRESI_BULUNAMADI || ocspResponse == OCSP_BAGLANTISI_KURULAMADI) //sertifikada ocsp bilgisi yoksa ocsp sorgulanamaz
                        {
                            CRLIslemleri crlIslemleri = new CRLIslemleri();
                            int crlResponse = crlIslemleri.sertifikaCrlKontroluYap(imzaSahibiKok, imzaSahibiKok, zaman);

                            if (crlResponse != CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI && crlResponse != 121)
                            {
                                // kokCevrimiciIptalKontrolSonucu is written only when the live
                                // root check fails, so after a passing call it still holds any
                                // earlier value.
                                kokCevrimiciIptalKontrolSonucu = crlResponse;
                                iptalKontrolDurumuKodu = crlResponse;
                                escxlongDogrulamaHataMesaji = getMessageForRevocationCheckResult(crlResponse, imzaSahibiKok);
                                return ESCXLONG_DOGRULAMA_SERTIFIKA_ZINCIRINDE_GECERSIZ_SERTIFIKA;
                            }
                        } else if (ocspResponse != OCSP_SERTIFIKA_GECERLI) {
                            kokCevrimiciIptalKontrolSonucu = ocspResponse;
                            iptalKontrolDurumuKodu = ocspResponse;
                            escxlongDogrulamaHataMesaji = getMessageForRevocationCheckResult(ocspResponse, imzaSahibiKok);
                            return ESCXLONG_DOGRULAMA_SERTIFIKA_ZINCIRINDE_GECERSIZ_SERTIFIKA;
                        }

                        //tsa sertifikasinin durumunu kontrol et
                        ArrayList tsaIssuerChain = sortIssuerChain(tsa, certs);

                        if (tsaIssuerChain != null)
                        {
                            // The last element of the sorted chain is used as the TSA
                            // certificate's issuer for the revocation lookup. On failure only
                            // iptalKontrolDurumuKodu is set; the message stays null.
                            X509Certificate tsaIssuerRootCert = (X509Certificate)tsaIssuerChain[tsaIssuerChain.Count - 1];
                            int iptalCheck = checkRevocationOfCertInESCXLong(imzaByteDizisi, tsa, tsaIssuerRootCert, certs, zaman);

                            if (iptalCheck != OCSP_SERTIFIKA_GECERLI && iptalCheck != CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI)
                            {
                                iptalKontrolDurumuKodu = iptalCheck;
                                return ESCXLONG_DOGRULAMA_ZAMAN_DAMGASI_SERTIFIKA_DURUMU_GECERSIZ;
                            }
                        }

                        //dogrulama islemini baslat
                        //eski kokleri temizle
                        DogrulamaNesnesi.yuklenmisKokleriTemizle();
                        for (int i = 0; i < issuerChain.Count; i ++)
                        {
                            DogrulamaNesnesi.kokAltKokSertifikaYukle((X509Certificate)issuerChain[i]);
                        }

                        SonucBilgileri sb = null;

                        if (ayrikImza)
                        {
                            // A detached signature is checked against the bytes of the named file;
                            // an attached one is checked against its own content.
                            sb = DogrulamaNesnesi.dosyaImzasiDogrula(imzaByteDizisi, ayrikImzaOrijinalVeriDosyaAdi);
                        }
                        else
                        {
                            sb = DogrulamaNesnesi.imzaDogrula(imzaByteDizisi);
                        }

                        // The four known verifier results map one-to-one to ESCXLONG codes; any
                        // other result is reported as a processing error.
                        if (sb.getImzaDogrulamaSonucu() == DogrulamaNesnesi.IMZA_GECERLI)
                        {
                            return ESCXLONG_DOGRULAMA_GECERLI;
                        } else if (sb.getImzaDogrulamaSonucu() == DogrulamaNesnesi.IMZA_GECERSIZ)
                        {
                            return ESCXLONG_DOGRULAMA_IMZA_GECERSIZ;
                        } else if (sb.getImzaDogrulamaSonucu() == DogrulamaNesnesi.IMZA_DOGRULAMA_ISLEMINDE_HATA_OLUSTU)
                        {
                            return ESCXLONG_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
                        } else if (sb.getImzaDogrulamaSonucu() == DogrulamaNesnesi.IMZA_OZET_ALGORITMASI_DESTEKLENMIYOR)
                        {
                            return ESCXLONG_DOGRULAMA_IMZA_OZET_ALGORITMASI_DESTEKLENMIYOR;
                        } else
                        {
                            return ESCXLONG_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
                        }
                    } else {
                        iptalKontrolDurumuKodu = iptalSonucu;
                        escxlongDogrulamaHataMesaji = getMessageForRevocationCheckResult(iptalSonucu, signerCert);
                        return ESCXLONG_DOGRULAMA_IMZA_SAHIBI_SERTIFIKA_DURUMU_GECERSIZ;
                    }
                } else if (revocationReferansKontrolu == REV_VALS_ATTRIBUTE_NOT_FOUND)
                {
                    escxlongDogrulamaHataMesaji = "İptal bilgisi değerleri bulunamadı";
                } else if (revocationReferansKontrolu == REV_VAL_EMPTY)
                {
                    escxlongDogrulamaHataMesaji = "İptal bilgisi değerleri bulunamadı";
                } else if (revocationReferansKontrolu == REV_REF_ATTRIBUTE_NOT_FOUND)
                {
                    escxlongDogrulamaHataMesaji = "İptal bilgisi referansları bulunamadı";
                } else if (revocationReferansKontrolu == REV_REF_MISMATCH_CRL)
                {
                    escxlongDogrulamaHataMesaji = getCommonName(referansKontrolundeUnmatchedCrl.Issuer) + " tarafından imzalanan SİL için referans hatalı";
                } else if (revocationReferansKontrolu == REV_REF_UNMATCHED_CRL)
                {
                    escxlongDogrulamaHataMesaji = getCommonName(referansKontrolundeUnmatchedCrl.Issuer) + " tarafından imzalanan SİL için referans bulunamadı";
                } else if (revocationReferansKontrolu == REV_REF_MISMATCH_OCSP)
                {
                    // The bad OCSP response is matched to a chain certificate only to name it in
                    // the message; without a match a generic message is used.
                    X509Certificate badOcspIssuer = findCertificateMatchingGivenBasicOCSPResp(referansKontrolundeUnmatchedOcspResp, fullChain);
                    if (badOcspIssuer != null)
                    {
                        escxlongDogrulamaHataMesaji = getCommonName(badOcspIssuer.SubjectDN) + " isimli sertifika için verilen OCSP cevabı referansı hatalı";
                    } else
                    {
                        escxlongDogrulamaHataMesaji = "OCSP cevabı referansı hatalı";
                    }
                } else if (revocationReferansKontrolu == REV_REF_UNMATCHED_OCSP)
                {
                    X509Certificate badOcspIssuer = findCertificateMatchingGivenBasicOCSPResp(referansKontrolundeUnmatchedOcspResp, fullChain);
                    if (badOcspIssuer != null)
                    {
                        escxlongDogrulamaHataMesaji = getCommonName(badOcspIssuer.SubjectDN) + " isimli sertifika için verilen OCSP cevabı referansı bulunamadı";
                    } else
                    {
                        escxlongDogrulamaHataMesaji = "OCSP cevabı referansı bulunamadı";
                    }
                } else if (revocationReferansKontrolu == REV_REF_UNMATCHED_REFERENCE)
                {
                    escxlongDogrulamaHataMesaji = certCNOfUnmatchedRevRef + " isimli sertifika için iptal kontrolü bilgisi bulunamadı";
                } else if (revocationReferansKontrolu == REV_REV_CHECK_EXCEPTION)
                {
                    escxlongDogrulamaHataMesaji = "İptal bilgisi referansları kontrolü sırasında hata oluştu";
                }

                // Every revocation-reference failure above only sets the message and ends here
                // with one shared code.
                return ESCXLONG_DOGRULAMA_IPTAL_BILGI_REFERANSLARI_GECERSIZ;
            }
            catch (Exception e)
            {
                // Unexpected exceptions anywhere in the checks are printed and not stored in
                // escxlongDogrulamaException, which only the structure-parse failure fills.
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
            }

            return ESCXLONG_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
        }

        /// <summary>
        /// Holds the message from the last imzaESCXLongYapisiDogrula call; null when it passed or
        /// when the failing branch set no message.
        /// </summary>
        public String escxLongDogrulamaHataMesajiAl()
        {
            return escxlongDogrulamaHataMesaji;
        }

        /// <summary>
        /// Holds the OCSP or CRL result code behind the last revocation failure found during
        /// verification.
        /// </summary>
        public int iptalKontrolDurumKoduAl()
        {
            return iptalKontrolDurumuKodu;
        }

        /// <summary>
        /// Holds the result of the live root OCSP or CRL query, written only when that query
        /// failed.
        /// </summary>
        public int escxlongKokCevrimiciIptalKontroluHataKoduAl()
        {
            return kokCevrimiciIptalKontrolSonucu;
        }

        /// <summary>
        /// Returns a new DER-encoded CMS ContentInfo with an archive time-stamp attribute added to
        /// the first signer's unsigned attributes, or null on failure with the reason in
        /// arsivlemeHataKodu or escxLongHataKodu. The time-stamp server address and credentials are
        /// passed through to the time-stamp request unchanged.
        /// </summary>
        public byte[] imzaArsivYapisiOlustur(byte[] imzaByteDizisi, bool ayrikImza, String ayrikImzaOrijinalVeriDosyasi, String zdSunucuAdresi, String zdKullanici, String zdParola)
        {
            try
            {
                CmsSignedData cmsSignedData = null;

                try
                {
                    cmsSignedData = new CmsSignedData(imzaByteDizisi);
                }
                catch (Exception e)
                {
                    arsivlemeHataKodu = ARSIV_OLUSTURULMADI_VERI_YAPISI_HATALI;
                    return null;
                }

                ContentInfo contentInfo = cmsSignedData.ContentInfo;
                Asn1InputStream ais1 = new Asn1InputStream(contentInfo.Content.GetDerEncoded());
                Asn1Sequence seq1 = (Asn1Sequence)ais1.ReadObject();

                // Only the first SignerInfo is processed, and the rebuilt SignedData at the end
                // carries only that one signer.
                SignedData signedData = SignedData.GetInstance(seq1);
                DerSequence signerInfoSeq = (DerSequence)signedData.SignerInfos[0];
                SignerInfo signerInfo = new SignerInfo(signerInfoSeq);

                // One digest accumulates every part in a fixed order: encapsulated content info,
                // detached file content, certificates, CRLs, then the SignerInfo fields. The same
                // algorithm is then set on the time-stamp request, so both must use
                // tsReqHashAlgorithm.
                var digest = getDigestObject(tsReqHashAlgorithm);

                // The DER encoding of the whole EncapsulatedContentInfo is hashed, tag and length
                // included, not only the content octets.
                byte[] digestedContent = signedData.EncapContentInfo.GetDerEncoded();
                long hashedLength = digestedContent.Length;
                digest.BlockUpdate(digestedContent, 0, digestedContent.Length);

                if (ayrikImza)
                {
                    //add the content to be signed
                    byte[] buffer1 = new byte[10 * 1024];
                    FileStream fs = new FileStream(ayrikImzaOrijinalVeriDosyasi, FileMode.Open, FileAccess.Read);
                    int len = fs.Read(buffer1, 0, buffer1.Length);
                    while (len > 0)
                    {
                        digest.BlockUpdate(buffer1, 0, len);
                        len = fs.Read(buffer1, 0, buffer1.Length);
                    }
                    fs.Close();
                }

                //add the certificates
                Byte[] derCerts = null;
                if (signedData.Certificates != null && signedData.Certificates.Count > 0)
                {
                    // GetDerEncoded yields a universal SET; replacing the first byte with 0xA0
                    // gives the context-specific [0] tag that the certificates field carries
                    // inside SignedData, so the hash matches the field as encoded there.
                    derCerts = signedData.Certificates.GetDerEncoded();
                    derCerts[0] = 0xA0;
                    hashedLength += derCerts.Length;
                    digest.BlockUpdate(derCerts, 0, derCerts.Length);
                }

                //add the CRLs
                Byte[] derCrls = null;
                if (signedData.CRLs != null && signedData.CRLs.Count > 0)
                {
                    derCrls = signedData.CRLs.GetDerEncoded();
                    // Same retagging as for certificates, using [1] (0xA1), the tag of the crls
                    // field in SignedData.
                    derCrls[0] = 0xA1;
                    hashedLength += derCrls.Length;
                    digest.BlockUpdate(derCrls, 0, derCrls.Length);
                }
                
                //beginning of the array is signerInfo object as a sequence
                Asn1InputStream ais2 = new Asn1InputStream(signerInfo.GetDerEncoded());
                Asn1Sequence signerInfoAsn1Sequence = (Asn1Sequence)ais2.ReadObject();

                ArrayList attributes = new ArrayList();
                int totalAttrLen = 0;
                // Each SignerInfo field is hashed in its own DER form, except the last, which is
                // treated as the unsigned attributes. That set is reordered by lexOrder and
                // retagged with 0xA1 ([1]) before hashing. If the last field is something else,
                // the hash covers the wrong bytes.
                for (int i = 0; i < signerInfoAsn1Sequence.Count; i++)
                {
                    Byte[] attr = null;
                    //burada baktığı index veri yapısı ile alakalı, imzalayan sertifikaya göre değişebilir
                    if (i == signerInfoAsn1Sequence.Count - 1)
                    {
                        Byte[] derUnauthenticatedAttributeBytes = signerInfo.UnauthenticatedAttributes.GetDerEncoded();
                        Asn1InputStream asnDerIp = new Asn1InputStream(derUnauthenticatedAttributeBytes);
                        DerSet unauthJustAttSet = (DerSet)asnDerIp.ReadObject();
                        DerSet attSet2 = lexOrder(unauthJustAttSet);
                        attr = attSet2.GetDerEncoded();
                        attr[0] = 0xA1;
                    } else
                    {
                        attr = signerInfoAsn1Sequence[i].GetDerEncoded();
                    }
                    totalAttrLen += attr.Length;
                    attributes.Add(attr);
                }

                // The field encodings are joined in their original order into one buffer so they
                // enter the digest as one contiguous block after the CRLs.
                byte[] attrBuf = new byte[totalAttrLen];
                int writtenLen = 0;
                for (int i = 0; i < attributes.Count; i++)
                {
                    System.Array.Copy((byte[])attributes[i], 0, attrBuf, writtenLen, ((byte[])attributes[i]).Length);
                    writtenLen += ((byte[])attributes[i]).Length;
                }
                
                hashedLength += attrBuf.Length;
                digest.BlockUpdate(attrBuf, 0, attrBuf.Length);

                //Dikkat: block update cagrilsa sira nasil basildiysa DoFinal de oyle cagrilmali
                  
                //First block update and then do final

                byte[] hash = new byte[digest.GetDigestSize()];
                // DoFinal must come after every BlockUpdate; the result is the hash sent to the
                // time-stamp server as a ready-made digest.
                digest.DoFinal(hash, 0);

                //Zaman damgasını al
                ZamanDamgasiNesnesi zn = new ZamanDamgasiNesnesi();
                zn.zamanDamgasiIcinOzetAlgoritmasiBelirle(tsReqHashAlgorithm);

                Byte[] zamanDamgasiBytelari = zn.zamanDamgasiOlusturHazirOzetKullan(tsReqHashAlgorithm, hash, zdSunucuAdresi, zdKullanici, zdParola);
                
                X509Certificate zdCertificate = zn.zamanDamgasindanSertifikaOku(zamanDamgasiBytelari);

                // The TSA chain is built from the trusted roots kokler, not from the signature's
                // certificates; no chain means the trusted list cannot cover this TSA.
                ArrayList fullChain = sortIssuerChain(zdCertificate, kokler);

                if (fullChain == null)
                {
                    arsivlemeHataKodu = ARSIV_OLUSTURULMADI_ESHS_SERTIFIKA_LISTESI_GECERSIZ;
                    return null;
                }

                // chainCertsTsa is the TSA certificate followed by its issuers in reverse order.
                // With fullChain [R, S] it becomes [tsa, S, R], so each certificate is followed by
                // its issuer; chainCertsSigner is the same list without the TSA certificate.
                ArrayList chainCertsTsa = new ArrayList();
                chainCertsTsa.Add(zdCertificate);
                for (int i = fullChain.Count - 1; i >= 0; i--)
                {
                    chainCertsTsa.Add(fullChain[i]);
                }

                ArrayList chainCertsSigner = new ArrayList();
                for (int i = fullChain.Count - 1; i >= 0; i--)
                {
                    chainCertsSigner.Add(fullChain[i]);
                }

                //CADES-C yapısını oluşurtup future-proof CAdES-X variable order archive timestamp oluştur
                OCSPIslemleri ocspIslemleri = new OCSPIslemleri();
                ocspIslemleri.eshsSertifikaListesiYukle(kokler);

                ArrayList revInfos = new ArrayList();

                // The loop stops one short of the end, so each certificate is checked against the
                // next one and the last certificate, R in the example, is never checked itself.
                // For [tsa, S, R] the pairs are (tsa, S) and (S, R).
                for (int i = 0; i < chainCertsTsa.Count - 1; i++)
                {
                    X509Certificate cert = (X509Certificate)chainCertsTsa[i];
                    X509Certificate nextCert = (X509Certificate)chainCertsTsa[i + 1];

                    // The full OCSP response is kept because it is embedded later as revocation
                    // evidence; sonIslemSonucuAl gives the status decoded from this same query.
                    byte[] ocspResponse = ocspIslemleri.sertifikaOCSPSorgusuYapTumCevabiVer(cert, nextCert);

                    if (ocspIslemleri.sonIslemSonucuAl() == OCSP_SERTIFIKA_GECERLI)
                    {
                        // The first argument tags the entry kind: 1 for an OCSP response, 2 for a
                        // CRL.
                        OCSPResponseOrCRL orcOCSP = new OCSPResponseOrCRL(1, ocspResponse); //1 - OCSP - 2 - CRL
                        revInfos.Add(orcOCSP);

                        X509Certificate ocspCertificate = ocspIslemleri.ocspCevabindanCevapSertifikasiOku(ocspResponse);

                        //OCSP, qualified status yahut SCVP response'unda chain du nocheck extension bulunmuyor ise crl check yap
                        Asn1OctetString noCheckExtension = ocspCertificate.GetExtensionValue(new DerObjectIdentifier("1.3.6.1.5.5.7.48.1.5"));

                        if (noCheckExtension == null)
                        {
                            CRLIslemleri crlIslemleri = new CRLIslemleri();

                            X509Certificate ocspRootCert = null;
                            // The responder's issuer must be one of the trusted roots; the loop
                            // does not break, so if several match, the last one in kokler wins.
                            for (int j = 0; j < kokler.Count; j ++)
                            {
                                if (DogrulamaNesnesi.isDirectIssuer(ocspCertificate, (X509Certificate)kokler[j]))
                                {
                                    ocspRootCert = (X509Certificate)kokler[j];
                                }
                            }

                            if (ocspRootCert == null)
                            {
                                // These OCSP and CRL failures write escxLongHataKodu (and
                                // ocspHataKodu for a revoked or unknown status) instead of
                                // arsivlemeHataKodu.
                                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_OCSP_SORGU_SONUCU_OLUMSUZ;
                                return null;
                            }

                            int crlResult = crlIslemleri.sertifikaCrlKontroluYap(ocspCertificate, ocspRootCert);

                            if (crlResult == CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI)
                            {
                                //add the CRL to be used with the OCSP
                                OCSPResponseOrCRL orcCRLOCSP = new OCSPResponseOrCRL(2, crlIslemleri.sonKontroldenCrlAl());
                                revInfos.Add(orcCRLOCSP);
                            } else if (crlResult == CRL_KONTROLU_YAPILAMAZ_SERTIFIKADA_ADRES_BULUNAMADI || crlResult == CRL_DOSYA_OKUNAMADI)
                            {
                                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_OCSP_VE_CRL_SORGUSU_YAPILAMADI;
                                return null;
                            } else
                            {
                                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_CRL_SORGU_SONUCU_OLUMSUZ;
                                return null;
                            }
                        }
                    } else if (ocspIslemleri.sonIslemSonucuAl() == OCSP_SERTIFIKA_IPTAL_EDILMIS || ocspIslemleri.sonIslemSonucuAl() == OCSP_SERTIFIKA_BILINMIYOR)
                    {
                        escxLongHataKodu = ESCXLONG_OLUSTURULMADI_OCSP_SORGU_SONUCU_OLUMSUZ;
                        ocspHataKodu = ocspIslemleri.sonIslemSonucuAl();
                        return null;
                    } else 
                    {
                        //OCSP yapılamadı, CRL sorgula
                        CRLIslemleri crlIslemleri = new CRLIslemleri();
                        // When OCSP gives neither a valid, revoked nor unknown status, a CRL check
                        // is made against the same issuer. Result code 121 adds no evidence and is
                        // not an error, so the loop simply moves on.
                        int crlResult = crlIslemleri.sertifikaCrlKontroluYap(cert, nextCert);

                        if (crlResult == CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI)
                        {
                            //add the CRL to be used with the OCSP
                            Byte[] sonKullanilanCrlBytelari = crlIslemleri.sonKontroldenCrlAl();
                            OCSPResponseOrCRL orcCRLOCSP = new OCSPResponseOrCRL(2, sonKullanilanCrlBytelari);
                            revInfos.Add(orcCRLOCSP);
                        } else if (crlResult != 121)
                        {
                            if (crlResult == CRL_KONTROLU_YAPILAMAZ_SERTIFIKADA_ADRES_BULUNAMADI || crlResult == CRL_DOSYA_OKUNAMADI)
                            {
                                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_OCSP_VE_CRL_SORGUSU_YAPILAMADI;
                                return null;
                            } else
                            {
                                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_CRL_SORGU_SONUCU_OLUMSUZ;
                                return null;
                            }
                        }
                    }
                }

                // The time stamp response bytes are parsed down to the first SignerInfo of the
                // token so that chain certificates and revocation data can be attached to it.
                Asn1InputStream ais3 = new Asn1InputStream(zamanDamgasiBytelari);
                Asn1Sequence seq3 = (Asn1Sequence)ais3.ReadObject();
                ContentInfo zamanDamgasiContentInfo = ContentInfo.GetInstance(seq3);
                Asn1InputStream ais4 = new Asn1InputStream(zamanDamgasiContentInfo.Content.GetDerEncoded());
                Asn1Sequence seq4 = (Asn1Sequence)ais4.ReadObject();
                SignedData zamanDamgasiSignedData = SignedData.GetInstance(seq4);
                DerSequence zamanDamgasiSignerInfoSeq = (DerSequence)zamanDamgasiSignedData.SignerInfos[0];
                SignerInfo zamanDamgasiSignerInfo = new SignerInfo(zamanDamgasiSignerInfoSeq);


                // The updated SignerInfo carries the TSA chain and the collected OCSP or CRL
                // entries; null from the helper ends the call with a processing error.
                SignerInfo zamanDamgasiSignerInfoESCXLong = updateSignerInfoForESCXLong(zamanDamgasiSignerInfo, zdCertificate, chainCertsSigner, revInfos);

                if (zamanDamgasiSignerInfoESCXLong == null)
                {
                    arsivlemeHataKodu = ARSIV_OLUSTURULMADI_ISLEM_SIRASINDA_HATA;
                    return null;
                }

                // The token is rebuilt with its original digest algorithms, content, certificates
                // and CRLs; only the SignerInfo set is replaced.
                var zamanDamgasiSignedDataESCXLong = new SignedData(zamanDamgasiSignedData.DigestAlgorithms,
                zamanDamgasiSignedData.EncapContentInfo,
                zamanDamgasiSignedData.Certificates,
                zamanDamgasiSignedData.CRLs,
                new DerSet(zamanDamgasiSignerInfoESCXLong));

                var arsivZamanDamgasiContentInfo = new ContentInfo(zamanDamgasiContentInfo.ContentType, zamanDamgasiSignedDataESCXLong);

                // The rebuilt token becomes the single value of an attribute with the archive
                // time-stamp v2 identifier.
                var cmsAttrs1SeqIdentifier = new DerObjectIdentifier(ARCHIVE_TIMESTAMP_V2_ATTRIBUTE_OBJ_ID);
                var cmsAttrs1SeqValue = new DerSet(arsivZamanDamgasiContentInfo);

                Org.BouncyCastle.Asn1.Cms.Attribute archiveTsAttr = new Org.BouncyCastle.Asn1.Cms.Attribute(cmsAttrs1SeqIdentifier, cmsAttrs1SeqValue);

                // The existing unsigned attributes are copied into an array one slot larger and
                // the new attribute placed last. If the signer has no unsigned attributes, this
                // step throws and the catch returns null with
                // ARSIV_OLUSTURULMADI_ISLEM_SIRASINDA_HATA.
                DerSet uattr = (DerSet)signerInfo.UnauthenticatedAttributes;

                var attrIndex = 0;
                Asn1Encodable[] atArray = new Asn1Encodable[uattr.Count + 1];
                IEnumerator iter2 = uattr.GetEnumerator();
                while (iter2.MoveNext())
                {
                    DerSequence s = (DerSequence)iter2.Current;
                    atArray[attrIndex] = s;
                    attrIndex++;
                }

                atArray[uattr.Count] = archiveTsAttr;

                Asn1Set unauthenticatedAttributesWithArchiveTimestamp = new DerSet(atArray);

                // Signed attributes and the signature value are reused unchanged, so adding the
                // archive time stamp leaves the original signature verifiable.
                SignerInfo signerInfoWithArchiveTimestamp = new SignerInfo(signerInfo.SignerID,
                        signerInfo.DigestAlgorithm, signerInfo.AuthenticatedAttributes,
                        signerInfo.DigestEncryptionAlgorithm, signerInfo.EncryptedDigest,
                        unauthenticatedAttributesWithArchiveTimestamp);

                var signedDataWithArchiveTimestamp = new SignedData(signedData.DigestAlgorithms,
                signedData.EncapContentInfo,
                signedData.Certificates,
                signedData.CRLs,
                new DerSet(signerInfoWithArchiveTimestamp));

                var contentInfoWithArchiveTimestamp = new ContentInfo(contentInfo.ContentType, signedDataWithArchiveTimestamp);

                // Exceptions at any step set ARSIV_OLUSTURULMADI_ISLEM_SIRASINDA_HATA, unless an
                // earlier branch already returned with a more specific code.
                return contentInfoWithArchiveTimestamp.GetDerEncoded();
            } catch (Exception e)
            {
                arsivlemeHataKodu = ARSIV_OLUSTURULMADI_ISLEM_SIRASINDA_HATA;
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }
        

        /// <summary>
        /// Reports only arsivlemeHataKodu; the OCSP and CRL failures of archive creation are
        /// recorded in escxLongHataKodu instead.
        /// </summary>
        public int arsivOlusturmaHataKoduAl()
        {
            return arsivlemeHataKodu;
        }

        /// <summary>
        /// Returns -1 when getArchiveTsTokens returns null, so callers can tell that case apart
        /// from a signature with zero archive time stamps.
        /// </summary>
        public int arsivZamanDamgasiSayisiAl(byte[] imzaByteDizisi)
        {
            ArrayList archiveTimestamps = getArchiveTsTokens(imzaByteDizisi);

            if (archiveTimestamps == null)
            {
                return -1;
            }

            return archiveTimestamps.Count;
        }

        /// <summary>
        /// The index is zero-based into the list from getArchiveTsTokens; out-of-range indexes
        /// return null. A null list throws on Count and also ends in the catch returning null.
        /// </summary>
        public ZamanDamgasiBilgileri arsivZamanDamgasiBilgileriAl(byte[] imzaByteDizisi, int arsivIndeksi)
        {
            try
            {
                ArrayList archiveTimestamps = getArchiveTsTokens(imzaByteDizisi);

                if (arsivIndeksi < 0 || arsivIndeksi >= archiveTimestamps.Count)
                {
                    return null;
                }

                ContentInfo archiveContentInfo = (ContentInfo)archiveTimestamps[arsivIndeksi];

                ZamanDamgasiNesnesi zn = new ZamanDamgasiNesnesi();

                X509Certificate zaCert = zn.zamanDamgasindanSertifikaOku(archiveContentInfo.GetDerEncoded());

                // The authority name is the first CN value of the time-stamp certificate's
                // subject; a subject without CN throws and the call returns null.
                String taCN = (String)zaCert.SubjectDN.GetValues(Org.BouncyCastle.Asn1.X509.X509Name.CN)[0];

                //TimestampTime
                var zaToken = new TimeStampToken(archiveContentInfo);
                // GenTime is the time written into the token by the time-stamp authority, returned
                // together with the name and certificate.
                DateTime ns = zaToken.TimeStampInfo.GenTime;

                ZamanDamgasiBilgileri zdBilgileri= new ZamanDamgasiBilgileri(taCN, ns, zaCert);
                return zdBilgileri;
            } catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }
    }
}
