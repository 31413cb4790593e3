/*
 * Extends CMS signer infos for long-term validation. From a certificate chain and a mixed list of
 * OCSP responses and CRLs it builds complete certificate refs, complete revocation refs,
 * certificate values and revocation values, and adds them as four new unsigned attributes. Other
 * helpers replace one counter-signature inside a parent, collect archive time-stamp v2 tokens
 * ordered by generation time, and drop those at or after a given token. A DER set can also be
 * ordered by comparing encodings byte by byte. SignerInfo objects are rebuilt, never changed in
 * place, and the referansOzetAlgoritmasi field chooses the hash used in every reference.
 */
using System;
using System.Collections;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1.Esf;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Asn1.Tsp;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Utilities.Encoders;
using Org.BouncyCastle.Crypto;
using KontrolIslemleri;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities.Collections;
using Org.BouncyCastle.Ocsp;

namespace ImzaDogrulamaKutuphanesi
{
    /// <summary>
    /// ArsivlemeNesnesi sinifi arsiv dugumunde imzalarda arsivleme islemleri icin kullanilan metotlarin bulundugu
    /// nesnedir.
    /// </summary>
    public partial class ArsivlemeNesnesi
    {
        #region EXTEND YONTEMI TS-QC (ES-C veya ES-X LONG) YONTEMIYLE
        /// <summary>
        /// Each input entry yields one CrlOcspRef at the same index: value type 1 is OCSP and 2 is
        /// CRL. Refs and values are then wrapped into four attributes and placed after any existing
        /// unsigned attributes. An unknown value type or any exception makes the method return
        /// null, so callers must check for null.
        /// </summary>
        private SignerInfo updateSignerInfoForESCXLong(SignerInfo sinfo, 
            X509Certificate signerCert, 
            ArrayList reverseSortedIssuerChain, 
            ArrayList allOcspRespOrCrlList)
        {
            // Every exception, including failed casts and parse errors in the input bytes, is
            // printed to the console and turned into a null result.
            try
            {
                // Sized to the whole input list so ref i always describes entry i; each slot gets
                // either a CRL list or an OCSP list, never both.
                CrlOcspRef[] crloCspVals = new CrlOcspRef[allOcspRespOrCrlList.Count];
                ArrayList ocspResps = new ArrayList();
                ArrayList crls = new ArrayList();
                // One parser is reused for every CRL in the list.
                X509CrlParser cParser = new X509CrlParser();
                int i;
                for (i = 0; i < allOcspRespOrCrlList.Count; i++)
                {
                    OCSPResponseOrCRL resOrCrl = (OCSPResponseOrCRL)allOcspRespOrCrlList[i];
                    if (resOrCrl.getValueType() == 1) 
                    {
                        // The stored bytes are read as one ASN.1 sequence and taken as a
                        // BasicOcspResponse, so they must encode that structure directly.
                        Asn1InputStream ocspAsn = new Asn1InputStream(resOrCrl.getOcspResponseBytes());
                        Asn1Sequence ocspSeq = (Asn1Sequence)ocspAsn.ReadObject();
                        BasicOcspResponse ocspResp = BasicOcspResponse.GetInstance(ocspSeq);
                        // The OCSP identifier combines the responder ID with the producedAt time
                        // of the response data.
                        OcspIdentifier oId = 
                            new OcspIdentifier(ocspResp.TbsResponseData.ResponderID, ocspResp.TbsResponseData.ProducedAt.ToDateTime());
                        OtherHash ohash = null;
                        // For SHA-1 the OtherHash holds only the bare 20-byte value with no
                        // algorithm identifier; every other algorithm goes through
                        // OtherHashAlgAndValue carrying its OID.
                        if(referansOzetAlgoritmasi.Equals(ArsivlemeNesnesi.SHA_1))
                        {
                            Sha1Digest sha1 = new Sha1Digest();
                            // The hash covers exactly the stored response bytes as supplied, not a
                            // re-encoding of the parsed object.
                            sha1.BlockUpdate(resOrCrl.getOcspResponseBytes(), 0, resOrCrl.getOcspResponseBytes().Length);
                            byte[] hs = new byte[20];
                            sha1.DoFinal(hs, 0);
                            ohash = new OtherHash(hs);
                        }
                        else
                        {
                            // getDigestObject maps the OID to a digest, and the output buffer is
                            // sized from it; for a SHA-256 OID this gives 32 bytes.
                            IDigest digest = getDigestObject(referansOzetAlgoritmasi);
                            digest.BlockUpdate(resOrCrl.getOcspResponseBytes(), 0, resOrCrl.getOcspResponseBytes().Length);
                            byte[] hs = new byte[digest.GetDigestSize()];
                            digest.DoFinal(hs, 0);
                            DerOctetString doctString = new DerOctetString(hs);
                            AlgorithmIdentifier algId = new AlgorithmIdentifier(referansOzetAlgoritmasi);
                            OtherHashAlgAndValue hashAlgAndValue = new OtherHashAlgAndValue(algId, doctString);
                            ohash = new OtherHash(hashAlgAndValue);
                        }
                        // Each ref wraps a one-element OcspListID, so three OCSP responses give
                        // three separate refs rather than one list of three.
                        OcspResponsesID oId2 = new OcspResponsesID(oId, ohash);
                        OcspResponsesID[] oId3 = new OcspResponsesID[1];
                        oId3[0] = oId2;
                        OcspListID ocspListId = new OcspListID(oId3);
                        crloCspVals[i] = new CrlOcspRef((CrlListID)null, ocspListId, (OtherRevRefs)null);
                        // The parsed response is kept so it can go into the revocation values
                        // later, in input order.
                        ocspResps.Add(ocspResp);
                    }
                    else if (resOrCrl.getValueType() == 2)
                    {
                        X509Crl crlObj = cParser.ReadCrl(resOrCrl.getCrlBytes());

                        // The CRL is identified only by its issuer DN and thisUpdate time; no CRL
                        // number is set.
                        CrlIdentifier cId = new CrlIdentifier(crlObj.IssuerDN, crlObj.ThisUpdate);
                        OtherHash ohash = null;
                        if (referansOzetAlgoritmasi.Equals(ArsivlemeNesnesi.SHA_1))
                        {
                            Sha1Digest sha1 = new Sha1Digest();
                            sha1.BlockUpdate(resOrCrl.getCrlBytes(), 0, resOrCrl.getCrlBytes().Length);
                            byte[] hs = new byte[20];
                            sha1.DoFinal(hs, 0);
                            ohash = new OtherHash(hs);
                        }
                        else
                        {
                            IDigest digest = getDigestObject(referansOzetAlgoritmasi);
                            digest.BlockUpdate(resOrCrl.getCrlBytes(), 0, resOrCrl.getCrlBytes().Length);
                            byte[] hs = new byte[digest.GetDigestSize()];
                            digest.DoFinal(hs, 0);
                            DerOctetString doctString = new DerOctetString(hs);
                            AlgorithmIdentifier algId = new AlgorithmIdentifier(referansOzetAlgoritmasi);
                            OtherHashAlgAndValue hashAlgAndValue = new OtherHashAlgAndValue(algId, doctString);
                            ohash = new OtherHash(hashAlgAndValue);
                        }
                        // The constructor takes the hash first and the identifier second, the
                        // reverse of the OCSP case.
                        CrlValidatedID cId2 = new CrlValidatedID(ohash, cId);
                        CrlValidatedID[] cId3 = new CrlValidatedID[1];
                        cId3[0] = cId2;
                        CrlListID crlListId = new CrlListID(cId3);
                        crloCspVals[i] = new CrlOcspRef(crlListId, (OcspListID)null, (OtherRevRefs)null);
                        // The parsed X509Crl is kept and re-encoded later for the revocation
                        // values.
                        crls.Add(crlObj);
                    }
                    else
                    {
                        // An unrecognised entry abandons the whole result; refs already built are
                        // discarded.
                        System.Console.WriteLine("Invalid revocation type");
                        return null;
                    }

                }

                //Artik simdi gerekli attributelari ekleyip yeni signerinfo nesnesi donduruluyor
                //complete revocation refs icin
                CompleteRevocationRefs refs = new CompleteRevocationRefs(crloCspVals);

                //revocation values icin
                DerSequence revVals = null;

                // The untyped list is copied into a typed array so it can build a DER sequence.
                BasicOcspResponse[] ocspRespArr = new BasicOcspResponse[ocspResps.Count];
                for (i = 0; i < ocspResps.Count; i++)
                {
                    ocspRespArr[i] = (BasicOcspResponse)ocspResps[i];
                }
                DerSequence seqOcsp = new DerSequence(ocspRespArr);
                // OCSP values go under explicit tag [1], as the ocspVals member of
                // RevocationValues.
                DerTaggedObject dtaOcsp = new DerTaggedObject(true, 1, seqOcsp);

                CertificateList[] crlArr = new CertificateList[crls.Count];
                for(i = 0;i < crls.Count;i++)
                {
                    // Each CRL is re-encoded from the parsed object and read back as a
                    // CertificateList, not taken from the original input bytes.
                    byte[] crlByte = ((X509Crl)crls[i]).GetEncoded();

                    //Bu sekilde de cevrilebiliyor arada manali setter getter objeleri olmadan direk dogru aliyoruz
                    Asn1InputStream crlAsn1In = new Asn1InputStream(crlByte);
                    Asn1Sequence crlSeq = (Asn1Sequence)crlAsn1In.ReadObject();
                    CertificateList crlCl = CertificateList.GetInstance(crlSeq);
                    crlArr[i] = crlCl;
                }

                DerSequence seqCrlList = new DerSequence(crlArr);
                // CRL values go under explicit tag [0], as the crlVals member.
                DerTaggedObject dtaCrl = new DerTaggedObject(true, 0, seqCrlList);

                // Both tagged members are always present. If only OCSP responses were given, the
                // [0] member holds an empty sequence, and the [1] member is likewise empty when
                // only CRLs were given.
                Asn1Encodable[] arrRev
                    = new Asn1Encodable[] { dtaCrl, dtaOcsp };
                revVals = new DerSequence(arrRev);


                //cert values icin
                Console.WriteLine("Starting cert values part, count = " + reverseSortedIssuerChain.Count);
                // Both arrays are indexed by chain position, so entry i of the refs and entry i of
                // the values describe the same certificate, in the order the chain was given.
                OtherCertID[] otCertIdArr = new OtherCertID[reverseSortedIssuerChain.Count];
                X509CertificateStructure[] certVals = new X509CertificateStructure[reverseSortedIssuerChain.Count];
                for (i = 0; i < reverseSortedIssuerChain.Count; i++)
                {
                    OtherHash hashValue = null;
                    // Each chain element must be an X509Certificate; anything else fails the cast
                    // and the method returns null.
                    X509Certificate itCer = (X509Certificate)reverseSortedIssuerChain[i];
                    // The certificate hash is taken over its full encoding, with the same SHA-1 or
                    // OtherHashAlgAndValue choice as for revocation data.
                    byte[] certBytes = itCer.GetEncoded();
                    if(referansOzetAlgoritmasi.Equals(ArsivlemeNesnesi.SHA_1))
                    {
                        Sha1Digest sha1 = new Sha1Digest();
                        sha1.BlockUpdate(certBytes, 0, certBytes.Length);
                        byte[] hs = new byte[20];
                        sha1.DoFinal(hs, 0);
                        hashValue = new OtherHash(hs);
                    }
                    else
                    {
                        IDigest digest = getDigestObject(referansOzetAlgoritmasi);
                        digest.BlockUpdate(certBytes, 0, certBytes.Length);
                        byte[] hs = new byte[digest.GetDigestSize()];
                        digest.DoFinal(hs, 0);
                        DerOctetString doctString = new DerOctetString(hs);
                        AlgorithmIdentifier algId = new AlgorithmIdentifier(referansOzetAlgoritmasi);
                        OtherHashAlgAndValue hashAlgAndValue = new OtherHashAlgAndValue(algId, doctString);
                        hashValue = new OtherHash(hashAlgAndValue);
                    }
                    GeneralName gNameIssuer = new GeneralName(itCer.IssuerDN);
                    GeneralNames gNameIssuees = new GeneralNames(gNameIssuer);
                    // IssuerSerial names the certificate by its own issuer DN as a single
                    // GeneralName, plus its serial number.
                    IssuerSerial issuerSeq = new IssuerSerial(gNameIssuees, new DerInteger(itCer.SerialNumber));
                    OtherCertID ocId = new OtherCertID(hashValue, issuerSeq);
                    otCertIdArr[i] = ocId;

                    //certValue icin
                    X509CertificateStructure xs = convertCertificateToStructure(itCer);
                    certVals[i] = xs;
                }
                CompleteCertificateRefs cRefs = new CompleteCertificateRefs(otCertIdArr);
                CertificateValues cVals = new CertificateValues(certVals);

                //certificate refs attribute calistiriliyor
                DerObjectIdentifier aoid = 
                    new DerObjectIdentifier(ArsivlemeNesnesi.CERTIFICATE_REFS_ATTRIBUTE_OBJ_ID);
                // Each attribute carries exactly one value: its refs or values object wrapped in a
                // one-element set.
                Asn1EncodableVector v = new Asn1EncodableVector(new Asn1Encodable[] { cRefs });
                DerSet attrValuesCertificateReftest = new DerSet(v);
                Org.BouncyCastle.Asn1.Cms.Attribute certificateRefsattribute =
                    new Org.BouncyCastle.Asn1.Cms.Attribute(aoid, attrValuesCertificateReftest);

                //revocation refs attribute calistiriliyor
                DerObjectIdentifier aoid2 = 
                    new DerObjectIdentifier(ArsivlemeNesnesi.REVOCATION_REFS_ATTRIBUTE_OBJ_ID);
                Asn1EncodableVector v2 = new Asn1EncodableVector(new Asn1Encodable[] { refs });
                DerSet attrValuesRevocationReftest = new DerSet(v2);
                Org.BouncyCastle.Asn1.Cms.Attribute revRefsattribute =
                    new Org.BouncyCastle.Asn1.Cms.Attribute(aoid2, attrValuesRevocationReftest);

                //certificate values attribute calistiriliyor
                DerObjectIdentifier aoid3 = 
                    new DerObjectIdentifier(ArsivlemeNesnesi.CERTIFICATE_VALUES_ATTRIBUTE_OBJ_ID);
                Asn1EncodableVector v3 = new Asn1EncodableVector(new Asn1Encodable[] { cVals });
                DerSet attrValuesCertValstest = new DerSet(v3);
                Org.BouncyCastle.Asn1.Cms.Attribute certValsAttribute =
                    new Org.BouncyCastle.Asn1.Cms.Attribute(aoid3, attrValuesCertValstest);

                //revocation values attribute calistiriliyor
                DerObjectIdentifier aoid4 = 
                    new DerObjectIdentifier(ArsivlemeNesnesi.REVOCATION_VALUES_ATTRIBUTE_OBJ_ID);
                Asn1EncodableVector v4 = new Asn1EncodableVector(new Asn1Encodable[] { revVals });
                DerSet attrValuesRevValstest = new DerSet(v4);
                Org.BouncyCastle.Asn1.Cms.Attribute revValsAttribute =
                    new Org.BouncyCastle.Asn1.Cms.Attribute(aoid4, attrValuesRevValstest);


                // The existing unsigned attributes are read so they can be carried over ahead of
                // the new ones.
                DerSet unsignedAttributes = (DerSet)sinfo.UnauthenticatedAttributes;
                int uAttrCount = 0;

                Asn1Encodable[] arrNew = null;

                //Daha onceki verification timelar varsa onlari ekliyoruz
                if (unsignedAttributes != null)
                {
                    //TSQC yontemi icin
                    uAttrCount = unsignedAttributes.Count;
                    // Four extra slots are reserved for the new attributes after the copied ones.
                    arrNew = new Asn1Encodable[unsignedAttributes.Count + 4];
                    IEnumerator uAttrEnums = unsignedAttributes.GetEnumerator();
                    int rinc = 0;
                    while (uAttrEnums.MoveNext())
                    {
                        // Every existing attribute is expected to be a DerSequence; another type
                        // fails the cast and leads to a null result.
                        DerSequence currentSeq = (DerSequence)uAttrEnums.Current;
                        arrNew[rinc++] = currentSeq;
                    }
                }
                else
                {
                    //TSQC yontemi icin
                    arrNew = new Asn1Encodable[4];
                }

                //TSQC yontemi icin
                arrNew[uAttrCount] = certificateRefsattribute;
                arrNew[uAttrCount + 1] = revRefsattribute;
                arrNew[uAttrCount + 2] = certValsAttribute;
                arrNew[uAttrCount + 3] = revValsAttribute;
                DerSet newSet2 = new DerSet(arrNew);
                    

                //ES-X LONG icin
                SignerInfo newSinfo = new SignerInfo(
                    sinfo.SignerID,
                    sinfo.DigestAlgorithm,
                    sinfo.AuthenticatedAttributes,
                    sinfo.DigestEncryptionAlgorithm,
                    sinfo.EncryptedDigest,
                    newSet2);

                return newSinfo;
            }
            catch (Exception e)
            {
                System.Console.WriteLine(e.Message);
                System.Console.WriteLine(e.StackTrace);
                return null;
            }
        }
        
