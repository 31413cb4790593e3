// Stand-in for the TÜBİTAK ESYA API (tr.gov.tubitak.uekae.esya.api.cmssignature.*): CMS signed data with
// CAdES-BES signers and counter-signers made with a card's signer, and the conversion of a signer to ES-X-Long
// (RFC 3161 signature timestamp, complete certificate and revocation references and values), built on the
// ASN.1 classes of BouncyCastle.
using System;
using System.Collections.Generic;
using System.Linq;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.Esf;
using Org.BouncyCastle.Asn1.Ess;
using Org.BouncyCastle.Asn1.Nist;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Asn1.Pkcs;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.X509;
using tr.gov.tubitak.uekae.esya.api.asn.x509;
using tr.gov.tubitak.uekae.esya.api.certificate.validation;
using tr.gov.tubitak.uekae.esya.api.certificate.validation.policy;
using tr.gov.tubitak.uekae.esya.api.cmssignature.attribute;
using tr.gov.tubitak.uekae.esya.api.cmssignature.validation;
using tr.gov.tubitak.uekae.esya.api.common.crypto;
using tr.gov.tubitak.uekae.esya.api.crypto.alg;
using tr.gov.tubitak.uekae.esya.api.infra.tsclient;
using Attribute = Org.BouncyCastle.Asn1.Cms.Attribute;
using ContentInfo = Org.BouncyCastle.Asn1.Cms.ContentInfo;
using I18n = tr.gov.tubitak.uekae.esya.api.common.bundle.I18nSettings;
using SignedData = Org.BouncyCastle.Asn1.Cms.SignedData;
using SignerInfo = Org.BouncyCastle.Asn1.Cms.SignerInfo;
using IssuerAndSerialNumber = Org.BouncyCastle.Asn1.Cms.IssuerAndSerialNumber;
using OtherCertID = Org.BouncyCastle.Asn1.Esf.OtherCertID;
using Time = Org.BouncyCastle.Asn1.Cms.Time;

namespace tr.gov.tubitak.uekae.esya.api.cmssignature
{
    public class SignableByteArray : signature.ISignable
    {
        private readonly byte[] mData;

        public SignableByteArray(byte[] aData)
        {
            mData = aData;
        }

        public byte[] getContentData()
        {
            return mData;
        }

        public byte[] getMessageDigest(DigestAlg aDigestAlg)
        {
            return aDigestAlg.digest(mData);
        }
    }
}

namespace tr.gov.tubitak.uekae.esya.api.cmssignature.attribute
{
    public interface IAttribute
    {
        Attribute getAttribute();
    }

    public class SigningTimeAttr : IAttribute
    {
        private readonly DateTime mTime;

        public SigningTimeAttr(DateTime aTime)
        {
            mTime = aTime;
        }

        public Attribute getAttribute()
        {
            return new Attribute(CmsAttributes.SigningTime, new DerSet(new Time(mTime.ToUniversalTime())));
        }
    }
}

namespace tr.gov.tubitak.uekae.esya.api.cmssignature.validation
{
    public class CertificateValidationException : Exception
    {
        private readonly CertStatusInfo mStatus;

        internal CertificateValidationException(CertStatusInfo aStatus) : base(aStatus.getDetailedMessage())
        {
            mStatus = aStatus;
        }

        public CertStatusInfo getCertStatusInfo()
        {
            return mStatus;
        }
    }
}

namespace tr.gov.tubitak.uekae.esya.api.cmssignature.validation.check
{
    public static class SigningTimeChecker
    {
        /// <summary>How far the signing-time attribute may lie after the signature timestamp.</summary>
        public const long MAX_SIGNING_TIME_TOLERANCE_IN_SECONDS = 300;
    }
}

namespace tr.gov.tubitak.uekae.esya.api.cmssignature.signature
{
    public interface ISignable
    {
        byte[] getContentData();
        byte[] getMessageDigest(DigestAlg aDigestAlg);
    }

