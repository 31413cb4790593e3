/*
 * Handles archive timestamp tokens stored in a CMS signature. It reads a chosen token's digest
 * algorithm and the expiry of its TSA certificate. It decides from settable limits (unwanted
 * digest OIDs, minimum key length, day margin) whether a new archive timestamp is needed. It
 * verifies a token by rebuilding its message imprint from the SignedData parts and then checking
 * the TSA chain by OCSP, falling back to CRL. The setters must run before arsivlemeGereklimi for
 * their limits to apply. arsivZamanDamgasiDogrula writes zincirDogrulamaHataKodu and
 * zincirDogrulamaInfo, which the two getters return.
 */
using System;
using System.Collections;
using System.Numerics;
using System.Collections.Generic;
using System.IO;
using KontrolIslemleri;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.Cms;

namespace ImzaDogrulamaKutuphanesi
{
    public partial class ArsivlemeNesnesi
    {
        #region internal class methods

        /// <summary>
        /// Returns the digest algorithm identifier that
        /// DogrulamaNesnesi.zamanDamgasiOzetAlgoritmasiAl reports for the archive token at
        /// arsivIndeksi. It returns null when the index is outside the token list or when any step
        /// throws. A null token list also ends as null, because reading its Count throws and the
        /// catch below handles that.
        /// </summary>
        public String arsivZamanDamgasiAlgoritmasiAl(byte[] imzaByteDizisi, int arsivIndeksi)
        {
            try
            {
                ArrayList tokenList = getArchiveTsTokens(imzaByteDizisi);
                if (arsivIndeksi < 0 || arsivIndeksi >= tokenList.Count)
                    return null;
                if (arsivIndeksi < 0 || arsivIndeksi >= tokenList.Count)
                    return null;
                ContentInfo token = (ContentInfo)tokenList[arsivIndeksi];
                byte[] ocspBytes = token.GetDerEncoded();
                return DogrulamaNesnesi.zamanDamgasiOzetAlgoritmasiAl(ocspBytes);
            }
            catch (Exception e)
            {
                // Errors are written only to the console, so the caller sees nothing but the null
                // result.
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /*
         * Arsiv zaman damgasinda kullanilan sertifikanin gecerlilik tarihi getirilir.
         * Saati date formatinda dondurur. Arsiv zaman damgasi degilse ya da hatali bir zaman damgasiysa
         * minimum date (01.01.0001) degerini dondurur.
         * 
         * imzaByteDizisi: imzanin byte dizisi
         * arsivIndeksi: zaman damgasinin arsiv tokenlari indeksi
         * */

        public DateTime arsivZamanDamgasiSertifikaBitisTarihiAl(byte[] imzaByteDizisi, int arsivIndeksi)
        {
            try
            {
                // A token whose info is readable but whose certificate is null makes the NotAfter
                // read throw, which also ends in DateTime.MinValue through the catch.
                ZamanDamgasiBilgileri zd = arsivZamanDamgasiBilgileriAl(imzaByteDizisi, arsivIndeksi);
                if(zd != null)
                    return zd.getZamanDamgasiSertifikasi().NotAfter;
                else
                    return DateTime.MinValue;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return DateTime.MinValue;
            }
        }

        /// <summary>
        /// Adds a digest algorithm OID that arsivlemeGereklimi treats as a reason to archive. The
        /// list is created on first use, so until this is called the field stays null and both OID
        /// checks there are skipped. Adding the same OID twice is harmless, because the list is
        /// only queried with Contains.
        /// </summary>
        public void arsivIstenmeyenOzetAlgoritmasiEkle(String algoritmaOID)
        {
            if (istenmeyenOzetAlgoritmalari == null)
                istenmeyenOzetAlgoritmalari = new ArrayList();
            istenmeyenOzetAlgoritmalari.Add(algoritmaOID);
        }

        /// <summary>
        /// Sets the key-length threshold for arsivlemeGereklimi. Only a TSA key strictly shorter
        /// than this value triggers archiving. Example: with a threshold of 2048, a 2048-bit key
        /// passes and a 1024-bit key returns true.
        /// </summary>
        public void arsivMinimumAnahtarUzunluguBelirle(int anahtarUzunlugu)
        {
            minimumAnahtarUzunlugu = anahtarUzunlugu;
        }

        /// <summary>
        /// Sets the margin in days that arsivlemeGereklimi adds to the current time before
        /// comparing it with the TSA certificate's NotAfter. A negative value moves the comparison
        /// point before now.
        /// </summary>
        public void arsivGunLimitiBelirle(int gunLimiti)
        {
            zamanDamgasiGunLimiti = gunLimiti;
        }

        /// <summary>
        /// Decides whether a new archive timestamp should be added, examining only the newest
        /// archive token. It returns true at the first rule that fires: no tokens, unreadable token
        /// info, a TSA key below minimumAnahtarUzunlugu, a certificate expiring within
        /// zamanDamgasiGunLimiti days, or a digest OID in the unwanted list. Otherwise it returns
        /// false. The method has no catch of its own, so parsing errors propagate to the caller.
        /// </summary>
        public bool arsivlemeGereklimi(byte[] imzaByteDizisi)
        {
            ArrayList arsivTokenList = getArchiveTsTokens(imzaByteDizisi);
            if (arsivTokenList == null)
                return true;
            if (arsivTokenList.Count == 0)
                return true;

            // Index Count - 1 selects the newest token; earlier tokens are not examined by any
            // rule below.
            ZamanDamgasiBilgileri zdBilgileri = arsivZamanDamgasiBilgileriAl(imzaByteDizisi, arsivTokenList.Count - 1);
            if (zdBilgileri == null)
                return true;

            // The certificate is re-encoded and loaded into SertifikaBilgileri only to obtain its
            // key length.
            SertifikaBilgileri sb = new SertifikaBilgileri();
            sb.sertifikaYukle(zdBilgileri.getZamanDamgasiSertifikasi().GetEncoded());
            if (sb.sertifikaAnahtarUzunluguAl() < minimumAnahtarUzunlugu)
                return true;
            DateTime sertifikaBitisTarihi = zdBilgileri.getZamanDamgasiSertifikasi().NotAfter;

            // Worked example: with a 30-day limit and a NotAfter 20 days from now, now plus 30
            // days is later than NotAfter. CompareTo is then positive and the method returns true.
            DateTime anlik = DateTime.Now.AddDays(zamanDamgasiGunLimiti);
            //anlik+limit tarihi sertifika sona erme tarihinden sonrayse önlem almak gerek
            if (anlik.CompareTo(sertifikaBitisTarihi) > 0)
                return true;

            ContentInfo ci = (ContentInfo)arsivTokenList[arsivTokenList.Count - 1];
            ZamanDamgasiNesnesi zdn = new ZamanDamgasiNesnesi();
            // The algorithm is read by two different readers, first from the token here and then
            // through arsivZamanDamgasiAlgoritmasiAl below. A match of either result against the
            // unwanted list triggers archiving.
            String zdozetAlgoritmaOid = zdn.zamanDamgasindanOzetAlgoritmasiOku(ci.GetDerEncoded());
            if (istenmeyenOzetAlgoritmalari != null && istenmeyenOzetAlgoritmalari.Contains(zdozetAlgoritmaOid))
                return true;

            string miozetAlgoritmaOid = arsivZamanDamgasiAlgoritmasiAl(imzaByteDizisi, arsivTokenList.Count - 1);
            if (istenmeyenOzetAlgoritmalari != null && istenmeyenOzetAlgoritmalari.Contains(miozetAlgoritmaOid))
                return true;
            return false;
        }

        /// <summary>
        /// Returns the leading tag and length octets of a DER encoding, assuming a one-byte tag. In
        /// short form (second byte below 0x80) this is two bytes. Otherwise the low four bits of
        /// the second byte give the count of length bytes that follow. Example: 31 82 01 F4 gives a
        /// headerLen of 2, so the four bytes 31 82 01 F4 are returned. A shorter array makes the
        /// indexing throw.
        /// </summary>
        private byte[] getTagAndLengthOctets(byte[] derEncodedBytes)
        {
            byte[] toReturn;
            byte len = derEncodedBytes[1];
            if (len < 0x80)
            {
                toReturn = new byte[2];
                toReturn[0] = derEncodedBytes[0];
                toReturn[1] = derEncodedBytes[1];
            }
            else
            {
                int headerLen = len & 0x0F;
                toReturn = new byte[2 + headerLen];
                Array.Copy(derEncodedBytes, 0, toReturn, 0, 2 + headerLen);
            }
            return toReturn;
        }

        /// <summary>
        /// Verifies the archive timestamp at arsivIndeksi in three stages. It recomputes the
        /// message imprint that the token should cover, has ZamanDamgasiNesnesi check the token
        /// against that digest, then validates the TSA chain and each certificate's revocation
        /// status at the token's time. The result is one of the ARSIV_DOGRULAMA_* codes, with
        /// detail left in zincirDogrulamaHataKodu and zincirDogrulamaInfo. For detached signatures,
        /// ayrikImzaOrijinalVeriDosyasi must name a readable content file. Any exception gives
        /// ARSIV_DOGRULAMA_ISLEMINDE_HATA_OLUSTU.
        /// </summary>
        public int arsivZamanDamgasiDogrula(byte[] imzaByteDizisi, int arsivIndeksi, bool ayrikImza, String ayrikImzaOrijinalVeriDosyasi)
        {
            try
            {
                ArrayList arsivTokenList = getArchiveTsTokens(imzaByteDizisi);
                // These early exits leave zincirDogrulamaHataKodu and zincirDogrulamaInfo holding
                // whatever an earlier call stored.
                if (arsivTokenList == null)
                    return ARSIV_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
                if (arsivIndeksi < 0 || arsivIndeksi >= arsivTokenList.Count)
                    return ARSIV_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;

                CmsSignedData sd = new CmsSignedData(imzaByteDizisi);
                ContentInfo ci = sd.ContentInfo;

                // The signature is parsed again at the raw ASN.1 level. Element 1 of the outer
                // ContentInfo sequence is the explicitly tagged content, which is unwrapped to
                // SignedData so that its fields can be re-encoded one by one.
                Asn1InputStream x = new Asn1InputStream(imzaByteDizisi);
                Asn1Sequence obj = (Asn1Sequence)x.ReadObject();

                Asn1TaggedObject signeddatato = (Asn1TaggedObject)obj[1].ToAsn1Object();
                SignedData signeddata = SignedData.GetInstance(signeddatato.GetObject());

                // Only the first SignerInfo is used; any further signers are ignored.
                Asn1Sequence s = (Asn1Sequence)signeddata.SignerInfos[0];
                SignerInfo si = new SignerInfo(s);

                ContentInfo encapCiData = (ContentInfo)arsivTokenList[arsivIndeksi];

                // The SignerInfo returned by removeNewArchiveTokens, not the original si, is the
                // one hashed below, so its encoding decides the imprint computed for the chosen
                // token.
                SignerInfo signerinfowJustLastArchiveTokenWihtoutSignature = removeNewArchiveTokens(si, encapCiData);
                ZamanDamgasiNesnesi zdOkuyucu = new ZamanDamgasiNesnesi();
                // The digest algorithm is taken from the token's own message imprint, so the
                // recomputed hash uses the same algorithm the token records.
                String zdMessageImprintDigestAlgorithmOid = zdOkuyucu.zamanDamgasindanMessageImprintAlgoritmasiOku(encapCiData.GetDerEncoded());
                IDigest digestObject = getDigestObject(zdMessageImprintDigestAlgorithmOid);

                // The hash input is fed in a fixed order: encapsulated content info, detached
                // content if any, certificates, CRLs, then the SignerInfo fields. Changing the
                // order or the bytes of any piece changes the digest and makes a valid token fail.
                byte[] encapContentInfo = signeddata.EncapContentInfo.GetDerEncoded();
                int len = encapContentInfo.Length;
                digestObject.BlockUpdate(encapContentInfo, 0, encapContentInfo.Length);
                if (ayrikImza)
                {
                    // Detached content is streamed in 10 KiB blocks, so large files are never
                    // loaded whole. Only readlength bytes of each block are hashed, which keeps a
                    // short final block correct.
                    byte[] buffer = new byte[1024 * 10];
                    FileStream fs;
                    fs = new FileStream(ayrikImzaOrijinalVeriDosyasi, FileMode.Open, FileAccess.Read);
                    int readlength = fs.Read(buffer, 0, buffer.Length);
                    while (readlength > 0)
                    {
                        digestObject.BlockUpdate(buffer, 0, readlength);
                        readlength = fs.Read(buffer, 0, buffer.Length);
                    }
                    fs.Close();
                }
                byte[] certsBytes = null;
                if (signeddata.Certificates != null)
                {
                    if (signeddata.Certificates.Count > 0)
                    {
                        // The certificate set is DER-encoded with a universal SET tag. Replacing
                        // its first byte with 0xA0 yields the implicitly tagged [0] certificates
                        // field as it sits inside SignedData. The length octets stay valid because
                        // only the tag changes.
                        certsBytes = signeddata.Certificates.GetDerEncoded();
                        certsBytes[0] = 0xA0;
                        len += certsBytes.Length;
                        digestObject.BlockUpdate(certsBytes, 0, certsBytes.Length);
                    }
                }
                byte[] crlsBytes = null;
                if (signeddata.CRLs != null)
                {
                    if (signeddata.CRLs.Count > 0)
                    {
                        crlsBytes = signeddata.CRLs.GetDerEncoded();
                        // The CRL set gets the same retagging, here to the [1] tag 0xA1. A null or
                        // empty certificate or CRL field contributes nothing to the hash.
                        crlsBytes[0] = 0xA1;
                        len += crlsBytes.Length;
                        digestObject.BlockUpdate(crlsBytes, 0, crlsBytes.Length);
                    }
                }

                // The SignerInfo is hashed field by field. Every element except the last is taken
                // in its own DER encoding, and the last element must be the tagged unsigned
                // attributes. Any other shape throws a cast exception and ends in the error code.
                Asn1Sequence aseq = (Asn1Sequence)signerinfowJustLastArchiveTokenWihtoutSignature.ToAsn1Object();
                ArrayList al = new ArrayList();
                int fullByteLen = 0;
                for (int i = 0; i < aseq.Count; i++)
                {
                    if (i < aseq.Count - 1)
                    {
                        byte[] b = aseq[i].GetDerEncoded();
                        fullByteLen += b.Length;
                        al.Add(b);
                    }
                    else
                    {
                        Asn1TaggedObject unsignedAttrsAto = (Asn1TaggedObject)aseq[i].ToAsn1Object();
                        Asn1Set unsignedAttrsSet = (Asn1Set)unsignedAttrsAto.GetObject();

                        // The unsigned attributes are rebuilt by hand: the header of the set's DER
                        // encoding is kept but its tag becomes 0xA1, and each attribute is
                        // appended in the set's index order. The set's content length equals the
                        // sum of its element encodings in any order, so the copied length octets
                        // match the appended bytes.
                        byte[] unsignedAttrTag = getTagAndLengthOctets(unsignedAttrsSet.GetDerEncoded());
                        unsignedAttrTag[0] = 0xA1;
                        ArrayList bal = new ArrayList();

                        int singleAttrLen = unsignedAttrTag.Length;
                        for (int j = 0; j < unsignedAttrsSet.Count; j++)
                        {
                            byte[] b = unsignedAttrsSet[j].GetDerEncoded();
                            singleAttrLen += b.Length;
                            bal.Add(b);
                        }
                        // The header is copied first, then each attribute at the running offset
                        // counter. singleAttrLen was summed from the same pieces, so the array is
                        // filled exactly.
                        byte[] singleUnsignedAttr = new byte[singleAttrLen];
                        Array.Copy(unsignedAttrTag, 0, singleUnsignedAttr, 0, unsignedAttrTag.Length);
                        int counter = unsignedAttrTag.Length;
                        for (int j = 0; j < bal.Count; j++)
                        {
                            Array.Copy((byte[])bal[j], 0, singleUnsignedAttr, counter, ((byte[])bal[j]).Length);
                            counter += ((byte[])bal[j]).Length;
                        }

                        fullByteLen += singleUnsignedAttr.Length;
                        al.Add(singleUnsignedAttr);
                    }
                }
                byte[] imza = new byte[fullByteLen];
                int index = 0;
                for (int i = 0; i < al.Count; i++)
                {
                    Array.Copy((byte[])al[i], 0, imza, index, ((byte[])al[i]).Length);
                    index += ((byte[])al[i]).Length;
                }
                len += imza.Length;
                digestObject.BlockUpdate(imza, 0, imza.Length);
                // GetDigestSize sizes the buffer for the chosen algorithm, for example 32 bytes
                // for SHA-256.
                byte[] zdmessageimprint = new byte[digestObject.GetDigestSize()];
                digestObject.DoFinal(zdmessageimprint, 0);

                // The token is checked against the imprint computed here, not one that the reader
                // would derive itself.
                int kontrolSonucu = zdOkuyucu.zamanDamgasiTokenDogrulaHazirOzetKullan(encapCiData.GetDerEncoded(), zdmessageimprint);

                // The token checker's message is stored first. On a valid result it is cleared to
                // an empty string; on each failure code, the matching archive code is both stored
                // and returned.
                zincirDogrulamaInfo = zdOkuyucu.eshsZinciriDogrulamaHataMesajiAl();
                switch (kontrolSonucu)
                {
                    case ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA:
                        zincirDogrulamaHataKodu = ARSIV_DOGRULAMA_ZAMAN_DAMGASI_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA;
                        return ARSIV_DOGRULAMA_ZAMAN_DAMGASI_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA;
                    case ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ:
                        zincirDogrulamaHataKodu = ARSIV_DOGRULAMA_ZAMAN_DAMGASI_KRIPTOGRAFIK_GECERSIZ;
                        return ARSIV_DOGRULAMA_ZAMAN_DAMGASI_KRIPTOGRAFIK_GECERSIZ;
                    case ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_HATA_OLUSTU:
                        zincirDogrulamaHataKodu = ARSIV_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
                        return ARSIV_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
                    case ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_BULUNAMADI:
                        zincirDogrulamaHataKodu = ARSIV_DOGRULAMA_ZAMAN_DAMGASI_SERTIFIKA_BULUNAMADI;
                        return ARSIV_DOGRULAMA_ZAMAN_DAMGASI_SERTIFIKA_BULUNAMADI;
                    // Only a valid token goes on to the chain and revocation checks. Unknown codes
                    // fall to default and map to the general error.
                    case ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_GECERLI:
                        zincirDogrulamaHataKodu = ARSIV_DOGRULAMA_GECERLI;
                        zincirDogrulamaInfo = "";
                        break;
                    default:
                        zincirDogrulamaHataKodu = ARSIV_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
                        return ARSIV_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
                }

                //zincir kontrolü
                X509Certificate x509SignatureCert = zdOkuyucu.zamanDamgasindanSertifikaOku(encapCiData.GetDerEncoded());
                // The chain is built and verified against the anchors in kokler. A nonzero result
                // stops here with the chain message in zincirDogrulamaInfo, while
                // zincirDogrulamaHataKodu keeps ARSIV_DOGRULAMA_GECERLI from the switch.
                SertifikaZincirIslemleri sertifikaZincirIslemleri = new SertifikaZincirIslemleri();
                ZincirKontrolSonucu zincirdogrulama = sertifikaZincirIslemleri.zincirDogrulaVeOlustur(x509SignatureCert, kokler);
                if (zincirdogrulama.dogrulamaSonucuAl() != 0)
                {
                    zincirDogrulamaInfo = zincirdogrulama.dogrulamaSonucMesajiAl();
                    return ARSIV_DOGRULAMA_ZAMAN_DAMGASI_SERTIFIKASI_DOGRULANAMADI;
                }
                ArrayList zincir = zincirdogrulama.kokleBaslayanZincirAl();
                Console.WriteLine("ZD zincir boyutu = " + zincir.Count);
                // Revocation is judged as of the time inside the timestamp token, not the current
                // time.
                DateTime kontrolTarihi = zdOkuyucu.zamanDamgasiBilgileriniAl(encapCiData.GetDerEncoded()).getZaman();
 
                // One OCSP helper is configured once, with the anchors and online checking of
                // responder certificates, and is reset before each query.
                OCSPIslemleri ocspIslemleri = new OCSPIslemleri();
                ocspIslemleri.eshsSertifikaListesiYukle(kokler);
                ocspIslemleri.setCevapSertifikasiCevrimiciKontrol(true);
                // The loop runs from the last chain entry down to index 0, passing the entry
                // before each certificate as the second argument. The entry at index 0 is passed
                // as both arguments. Example with three entries: (2,1), then (1,0), then (0,0).
                for (int i = zincir.Count - 1; i >= 0; i--)
                {
                    ocspIslemleri.reset();

                    int ocspKontrol;
                    if (i > 0)
                        ocspKontrol = ocspIslemleri.sertifikaOCSPSorgusuYap((X509Certificate)zincir[i], (X509Certificate)zincir[i-1], kontrolTarihi);
                    else
                        ocspKontrol = ocspIslemleri.sertifikaOCSPSorgusuYap((X509Certificate)zincir[i], (X509Certificate)zincir[i],kontrolTarihi);

                    // A CRL check is done only when OCSP cannot be reached because no responder
                    // address was found or no connection was made. Any other OCSP answer that is
                    // not valid fails the chain directly.
                    if (ocspKontrol == OCSP_ADRESI_BULUNAMADI || ocspKontrol == OCSP_BAGLANTISI_KURULAMADI)
                    {
                        CRLIslemleri ss = new CRLIslemleri();
                        int crlsonuc;
                        if (i > 0)
                            crlsonuc = ss.sertifikaCrlKontroluYap((X509Certificate)zincir[i], (X509Certificate)zincir[i - 1], kontrolTarihi);
                        else
                            crlsonuc = ss.sertifikaCrlKontroluYap((X509Certificate)zincir[i], (X509Certificate)zincir[i],kontrolTarihi);

                        // CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI passes for every entry, while
                        // result code 121 is accepted only for the entry at index 0.
                        if (crlsonuc == CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI || (crlsonuc == 121
                            && i == 0))
                        {
                            continue;
                        }
                        else
                        {
                            // On failure, the raw CRL or OCSP code, not an archive code, is stored
                            // in zincirDogrulamaHataKodu. A message built for the failing
                            // certificate goes into zincirDogrulamaInfo.
                            zincirDogrulamaHataKodu = crlsonuc;
                            zincirDogrulamaInfo = getMessageForRevocationCheckResult(crlsonuc, (X509Certificate)zincir[i]);
                            return ARSIV_DOGRULAMA_ZAMAN_DAMGASI_ESHS_ZINCIRI_GECERLI_DEGIL;

                        }
                    }
                    else if (ocspKontrol != OCSP_SERTIFIKA_GECERLI)
                    {
                        Console.WriteLine("ocsp sonuc = " + ocspKontrol);
                        zincirDogrulamaHataKodu = ocspKontrol;
                        // sonOcspZincirKontrolSonucu is updated only on this OCSP failure path.
                        sonOcspZincirKontrolSonucu = ocspIslemleri.sonZincirKontrolSonucuAl();
                        zincirDogrulamaInfo = getMessageForRevocationCheckResult(ocspKontrol, (X509Certificate)zincir[i]);
                        return ARSIV_DOGRULAMA_ZAMAN_DAMGASI_ESHS_ZINCIRI_GECERLI_DEGIL;
                    }
                }
                // Reached only after the token check, the chain build and every revocation check
                // passed; zincirDogrulamaInfo is still the empty string set above.
                return ARSIV_DOGRULAMA_GECERLI;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return ARSIV_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
            }
        }

        /// <summary>
        /// Stores the chosen hash algorithm in tsReqHashAlgorithm. Only the SHA_224, SHA_256,
        /// SHA_384, SHA_512 and WHIRLPOOL constants are accepted. Any other value returns false and
        /// leaves the previous choice unchanged. A null argument throws on Equals and is caught,
        /// which also gives false.
        /// </summary>
        public bool arsivZamanDamgasiIcinOzetAlgoritmasiBelirle(String algorithmOid)
        {
            try
            {
                if (algorithmOid.Equals(ArsivlemeNesnesi.SHA_224) || algorithmOid.Equals(ArsivlemeNesnesi.SHA_256) ||
                        algorithmOid.Equals(ArsivlemeNesnesi.SHA_384) || algorithmOid.Equals(ArsivlemeNesnesi.SHA_512) ||
                        algorithmOid.Equals(ArsivlemeNesnesi.WHIRLPOOL))
                {
                    tsReqHashAlgorithm = algorithmOid;
                    return true;
                }
                return false;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Loads the signer certificate from the signature and parses its bytes into a BouncyCastle
        /// X509Certificate. It returns what niteliklilikKontroluYap reports for it, or -1 when any
        /// step throws.
        /// </summary>
        public int imzaSahibiSertifikaNitelikKontroluYap(byte[] imzaByteDizisi)
        {
            try
            {
                SertifikaBilgileri sb = DogrulamaNesnesi.imzaSahibiSertifikaBilgileriniAl(imzaByteDizisi);
                X509CertificateParser parser = new X509CertificateParser();
                X509Certificate cert = parser.ReadCertificate(sb.sertifikaAl());
                KontrolIslemleri.SertifikaIcerikKontrolleri ss = new KontrolIslemleri.SertifikaIcerikKontrolleri();
                return ss.niteliklilikKontroluYap(cert);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return -1;
            }
        }

        /// <summary>
        /// Takes the same steps as the method above, but returns the result of ilkeKontroluYap.
        /// </summary>
        public int imzaSahibiSertifikaIlkeKontroluYap(byte[] imzaByteDizisi)
        {
            try
            {
                SertifikaBilgileri sb = DogrulamaNesnesi.imzaSahibiSertifikaBilgileriniAl(imzaByteDizisi);
                X509CertificateParser parser = new X509CertificateParser();
                X509Certificate cert = parser.ReadCertificate(sb.sertifikaAl());
                KontrolIslemleri.SertifikaIcerikKontrolleri ss = new KontrolIslemleri.SertifikaIcerikKontrolleri();
                return ss.ilkeKontroluYap(cert);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return -1;
            }
        }

        /// <summary>
        /// Takes the same steps again, but returns the result of anahtarKullanimiKontroluYap.
        /// </summary>
        public int imzaSahibiSertifikaAnahtarKullanimiKontroluYap(byte[] imzaByteDizisi)
        {
            try
            {
                SertifikaBilgileri sb = DogrulamaNesnesi.imzaSahibiSertifikaBilgileriniAl(imzaByteDizisi);
                X509CertificateParser parser = new X509CertificateParser();
                X509Certificate cert = parser.ReadCertificate(sb.sertifikaAl());
                KontrolIslemleri.SertifikaIcerikKontrolleri ss = new KontrolIslemleri.SertifikaIcerikKontrolleri();
                return ss.anahtarKullanimiKontroluYap(cert);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return -1;
            }
        }

        /// <summary>
        /// Returns the detail code from the last arsivZamanDamgasiDogrula run that reached the
        /// token check. It is an archive code or, after a revocation failure, the raw OCSP or CRL
        /// code.
        /// </summary>
        public int eshsZinciriDogrulamaHataDetayKoduAl()
        {
            return zincirDogrulamaHataKodu;
        }

        /// <summary>
        /// Returns zincirDogrulamaInfo. It is empty after a full success; otherwise it holds the
        /// token-check, chain or revocation message set by arsivZamanDamgasiDogrula.
        /// </summary>
        public String eshsZinciriDogrulamadanGecemeyenSertifikaAdiAl()
        {
            return zincirDogrulamaInfo;
        }

        /// <summary>
        /// Orders the issuers of leafCert from a self-signed root down to the certificate that
        /// signed leafCert, or returns null if that fails. It works on a clone, so issuerCerts is
        /// not changed. Example with the set {Root, Sub} and a leaf signed by Sub: the top found is
        /// Root, and the leaf does not verify under Root. Root is then removed, the top of {Sub} is
        /// Sub, the leaf verifies under Sub, and the result is [Root, Sub].
        /// </summary>
        private ArrayList sortIssuerChain(X509Certificate leafCert, ArrayList issuerCerts)
        {
            try
            {
                X509Certificate rootCert = findRootestIssuerInSet(leafCert, issuerCerts);
                try 
                {                
                    // Verifying with the certificate's own key succeeds only for a self-signed
                    // certificate; any other top ends the search with null.
                    rootCert.Verify(rootCert.GetPublicKey());
                }
                catch (Exception) 
                {
                    return null;
                }
                ArrayList certList = new ArrayList();
                certList.Add(rootCert);
                X509Certificate iterCert = rootCert;
                ArrayList iterList = (ArrayList)issuerCerts.Clone();

                while (true)
                {
                    try
                    {
                        leafCert.Verify(iterCert.GetPublicKey());
                        return certList;
                    }
                    catch (Exception)
                    {
                        // With a single candidate left there is nothing to remove and retry with,
                        // so the search returns null.
                        if (iterList.Count == 1)
                            return null;
                        else
                        {
                            iterList.Remove(iterCert);
                            iterCert = findRootestIssuerInSet(leafCert, iterList);
                            if (iterCert == null)
                                return null;
                            else
                                certList.Add(iterCert);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Climbs from leafCert through issuer links inside certSet and returns the highest
        /// certificate reached. Each step looks for a member whose subject equals the current
        /// issuer DN and whose key verifies the current certificate, then recurses from that
        /// member. A self-signed current certificate that is in the set is returned at once. If the
        /// current certificate is in the set but has no verifying issuer there, it is returned; if
        /// it is outside the set, the result is null.
        /// </summary>
        private X509Certificate findRootestIssuerInSet(X509Certificate leafCert, ArrayList certSet)
        {
            try
            {
                if (certSet == null)
                    return null;
                if (certSet.Count == 0)
                    return null;
                bool leafInSet = false;
                foreach (X509Certificate tempCert in certSet)
                {
                    if (leafCert.SubjectDN.Equivalent(tempCert.SubjectDN))
                    {
                        try
                        {
                            leafCert.Verify(tempCert.GetPublicKey());
                            if (DogrulamaNesnesi.areByteArraysEqual(leafCert.GetEncoded(), tempCert.GetEncoded()))
                            {
                                return leafCert;
                            }
                        }
                        catch (Exception)
                        {
                            if (DogrulamaNesnesi.areByteArraysEqual(leafCert.GetEncoded(), tempCert.GetEncoded()))
                            {
                                leafInSet = true;
                            }
                        }
                    }
                    if (leafCert.IssuerDN.Equivalent(tempCert.SubjectDN))
                    {
                        try
                        {
                            leafCert.Verify(tempCert.GetPublicKey());
                            return findRootestIssuerInSet(tempCert, certSet);
                        }
                        catch (Exception)
                        {
                            // break leaves the whole loop, so later members whose subject matches
                            // the issuer DN are not tried.
                            break;
                        }
                    }
                }
                if (leafInSet)
                    return leafCert;
                return null;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Builds a CRL list ordered like certList. For each certificate, every remaining CRL whose
        /// issuer equals the certificate's issuer DN is appended, and the last such CRL is then
        /// removed from the working copy. CRLs that match no certificate are left out, and crlList
        /// itself is not changed. Its elements must be CertificateList instances, or the cast
        /// throws.
        /// </summary>
        private ArrayList sortCRLChain(ArrayList crlList, ArrayList certList)
        {
            try
            {
                ArrayList tempCrls = (ArrayList)crlList.Clone();
                ArrayList sortedCrls = new ArrayList();
                foreach (X509Certificate cert in certList)
                {
                    IEnumerator en = tempCrls.GetEnumerator();
                    CertificateList crl = null;
                    CertificateList matchedCrl = null;
                    bool matched = false;
                    while (en.MoveNext())
                    {
                        crl = (CertificateList)en.Current;
                        if (cert.IssuerDN.Equivalent(crl.Issuer))
                        {
                            sortedCrls.Add(crl);
                            matchedCrl = crl;
                            matched = true;
                        }
                    }
                    if (matched)
                        tempCrls.Remove(matchedCrl);
                }
                return sortedCrls;
            }
            catch (Exception e)
            {
                throw e;
            }
            
        }

        /// <summary>
        /// Re-parses the certificate's DER encoding into the ASN.1 X509CertificateStructure form.
        /// </summary>
        private X509CertificateStructure convertCertificateToStructure(X509Certificate cert)
        {
            Asn1InputStream aIn = new Asn1InputStream(cert.GetEncoded());
            Asn1Sequence obj = (Asn1Sequence)aIn.ReadObject();
            return X509CertificateStructure.GetInstance(obj);
        }

        #endregion

    }
}