        /// <summary>
        /// Arsivlenmis imzalarda sayac imzanin parent imza ile iliskili hali olusturulmak icin
        /// bu metot cagirilir.
        /// </summary>
        /// <param name="parentSignerInfo">Sayac imzanin iliskili oldugu parent imza nesnesi</param>
        /// <param name="counterSignerInfo">Sayac imza nesnesi</param>
        /// <returns>Sayac imza ile iliskilendirilmis parent imza</returns>
        private SignerInfo updateCounterSignatureOnSignerInfo(SignerInfo parentSignerInfo, SignerInfo counterSignerInfo)
        {
            // Rebuilds the parent's unsigned attributes. In every counter-signature attribute (OID
            // 1.2.840.113549.1.9.6) the counter-signer with counterSignerInfo's signature value is
            // replaced by counterSignerInfo, and all other values and attributes are kept in their
            // original order.
            DerSet unsignedAttributes = (DerSet)parentSignerInfo.UnauthenticatedAttributes;
            // Collects Attribute objects, one per original attribute, in enumeration order.
            ArrayList derSequenceList = new ArrayList();
            // The parent must already have unsigned attributes; this method has no catch, so a
            // null set or a failed cast reaches the caller as an exception.
            IEnumerator uEnums = unsignedAttributes.GetEnumerator();
            while (uEnums.MoveNext())
            {
                DerSequence seq = (DerSequence)uEnums.Current;
                Org.BouncyCastle.Asn1.Cms.Attribute att = new Org.BouncyCastle.Asn1.Cms.Attribute(seq);
                if (att.AttrType.Id.Equals("1.2.840.113549.1.9.6"))
                {
                    Asn1Encodable[] newArrs = new Asn1Encodable[att.AttrValues.Count];
                    for (int j = 0; j < newArrs.Length; j++)
                    {
                        SignerInfo csInfo = SignerInfo.GetInstance(att.AttrValues[j]);
                        // Counter-signers are matched by equal signature value. Every match is
                        // replaced, and an attribute with no match is rebuilt with the same
                        // values.
                        newArrs[j] = csInfo.EncryptedDigest.Equals(counterSignerInfo.EncryptedDigest) ? counterSignerInfo : csInfo;
                    }
                    DerSet newSet = new DerSet(newArrs);
                    Org.BouncyCastle.Asn1.Cms.Attribute newAttr = 
                        new Org.BouncyCastle.Asn1.Cms.Attribute(att.AttrType, newSet);
                    derSequenceList.Add(newAttr);
                }
                else
                {
                    derSequenceList.Add(att);
                }
                
            }
            Asn1Encodable[] newArr = new Asn1Encodable[derSequenceList.Count];
            for(int i = 0;i < derSequenceList.Count;i++)
            {
                newArr[i] = (Org.BouncyCastle.Asn1.Cms.Attribute)derSequenceList[i];
            }
            DerSet newSet1 = new DerSet(newArr);

            // Only the unsigned attributes differ from the parent, so the parent signature is
            // unaffected.
            SignerInfo newSinfo = new SignerInfo(
                parentSignerInfo.SignerID,
                parentSignerInfo.DigestAlgorithm,
                parentSignerInfo.AuthenticatedAttributes,
                parentSignerInfo.DigestEncryptionAlgorithm,
                parentSignerInfo.EncryptedDigest,
                newSet1);
            
            return newSinfo;
        }
        