    public static class EParameters
    {
        public const string P_VALIDATE_CERTIFICATE_BEFORE_SIGNING = "P_VALIDATE_CERTIFICATE_BEFORE_SIGNING";
        public const string P_CERT_VALIDATION_POLICY = "P_CERT_VALIDATION_POLICY";
        public const string P_TSS_INFO = "P_TSS_INFO";
        public const string P_EXTERNAL_CONTENT = "P_EXTERNAL_CONTENT";
        public const string P_VALIDATE_TIMESTAMP_WHILE_SIGNING = "P_VALIDATE_TIMESTAMP_WHILE_SIGNING";
        public const string P_TOLERATE_SIGNING_TIME_BY_SECONDS = "P_TOLERATE_SIGNING_TIME_BY_SECONDS";
    }

    /// <summary>
    /// Only two values exist in this stub. The ESYA enumeration also has other types, such as
    /// TYPE_EST and TYPE_ESC.
    /// </summary>
    public class ESignatureType
    {
        public static readonly ESignatureType TYPE_BES = new ESignatureType("TYPE_BES");
        public static readonly ESignatureType TYPE_ESXLong = new ESignatureType("TYPE_ESXLong");

        private readonly string mName;

        private ESignatureType(string aName)
        {
            mName = aName;
        }

        public string name()
        {
            return mName;
        }
    }

    public class CMSSignatureException : Exception
    {
        public CMSSignatureException(string aMessage, Exception aInner = null) : base(aMessage, aInner) { }
    }

    /// <summary>CMS SignedData (RFC 5652) holding data content, attached or detached, and its signers.</summary>
    public class BaseSignedData
    {
        private ISignable mContent;
        private bool mAttached = true;
        private readonly List<Signer> mSigners = new List<Signer>();
        private readonly List<X509Certificate> mCertificates = new List<X509Certificate>();
        private Asn1Set mCrls;

        public BaseSignedData()
        {
        }

        /// <summary>Parses DER/BER CMS signed data; throws on any other bytes.</summary>
        public BaseSignedData(byte[] aSignedData)
        {
            SignedData sd;
            try
            {
                ContentInfo ci = ContentInfo.GetInstance(Asn1Object.FromByteArray(aSignedData));
                if (!CmsObjectIdentifiers.SignedData.Equals(ci.ContentType))
                    throw new ArgumentException("content type " + ci.ContentType);
                sd = SignedData.GetInstance(ci.Content);
            }
            catch (Exception ex)
            {
                throw new CMSSignatureException(I18n.text("İmzalı veri çözümlenemedi.", "Not CMS signed data."), ex);
            }
            Asn1OctetString content = (Asn1OctetString)sd.EncapContentInfo.Content;
            mAttached = content != null;
            if (content != null)
                mContent = new SignableByteArray(content.GetOctets());
            if (sd.Certificates != null)
                foreach (Asn1Encodable c in sd.Certificates)
                    if (c.ToAsn1Object() is Asn1Sequence)
                        mCertificates.Add(new X509Certificate(X509CertificateStructure.GetInstance(c)));
            mCrls = sd.CRLs;
            foreach (Asn1Encodable si in sd.SignerInfos)
                mSigners.Add(new Signer(this, null, SignerInfo.GetInstance(si)));
        }

        public void addContent(ISignable aContent)
        {
            addContent(aContent, true);
        }

        /// <summary>aEncapsulate false keeps the content out of the signed data (detached signature).</summary>
        public void addContent(ISignable aContent, bool aEncapsulate)
        {
            mContent = aContent;
            mAttached = aEncapsulate;
        }

        public List<Signer> getSignerList()
        {
            return new List<Signer>(mSigners);
        }

        /// <summary>
        /// aType is ignored in this stub: every signer made here is CAdES-BES with SHA-256 and RSA,
        /// whatever type is asked for. ESYA builds the requested type, for example adding a
        /// signature timestamp for TYPE_EST.
        /// </summary>
        public void addSigner(ESignatureType aType, ECertificate aCertificate, BaseSigner aSigner, List<IAttribute> aOptionalAttributes, Dictionary<string, object> aParameters)
        {
            if (mContent == null)
                throw new CMSSignatureException(I18n.text("İmzalanacak içerik yok.", "There is no content to sign."));
            Signer.checkBeforeSigning(this, aCertificate, aParameters);
            byte[] digest = mContent.getMessageDigest(DigestAlg.SHA256);
            SignerInfo si = Signer.createSignerInfo(aCertificate, aSigner, aOptionalAttributes, CmsObjectIdentifiers.Data, digest);
            mSigners.Add(new Signer(this, null, si));
            addCertificate(aCertificate.asX509Certificate());
        }

        /// <summary>The DER encoding of the ContentInfo holding the signed data.</summary>
        public byte[] getEncoded()
        {
            Asn1EncodableVector digestAlgorithms = new Asn1EncodableVector();
            foreach (Signer s in mSigners)
                if (!digestAlgorithms.Cast<Asn1Encodable>().Contains(s.mSignerInfo.DigestAlgorithm))
                    digestAlgorithms.Add(s.mSignerInfo.DigestAlgorithm);
            Asn1EncodableVector certificates = new Asn1EncodableVector();
            foreach (X509Certificate c in mCertificates)
                certificates.Add(c.CertificateStructure);
            Asn1EncodableVector signerInfos = new Asn1EncodableVector();
            foreach (Signer s in mSigners)
                signerInfos.Add(s.mSignerInfo);
            ContentInfo encapsulated = new ContentInfo(CmsObjectIdentifiers.Data, mAttached && mContent != null ? new DerOctetString(mContent.getContentData()) : null);
            SignedData sd = new SignedData(new DerSet(digestAlgorithms), encapsulated,
                certificates.Count > 0 ? new BerSet(certificates) : null, mCrls, new BerSet(signerInfos));
            return new ContentInfo(CmsObjectIdentifiers.SignedData, sd).GetEncoded(Asn1Encodable.Der);
        }

        internal void addCertificate(X509Certificate aCertificate)
        {
            if (!mCertificates.Contains(aCertificate))
                mCertificates.Add(aCertificate);
        }

        internal List<X509Certificate> getCertificates()
        {
            return mCertificates;
        }
    }

    /// <summary>One SignerInfo of a signed data, or a counter-signature under another signer.</summary>
    public class Signer
    {
        internal SignerInfo mSignerInfo;
        private readonly BaseSignedData mSignedData;
        private readonly Signer mParent;
        private readonly List<Signer> mCounterSigners = new List<Signer>();

        internal Signer(BaseSignedData aSignedData, Signer aParent, SignerInfo aSignerInfo)
        {
            mSignedData = aSignedData;
            mParent = aParent;
            mSignerInfo = aSignerInfo;
            foreach (Attribute a in unsignedAttributes())
                if (a.AttrType.Equals(CmsAttributes.CounterSignature))
                    foreach (Asn1Encodable v in a.AttrValues)
                        mCounterSigners.Add(new Signer(aSignedData, this, SignerInfo.GetInstance(v)));
        }

        public List<Signer> getCounterSigners()
        {
            return new List<Signer>(mCounterSigners);
        }

        /// <summary>
        /// This stub reports only BES or ES-X-Long, depending on whether both certificate values
        /// and revocation values are present. A signer holding only a signature timestamp is still
        /// TYPE_BES here, whereas ESYA would report TYPE_EST.
        /// </summary>
        public ESignatureType getType()
        {
            bool isLong = unsignedAttributes().Any(a => a.AttrType.Equals(PkcsObjectIdentifiers.IdAAEtsCertValues))
                && unsignedAttributes().Any(a => a.AttrType.Equals(PkcsObjectIdentifiers.IdAAEtsRevocationValues));
            return isLong ? ESignatureType.TYPE_ESXLong : ESignatureType.TYPE_BES;
        }

        public ECertificate getSignerCertificate()
        {
            SignerIdentifier sid = mSignerInfo.SignerID;
            foreach (X509Certificate c in mSignedData.getCertificates())
            {
                if (sid.IsTagged)
                {
                    Asn1OctetString ski = c.GetExtensionValue(X509Extensions.SubjectKeyIdentifier);
                    if (ski != null && Asn1OctetString.GetInstance(Asn1Object.FromByteArray(ski.GetOctets())).Equals(Asn1OctetString.GetInstance(sid.ID)))
                        return new ECertificate(c);
                }
                else
                {
                    IssuerAndSerialNumber ias = IssuerAndSerialNumber.GetInstance(sid.ID);
                    if (c.IssuerDN.Equivalent(ias.Name) && c.SerialNumber.Equals(ias.SerialNumber.Value))
                        return new ECertificate(c);
                }
            }
            throw new CMSSignatureException(I18n.text("İmzacı sertifikası bulunamadı.", "The signer certificate was not found."));
        }