        /// <summary>
        /// Bir imza nesnesinin bulundugu imza bloklu mesaj bilgisinin bytlari verildiginde bu metot
        /// icindeki ArchiveTimestampV2 attribute'ları icinde yer alan zaman damgalarini zaman damgasi 
        /// atilma tarihine gore siralanmis olarak verir.
        /// </summary>
        /// <param name="cmsBytes">Archive timestamp nesneleri aranacak haldeki imza bloklu mesaj bilgisi bytlari</param>
        /// <returns>Bulunan archive time-stamp v2 nesneleri siralanmis bir sekilde iceren arraylist</returns>
        private ArrayList getArchiveTsTokens(byte[] cmsBytes)
        {
            // Errors after parsing are printed and give null, so callers cannot tell a failure
            // from unparsable input.
            try
            {
                CmsSignedData signed = null;
                // Bytes that do not parse as CMS signed data give null without printing anything.
                try
                {
                    signed = new CmsSignedData(cmsBytes);
                }
                catch(Exception)
                {
                    return null;
                }

                ContentInfo ci = signed.ContentInfo;

                // The content is parsed again as a raw SignedData structure to reach the ASN.1
                // signer infos.
                Asn1InputStream aIn = new Asn1InputStream(ci.Content.GetDerEncoded());
                Asn1Sequence asnObj = (Asn1Sequence)aIn.ReadObject();
                SignedData sdObj = SignedData.GetInstance(asnObj); //sd nesnesi

                // Only the first signer info is examined; archive time-stamps on other signers are
                // ignored.
                DerSequence signerInfoss = (DerSequence)sdObj.SignerInfos[0];

                SignerInfo sinfo = new SignerInfo(signerInfoss);

                ArrayList archiveTsTokens = new ArrayList();
                // The null check sits in the loop condition, so a signer with no unsigned
                // attributes yields an empty list, not null.
                for (int i = 0; sinfo.UnauthenticatedAttributes != null && i < sinfo.UnauthenticatedAttributes.Count; i++)
                {
                    DerSequence derSeq = (DerSequence)sinfo.UnauthenticatedAttributes[i];
                    Org.BouncyCastle.Asn1.Cms.Attribute att = new Org.BouncyCastle.Asn1.Cms.Attribute(derSeq);

                    if (att.AttrType.Id.Equals(ARCHIVE_TIMESTAMP_V2_ATTRIBUTE_OBJ_ID))
                    {
                        // Only the first value of each archive time-stamp v2 attribute is taken as
                        // the token.
                        DerSequence attrs2 = (DerSequence)att.AttrValues[0];
                        ContentInfo archiveTsTokenInfo = ContentInfo.GetInstance(attrs2);
                        archiveTsTokens.Add(archiveTsTokenInfo);
                    }
                }

                //Burada siralama islemi yapiliyor ve siralanmis hali donduruluyor tsyler
                ArrayList orderedArchiveTsTokens = new ArrayList();

                // This is a selection sort by generation time. Each pass parses every remaining
                // token, takes the earliest and removes it. Tokens made at 10:05, 10:01 and 10:03
                // come out as 10:01, 10:03, 10:05. With equal times, the strict comparison keeps
                // the one found first.
                while (archiveTsTokens.Count > 0)
                {
                    DateTime min = DateTime.MaxValue;
                    int minIndex = -1;
                    for(int j = 0;j < archiveTsTokens.Count;j++)
                    {
                        TimeStampToken ytsToken = new TimeStampToken((ContentInfo)archiveTsTokens[j]);
                        DateTime genTime = ytsToken.TimeStampInfo.GenTime;
                        if(genTime.CompareTo(min) < 0)
                        {
                            min = genTime;
                            minIndex = j;
                        }
                    }
                    orderedArchiveTsTokens.Add(archiveTsTokens[minIndex]);
                    archiveTsTokens.RemoveAt(minIndex);
                }

                return orderedArchiveTsTokens;
            }
            catch(Exception e)
            {
                System.Console.WriteLine(e.Message);
                System.Console.WriteLine(e.StackTrace);
                return null;
            }
        }
        