        /// <summary>Adds a counter-signature over this signer's signature value.</summary>
        public void addCounterSigner(ESignatureType aType, ECertificate aCertificate, BaseSigner aSigner, List<IAttribute> aOptionalAttributes, Dictionary<string, object> aParameters)
        {
            checkBeforeSigning(mSignedData, aCertificate, aParameters);
            byte[] digest = DigestAlg.SHA256.digest(mSignerInfo.EncryptedDigest.GetOctets());
            SignerInfo si = createSignerInfo(aCertificate, aSigner, aOptionalAttributes, null, digest);
            mCounterSigners.Add(new Signer(mSignedData, this, si));
            mSignedData.addCertificate(aCertificate.asX509Certificate());
            update();
        }

        /// <summary>Only TYPE_ESXLong: adds the signature timestamp (unless there is one), then the complete
        /// certificate and revocation references and values of the signer's chain.</summary>
        public void convert(ESignatureType aType, Dictionary<string, object> aParameters)
        {
            // This stub accepts only ES-X-Long as a target. ESYA also converts signers to other
            // types, such as TYPE_EST.
            if (aType != ESignatureType.TYPE_ESXLong)
                throw new CMSSignatureException("Unsupported conversion: " + aType.name());
            if (getType() == ESignatureType.TYPE_ESXLong)
                throw new CMSSignatureException("Signer is already ESXLong");
            List<Attribute> attributes = unsignedAttributes();
            if (!attributes.Any(a => a.AttrType.Equals(PkcsObjectIdentifiers.IdAASignatureTimeStampToken)))
                attributes.Add(new Attribute(PkcsObjectIdentifiers.IdAASignatureTimeStampToken, new DerSet(signatureTimeStamp(aParameters))));

            ECertificate signerCertificate = getSignerCertificate();
            CertificateChain chain = CertificateValidator.validate(signerCertificate.asX509Certificate(), parameter(aParameters, EParameters.P_CERT_VALIDATION_POLICY) as ValidationPolicy, mSignedData.getCertificates(), DateTime.UtcNow);
            List<OtherCertID> certificateRefs = new List<OtherCertID>();
            foreach (X509Certificate c in chain.Certificates.Skip(1))
                certificateRefs.Add(new OtherCertID(new OtherHash(new OtherHashAlgAndValue(sha256(), DigestAlg.SHA256.digest(c.GetEncoded()))), issuerSerial(c)));
            List<CrlOcspRef> revocationRefs = new List<CrlOcspRef>();
            List<CertificateList> crls = new List<CertificateList>();
            List<BasicOcspResponse> ocsps = new List<BasicOcspResponse>();
            foreach (object revocation in chain.Revocations)
            {
                X509Crl crl = revocation as X509Crl;
                if (crl != null)
                {
                    CertificateList list = CertificateList.GetInstance(Asn1Object.FromByteArray(crl.GetEncoded()));
                    crls.Add(list);
                    revocationRefs.Add(new CrlOcspRef(new CrlListID(new CrlValidatedID(new OtherHash(new OtherHashAlgAndValue(sha256(), DigestAlg.SHA256.digest(crl.GetEncoded()))),
                        new CrlIdentifier(list.Issuer, list.ThisUpdate.ToDateTime()))), null, null));
                }
                else
                {
                    BasicOcspResponse basic = BasicOcspResponse.GetInstance(Asn1Object.FromByteArray(((BasicOcspResp)revocation).GetEncoded()));
                    ocsps.Add(basic);
                    revocationRefs.Add(new CrlOcspRef(null, new OcspListID(new OcspResponsesID(
                        new OcspIdentifier(basic.TbsResponseData.ResponderID, basic.TbsResponseData.ProducedAt.ToDateTime()),
                        new OtherHash(new OtherHashAlgAndValue(sha256(), DigestAlg.SHA256.digest(basic.GetEncoded()))))), null));
                }
            }
            attributes.Add(new Attribute(PkcsObjectIdentifiers.IdAAEtsCertificateRefs, new DerSet(new CompleteCertificateRefs(certificateRefs.ToArray()))));
            attributes.Add(new Attribute(PkcsObjectIdentifiers.IdAAEtsRevocationRefs, new DerSet(new CompleteRevocationRefs(revocationRefs.ToArray()))));
            attributes.Add(new Attribute(PkcsObjectIdentifiers.IdAAEtsCertValues, new DerSet(new CertificateValues(chain.Certificates.Select(c => c.CertificateStructure).ToArray()))));
            attributes.Add(new Attribute(PkcsObjectIdentifiers.IdAAEtsRevocationValues, new DerSet(new RevocationValues(crls.Count > 0 ? crls : null, ocsps.Count > 0 ? ocsps : null, null))));
            setUnsignedAttributes(attributes);
        }

        /// <summary>An RFC 3161 timestamp over this signer's signature value from the server in P_TSS_INFO.</summary>
        private Asn1Encodable signatureTimeStamp(Dictionary<string, object> aParameters)
        {
            TSSettings settings = parameter(aParameters, EParameters.P_TSS_INFO) as TSSettings;
            if (settings == null)
                throw new CMSSignatureException(I18n.text("Zaman damgası sunucusu ayarları verilmedi.", "No timestamp server settings were given."));
            TimeStampRequestGenerator generator = new TimeStampRequestGenerator();
            generator.SetCertReq(true);
            TimeStampRequest request = generator.Generate(settings.getDigestAlg().getOID(),
                settings.getDigestAlg().digest(mSignerInfo.EncryptedDigest.GetOctets()), BigInteger.ValueOf(DateTime.UtcNow.Ticks));
            TimeStampResponse response = new TimeStampResponse(Http.send(settings.getHostUrl(), "application/timestamp-query", request.GetEncoded()));
            response.Validate(request);
            TimeStampToken token = response.TimeStampToken;
            if (token == null)
                throw new CMSSignatureException(I18n.text("Zaman damgası alınamadı: ", "No timestamp was granted: ") + response.GetStatusString());

            if (true.Equals(parameter(aParameters, EParameters.P_VALIDATE_TIMESTAMP_WHILE_SIGNING)))
            {
                X509Certificate tsaCertificate = token.GetCertificates("Collection").GetMatches(token.SignerID).Cast<X509Certificate>().FirstOrDefault();
                if (tsaCertificate == null)
                    throw new CMSSignatureException(I18n.text("Zaman damgası sertifikası bulunamadı.", "The timestamp certificate was not found."));
                token.Validate(tsaCertificate);
                object tolerance = parameter(aParameters, EParameters.P_TOLERATE_SIGNING_TIME_BY_SECONDS);
                Attribute signingTime = signedAttribute(CmsAttributes.SigningTime);
                if (tolerance != null && signingTime != null
                    && Time.GetInstance(signingTime.AttrValues[0]).Date > token.TimeStampInfo.GenTime.AddSeconds(Convert.ToDouble(tolerance)))
                    throw new CMSSignatureException(I18n.text("İmza zamanı zaman damgasından sonra.", "The signing time is later than the timestamp."));
            }
            return Asn1Object.FromByteArray(token.GetEncoded());
        }

        internal static void checkBeforeSigning(BaseSignedData aSignedData, ECertificate aCertificate, Dictionary<string, object> aParameters)
        {
            if (true.Equals(parameter(aParameters, EParameters.P_VALIDATE_CERTIFICATE_BEFORE_SIGNING)))
                CertificateValidator.validate(aCertificate.asX509Certificate(), parameter(aParameters, EParameters.P_CERT_VALIDATION_POLICY) as ValidationPolicy, aSignedData.getCertificates(), DateTime.UtcNow);
        }