        /// <summary>
        /// Bir imza bitinden belirli bir archive timestamp v2'nin sonrasindaki tum archive 
        /// time-stamp v2 attribute'larini silen metottur.
        /// </summary>
        /// <param name="originalSignerInfo">archive timestamp v2 attribute'larinin silineceği imza</param>
        /// <param name="tokenToStartRemoving">silme islemine belirtilen ts den sonra devam edilir.</param>
        /// <returns>Belirtilen archive time-stamp v2 sonrasindaki tum arhive time-stamplari silinmis imza</returns>
        private SignerInfo removeNewArchiveTokens(SignerInfo originalSignerInfo, ContentInfo tokenToStartRemoving)
        {
            try
            {
                // The generation time of the given token is the cutoff for removal.
                TimeStampToken tstst = new TimeStampToken(tokenToStartRemoving);
                DateTime beginTime = tstst.TimeStampInfo.GenTime;

                ArrayList attrsNew = new ArrayList();
                // A signer with no unsigned attributes throws here, and the catch turns that into
                // null.
                for (int i = 0; i < originalSignerInfo.UnauthenticatedAttributes.Count; i++)
                {
                    DerSequence derSeq = (DerSequence)originalSignerInfo.UnauthenticatedAttributes[i];
                    Org.BouncyCastle.Asn1.Cms.Attribute att = new Org.BouncyCastle.Asn1.Cms.Attribute(derSeq);

                    if (att.AttrType.Id.Equals(ARCHIVE_TIMESTAMP_V2_ATTRIBUTE_OBJ_ID))
                    {
                        DerSequence attrs2 = (DerSequence)att.AttrValues[0];
                        ContentInfo archiveTsTokenInfo = ContentInfo.GetInstance(attrs2);
                        TimeStampToken archiveTsToken = new TimeStampToken((ContentInfo)archiveTsTokenInfo);
                        DateTime thisTime = archiveTsToken.TimeStampInfo.GenTime;
                        // Only strictly earlier tokens are kept, so the given token and any with
                        // the same time are removed too. For tokens at 09:00, 10:00 and 11:00 with
                        // a 10:00 cutoff, only 09:00 remains.
                        if(thisTime.CompareTo(beginTime) < 0)
                        {
                            attrsNew.Add(originalSignerInfo.UnauthenticatedAttributes[i]);
                        }
                    }
                    else
                    {
                        // Attributes that are not archive time-stamps are always kept, in their
                        // original relative order.
                        attrsNew.Add(originalSignerInfo.UnauthenticatedAttributes[i]);
                    }
                }

                Asn1Encodable[] arrNew = new Asn1Encodable[attrsNew.Count];
                for (int i = 0; i < attrsNew.Count; i++)
                {
                    arrNew[i] = (DerSequence)attrsNew[i];
                }

                Asn1EncodableVector v = new Asn1EncodableVector(arrNew);
                // The kept attributes are wrapped in a BerSet for the rebuilt unsigned attributes.
                Asn1Set newVals = new BerSet(v);

                // The SignerInfo is rebuilt by hand as a seven-element sequence. Version is copied
                // as is, signed attributes go under implicit [0], and unsigned attributes under
                // implicit [1].
                Asn1Encodable[] arrNewVals = new Asn1Encodable[7];
                arrNewVals[0] = originalSignerInfo.Version;
                arrNewVals[1] = originalSignerInfo.SignerID;
                arrNewVals[2] = originalSignerInfo.DigestAlgorithm;
                BerTaggedObject authAttrs = new BerTaggedObject(false, 0, originalSignerInfo.AuthenticatedAttributes);
                arrNewVals[3] = authAttrs;
                arrNewVals[4] = originalSignerInfo.DigestEncryptionAlgorithm;
                arrNewVals[5] = originalSignerInfo.EncryptedDigest;
                BerTaggedObject unAuthAttrs = new BerTaggedObject(false, 1, newVals);
                arrNewVals[6] = unAuthAttrs;

                DerSequence newSignerInfo = new DerSequence(arrNewVals);

                // The assembled sequence is parsed back into a SignerInfo, so an inconsistent
                // field surfaces here and gives null.
                SignerInfo newSi = new SignerInfo(newSignerInfo);

                return newSi;
            }
            catch (Exception e)
            {
                System.Console.WriteLine(e.Message);
                System.Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        //Siralama islemlerinde kullaniliyor
        private int compareByteArrays(byte[] array1, byte[] array2)
        {
            // Compares bytes in order, so the first differing byte decides. {1,3} against {1,2,5}
            // returns 1 at index 1. If array2 runs out first it returns 1.
            for (int i = 0; i < array1.Length; i++)
            {
                if (i >= array2.Length)
                    return 1;

                if (array1[i] < array2[i])
                    return -1;

                if (array1[i] > array2[i])
                    return 1;
            }
            // Reached only when array1 is a prefix of array2. Equal length gives 0, and a shorter
            // array1 gives -1, so {1,2} against {1,2,3} returns -1.
            if (array1.Length == array2.Length)
                return 0;
            return -1;
        }

        //Siralama islemlerinde kullaniliyor
        private ArrayList quickSortByteArrays(ArrayList inputByteArrs)
        {
            // An empty list ends the recursion and is returned unchanged.
            if (inputByteArrs.Count == 0)
                return inputByteArrs;

            // The first element is the pivot, so input that is already sorted recurses once per
            // element.
            byte[] pivot = (byte[])inputByteArrs[0];
            ArrayList leftSet = new ArrayList();
            ArrayList rightSet = new ArrayList();
            for (int i = 1; i < inputByteArrs.Count; i++)
            {
                int compRes = compareByteArrays(pivot, (byte[])inputByteArrs[i]);
                // A result below 1 means the pivot is not greater than the element. Equal elements
                // therefore go to the right set, so duplicates are kept and placed after the
                // pivot.
                if (compRes < 1)
                {
                    rightSet.Add((byte[])inputByteArrs[i]);
                }
                else
                {
                    leftSet.Add((byte[])inputByteArrs[i]);
                }
            }
            ArrayList leftSorted = quickSortByteArrays(leftSet);
            ArrayList rightSorted = quickSortByteArrays(rightSet);
            // The result is the sorted smaller elements, then the pivot, then the sorted rest. For
            // {5},{2},{7},{5} the pivot {5} splits into [{2}] and [{7},{5}], giving
            // {2},{5},{5},{7}.
            ArrayList resultSet = new ArrayList();
            for (int i = 0; i < leftSorted.Count; i++)
            {
                resultSet.Add(leftSorted[i]);
            }
            resultSet.Add(pivot);
            for (int i = 0; i < rightSorted.Count; i++)
            {
                resultSet.Add(rightSorted[i]);
            }
            return resultSet;
        }

        //
        //Gonderildigi an verilen asn1 icindeki eleman sayisi kadar byte array okuyor
        //ayrica encode edilmis asn1 isi biter bitmez gonderilecegi icin
        //okurkenki asn1 inputstream ile sadece o encode edilmis asn1
        //encodingini okuyabiliyoruz ki bu olmasa direk asn1 objesi okurken
        //hepsi okunuyordu, bu da asn1 sinif yapisina ters
        //
        //Not: Bu metot aslen x509 certificate v asn1 setinin sadece derEncoding'ine bakarak siralama yapar
        //cunku bunlar aslen byte[] olarak siralanabilmektedirler ve x ile x in farkli encodedhaliyle
        //nesnelerin aslindaki byte[] harflerinin arasindaki mesafe de degismez
        //
        private DerSet lexOrder(DerSet toBeOrderedSet)
        {
            // Any encoding or parsing error is printed and gives null instead of a set.
            try
            {
                ArrayList derEncodings = new ArrayList();
                //each of the objects toBeOrderedSet will be der encoded and pushed here
                for (int i = 0; i < toBeOrderedSet.Count; i++)
                {
                    // Each element is compared by its DER encoding, so the order depends only on
                    // those bytes.
                    byte[] derEncoded = toBeOrderedSet[i].GetDerEncoded();
                    derEncodings.Add(derEncoded);
                }

                // Encodings are sorted in ascending byte order, with a shorter prefix before its
                // extensions.
                ArrayList resultEncodings = quickSortByteArrays(derEncodings);
                Asn1Encodable[] arr = new Asn1Encodable[resultEncodings.Count];
                for (int i = 0; i < resultEncodings.Count; i++)
                {
                    // A separate stream is made for each encoding, so each read decodes exactly
                    // one object from its own bytes.
                    Asn1InputStream in1 = new Asn1InputStream((byte[])resultEncodings[i]);
                    Asn1Encodable o = in1.ReadObject();
                    arr[i] = o;
                }

                // The set is built from the decoded objects in sorted order.
                DerSet set = new DerSet(arr);

                return set;
            }
            catch (Exception e)
            {
                System.Console.WriteLine(e.Message);
                System.Console.WriteLine(e.StackTrace);
                return null;
            }
        }
        #endregion
    }
}