        /// <summary>A CAdES-BES SignerInfo: content type (not for counter-signatures), the given attributes,
        /// message digest and ESS signing-certificate-v2, signed by the card with SHA256withRSA.</summary>
        internal static SignerInfo createSignerInfo(ECertificate aCertificate, BaseSigner aSigner, List<IAttribute> aOptionalAttributes, DerObjectIdentifier aContentType, byte[] aMessageDigest)
        {
            X509Certificate certificate = aCertificate.asX509Certificate();
            Asn1EncodableVector signed = new Asn1EncodableVector();
            if (aContentType != null)
                signed.Add(new Attribute(CmsAttributes.ContentType, new DerSet(aContentType)));
            if (aOptionalAttributes != null)
                foreach (IAttribute a in aOptionalAttributes)
                    signed.Add(a.getAttribute());
            signed.Add(new Attribute(CmsAttributes.MessageDigest, new DerSet(new DerOctetString(aMessageDigest))));
            EssCertIDv2 certId = new EssCertIDv2(DigestAlg.SHA256.digest(certificate.GetEncoded()), issuerSerial(certificate));
            signed.Add(new Attribute(PkcsObjectIdentifiers.IdAASigningCertificateV2, new DerSet(new SigningCertificateV2(new[] { certId }))));
            DerSet signedAttributes = new DerSet(signed);
            byte[] signature = aSigner.sign(signedAttributes.GetEncoded(Asn1Encodable.Der));
            return new SignerInfo(new SignerIdentifier(new IssuerAndSerialNumber(certificate.IssuerDN, certificate.SerialNumber)), sha256(),
                signedAttributes, new AlgorithmIdentifier(PkcsObjectIdentifiers.RsaEncryption, DerNull.Instance), new DerOctetString(signature), null);
        }

        private static AlgorithmIdentifier sha256()
        {
            return new AlgorithmIdentifier(NistObjectIdentifiers.IdSha256, DerNull.Instance);
        }

        private static IssuerSerial issuerSerial(X509Certificate aCertificate)
        {
            return new IssuerSerial(new GeneralNames(new GeneralName(aCertificate.IssuerDN)), new DerInteger(aCertificate.SerialNumber));
        }

        private static object parameter(Dictionary<string, object> aParameters, string aName)
        {
            object value = null;
            if (aParameters != null)
                aParameters.TryGetValue(aName, out value);
            return value;
        }

        private Attribute signedAttribute(DerObjectIdentifier aType)
        {
            if (mSignerInfo.AuthenticatedAttributes == null)
                return null;
            return mSignerInfo.AuthenticatedAttributes.Cast<Asn1Encodable>().Select(Attribute.GetInstance).FirstOrDefault(a => a.AttrType.Equals(aType));
        }

        private List<Attribute> unsignedAttributes()
        {
            if (mSignerInfo.UnauthenticatedAttributes == null)
                return new List<Attribute>();
            return mSignerInfo.UnauthenticatedAttributes.Cast<Asn1Encodable>().Select(Attribute.GetInstance).ToList();
        }

        private void setUnsignedAttributes(List<Attribute> aAttributes)
        {
            Asn1EncodableVector v = new Asn1EncodableVector();
            foreach (Attribute a in aAttributes)
                v.Add(a);
            mSignerInfo = new SignerInfo(mSignerInfo.SignerID, mSignerInfo.DigestAlgorithm, mSignerInfo.AuthenticatedAttributes,
                mSignerInfo.DigestEncryptionAlgorithm, mSignerInfo.EncryptedDigest, v.Count > 0 ? new BerSet(v) : null);
            if (mParent != null)
                mParent.update();
        }

        /// <summary>Writes the current counter-signers back into this signer's counter-signature attribute.</summary>
        private void update()
        {
            List<Attribute> attributes = unsignedAttributes().Where(a => !a.AttrType.Equals(CmsAttributes.CounterSignature)).ToList();
            if (mCounterSigners.Count > 0)
            {
                Asn1EncodableVector values = new Asn1EncodableVector();
                foreach (Signer s in mCounterSigners)
                    values.Add(s.mSignerInfo);
                attributes.Add(new Attribute(CmsAttributes.CounterSignature, new BerSet(values)));
            }
            setUnsignedAttributes(attributes);
        }
    }
}
