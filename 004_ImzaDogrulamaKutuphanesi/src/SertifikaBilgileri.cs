/*
 * Parses one DER-encoded X.509 certificate with BouncyCastle and answers questions about it:
 * subject and issuer name attributes, validity dates, serial number, key size, two statement
 * identifiers in one extension, and an address taken from the authority information access
 * extension. All getters read the single private certificate field, which is filled by the
 * byte-array constructor or by sertifikaYukle, and none of them change it. Each getter checks that
 * field first and returns null, -1 or false when no certificate is loaded, so a caller can query
 * in any order without checking first.
 */
namespace ImzaDogrulamaKutuphanesi
{
    public class SertifikaBilgileri
    {
        /// <summary>
        /// The only state: the parsed certificate, or null when nothing has been loaded or parsing
        /// in the constructor failed.
        /// </summary>
        private Org.BouncyCastle.X509.X509Certificate sertifika;

        /// <summary>
        /// Leaves the certificate null, so every getter returns its empty value until
        /// sertifikaYukle succeeds.
        /// </summary>
        public SertifikaBilgileri()
        {
        }

        /// <summary>
        /// Parsing errors do not reach the caller: the message and stack trace go to the console
        /// and the field is left null, so a failed parse is seen only through the getters' null, -1
        /// or false results.
        /// </summary>
        public SertifikaBilgileri(byte[] sertifikaByteDizisi)
        {
            try
            {
                Org.BouncyCastle.X509.X509CertificateParser sertifikaAyristir = new Org.BouncyCastle.X509.X509CertificateParser();
                sertifika = sertifikaAyristir.ReadCertificate(sertifikaByteDizisi);
            }
            catch(System.Exception hata)
            {
                System.Console.WriteLine(hata.Message);
                System.Console.WriteLine(hata.StackTrace);
                sertifika = null;
            }
        }
        
        /// <summary>
        /// Unlike the constructor, a failure here writes nothing to the console and never assigns
        /// the field, so a previously loaded certificate stays in place when false is returned.
        /// True means only that no exception was thrown while parsing.
        /// </summary>
        public bool sertifikaYukle(byte[] sertifikaByteDizisi)
        {
            try
            {
                Org.BouncyCastle.X509.X509CertificateParser sertifikaAyristir = new Org.BouncyCastle.X509.X509CertificateParser();

                sertifika = sertifikaAyristir.ReadCertificate(sertifikaByteDizisi);

                return true;
            }
            catch (System.Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the encoded form of the parsed certificate object, not the caller's original
        /// array.
        /// </summary>
        public byte[] sertifikaAl()
        {
            if (sertifika != null)
            {
                return sertifika.GetEncoded();
            }

            return null;
        }

        public string sertifikaSahibiIsimAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.SubjectDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.3"));//2.5.4.3

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Same pattern as the name getter, for subject attribute type 2.5.4.6.
        /// </summary>
        public string sertifikaSahibiUlkeAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.SubjectDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.6"));//2.5.4.6

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Same pattern, for subject attribute type 2.5.4.8.
        /// </summary>
        public string sertifikaSahibiBolgeAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.SubjectDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.8"));//2.5.4.8

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Same pattern, for subject attribute type 2.5.4.7.
        /// </summary>
        public string sertifikaSahibiSehirAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.SubjectDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.7"));//2.5.4.7

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Same pattern, for subject attribute type 2.5.4.10.
        /// </summary>
        public string sertifikaSahibiKurumAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.SubjectDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.10"));//2.5.4.10

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Same pattern, for subject attribute type 2.5.4.11.
        /// </summary>
        public string sertifikaSahibiKurumsalBirimAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.SubjectDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.11"));//2.5.4.11

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Same pattern, for subject attribute type 2.5.4.12.
        /// </summary>
        public string sertifikaSahibiUnvanAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.SubjectDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.12"));//2.5.4.12

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        public string sertifikaSahibiTanimlayiciNoAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.SubjectDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.5"));//2.5.4.5

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// The long date and time strings follow the current thread culture, so the same
        /// certificate gives different text on machines with different culture settings; callers
        /// should not parse this string back.
        /// </summary>
        public string sertifikaGecerlilikBaslangicAl()
        {
            if(sertifika != null)
            {
                return sertifika.NotBefore.ToLongDateString() + " " + sertifika.NotBefore.ToLongTimeString();
            }

            return null;
        }

        /// <summary>
        /// Same formatting as the start-of-validity getter, applied to the end-of-validity value.
        /// </summary>
        public string sertifikaGecerlilikBitisAl()
        {
            if (sertifika != null)
            {
                return sertifika.NotAfter.ToLongDateString() + " " + sertifika.NotAfter.ToLongTimeString();
            }

            return null;
        }

        /// <summary>
        /// BigInteger.ToString() with no radix gives decimal digits, so a serial stored as hex 0x1F
        /// comes back as "31".
        /// </summary>
        public string sertifikaSeriNoAl()
        {
            if(sertifika != null)
            {
                return sertifika.SerialNumber.ToString();
            }

            return null;
        }

        /// <summary>
        /// Same first-value lookup as the subject getters, but on the issuer name, for attribute
        /// type 2.5.4.3.
        /// </summary>
        public string sertifikaKokIsimAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.IssuerDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.3"));//2.5.4.3

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Issuer-name lookup for attribute type 2.5.4.6.
        /// </summary>
        public string sertifikaKokUlkeAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.IssuerDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.6"));//2.5.4.6

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Issuer-name lookup for attribute type 2.5.4.8.
        /// </summary>
        public string sertifikaKokBolgeAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.IssuerDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.8"));//2.5.4.8

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Issuer-name lookup for attribute type 2.5.4.7.
        /// </summary>
        public string sertifikaKokSehirAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.IssuerDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.7"));//2.5.4.7

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Issuer-name lookup for attribute type 2.5.4.10.
        /// </summary>
        public string sertifikaKokKurumAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.IssuerDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.10"));//2.5.4.10

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Issuer-name lookup for attribute type 2.5.4.11.
        /// </summary>
        public string sertifikaKokKurumsalBirimAl()
        {
            if (sertifika != null)
            {
                System.Collections.ArrayList degerler = sertifika.IssuerDN.GetValues(new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.4.11"));//2.5.4.11

                if (degerler != null && degerler.Count > 0)
                {
                    return (string)degerler[0];
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Returns the key size in bits, or -1 when no certificate is loaded. Elliptic-curve keys
        /// are answered from the curve order; any other key is read as an RSA public key structure
        /// and answered from the modulus, so a 2048-bit modulus returns 2048.
        /// </summary>
        public int sertifikaAnahtarUzunluguAl()
        {
            if (sertifika != null)
            {
                // The TBS part is re-parsed here so its SubjectPublicKeyInfo can be reached on the
                // RSA path; the elliptic-curve branch below does not use it.
                Org.BouncyCastle.Asn1.Asn1Sequence seq =
                     (Org.BouncyCastle.Asn1.Asn1Sequence)Org.BouncyCastle.Asn1.Asn1Object.FromByteArray(sertifika.GetTbsCertificate());

                Org.BouncyCastle.Asn1.X509.TbsCertificateStructure tbsCert =
                    Org.BouncyCastle.Asn1.X509.TbsCertificateStructure.GetInstance(seq);

                // An elliptic-curve key gives the bit length of its curve order (256 for P-256).
                if (sertifika.GetPublicKey() is Org.BouncyCastle.Crypto.Parameters.ECPublicKeyParameters)
                    return ((Org.BouncyCastle.Crypto.Parameters.ECPublicKeyParameters)sertifika.GetPublicKey()).Parameters.N.BitLength;

                // GetPublicKey parses the contents of the subject public key bit string as an
                // ASN.1 object, which for RSA is the modulus and exponent sequence cast here.
                Org.BouncyCastle.Asn1.Asn1Sequence seq2 =
                    (Org.BouncyCastle.Asn1.Asn1Sequence)tbsCert.SubjectPublicKeyInfo.GetPublicKey();

                Org.BouncyCastle.Asn1.X509.RsaPublicKeyStructure key =
                    Org.BouncyCastle.Asn1.X509.RsaPublicKeyStructure.GetInstance(seq2);

                return key.Modulus.BitLength;
            }

            return -1;
        }

        /// <summary>
        /// Returns true only when the extension named here qcStatements holds statements with both
        /// identifiers checked below. Their order does not matter and repeats change nothing. A
        /// missing extension, or a certificate that is not loaded, gives false.
        /// </summary>
        public bool sertifikaNitelikKontroluYap()
        {
            if (sertifika != null)
            {
                Org.BouncyCastle.Asn1.Asn1OctetString qcStatements =
                   sertifika.GetExtensionValue(new Org.BouncyCastle.Asn1.DerObjectIdentifier("1.3.6.1.5.5.7.1.3"));
                if (qcStatements == null)
                    return false;
                // The extension value is an octet string that wraps a DER-encoded sequence of
                // statements, so its bytes are parsed again to reach that sequence.
                byte[] bytesSeq = qcStatements.GetOctets();


                Org.BouncyCastle.Asn1.Asn1InputStream ASNstream = new Org.BouncyCastle.Asn1.Asn1InputStream(bytesSeq);
                Org.BouncyCastle.Asn1.Asn1Sequence ASNseq = (Org.BouncyCastle.Asn1.Asn1Sequence)ASNstream.ReadObject();

                System.Collections.IEnumerator ASNenum = ASNseq.GetEnumerator();
                // Moves the enumerator onto the first statement before the loop reads Current.
                ASNenum.MoveNext();
                
                bool esHsYildizNitelikVarMi = false;
                bool nGYildizNitelikDegerVarMi = false;

                while (ASNenum.Current != null)
                {

                    // Each statement is re-encoded to DER and parsed as its own sequence; only its
                    // first element, the statement identifier, is read and any further elements
                    // are ignored.
                    Org.BouncyCastle.Asn1.Asn1InputStream ASNstreamInside = new Org.BouncyCastle.Asn1.Asn1InputStream(((Org.BouncyCastle.Asn1.Asn1Encodable)ASNenum.Current).GetDerEncoded());
                    Org.BouncyCastle.Asn1.Asn1Sequence ASNseqInside = (Org.BouncyCastle.Asn1.Asn1Sequence)ASNstreamInside.ReadObject();

                    System.Collections.IEnumerator ASNenumInside = ASNseqInside.GetEnumerator();
                    ASNenumInside.MoveNext();

                    Org.BouncyCastle.Asn1.Asn1InputStream ASNstreamOID = new Org.BouncyCastle.Asn1.Asn1InputStream(((Org.BouncyCastle.Asn1.Asn1Encodable)ASNenumInside.Current).GetDerEncoded());
                    Org.BouncyCastle.Asn1.DerObjectIdentifier oid =
                            (Org.BouncyCastle.Asn1.DerObjectIdentifier)ASNstreamOID.ReadObject();

                    // The two flags are set independently, so a certificate carrying only one of
                    // the two identifiers still ends with false.
                    if (oid.Id.Equals("0.4.0.1862.1.1"))
                    {
                        esHsYildizNitelikVarMi = true;
                    }
                    else if (oid.Id.Equals("2.16.792.1.61.0.1.5070.1.1"))
                    {
                        nGYildizNitelikDegerVarMi = true;
                    }

                    // Stops once the outer sequence has no more statements; the loop visits each
                    // statement once.
                    if (!ASNenum.MoveNext())
                        break;
                }

                if (esHsYildizNitelikVarMi)
                {
                    if (nGYildizNitelikDegerVarMi)
                    {
                        return true;
                    }
                }

                return false;
            }

            return false;
        }

        /// <summary>
        /// Scans the authority information access extension for the first access description whose
        /// method equals kok_OID and returns its location as a string. It returns null when no
        /// certificate is loaded, when the extension is absent, or when no description matches;
        /// later matches are never looked at.
        /// </summary>
        public string sertifikayiImzalayanESHSSertifikasiAdresiniAl()
        {
            if(sertifika != null)
            {
                Org.BouncyCastle.Asn1.DerObjectIdentifier kok_OID = new Org.BouncyCastle.Asn1.DerObjectIdentifier("1.3.6.1.5.5.7.48.2");

                Org.BouncyCastle.Asn1.Asn1OctetString uzantiDegeri = sertifika.GetExtensionValue((new Org.BouncyCastle.Asn1.DerObjectIdentifier(
                    Org.BouncyCastle.Asn1.X509.X509Extensions.AuthorityInfoAccess.Id)));

                if(uzantiDegeri == null)
                {
                    return null;
                }
                
                // As with the statements extension, the octet string's bytes must be parsed into a
                // sequence before AuthorityInformationAccess.GetInstance can read it.
                Org.BouncyCastle.Asn1.Asn1InputStream ASNstream = new Org.BouncyCastle.Asn1.Asn1InputStream(uzantiDegeri.GetOctets());
                Org.BouncyCastle.Asn1.Asn1Sequence ASNseq = (Org.BouncyCastle.Asn1.Asn1Sequence)ASNstream.ReadObject();
                
                Org.BouncyCastle.Asn1.X509.AuthorityInformationAccess aia = Org.BouncyCastle.Asn1.X509.AuthorityInformationAccess.GetInstance(ASNseq);

                Org.BouncyCastle.Asn1.X509.AccessDescription[] ad = aia.GetAccessDescriptions();
                
                foreach (Org.BouncyCastle.Asn1.X509.AccessDescription a in ad)
                {
                    if (kok_OID.Equals(a.AccessMethod))
                    {
                        Org.BouncyCastle.Asn1.X509.GeneralName gn = a.AccessLocation;

                        // The GeneralName is re-encoded and parsed back as a tagged object so the
                        // raw contents of the location can be taken as an octet string, whatever
                        // choice of GeneralName it is.
                        Org.BouncyCastle.Asn1.DerTaggedObject taggedName = (Org.BouncyCastle.Asn1.DerTaggedObject)
                            Org.BouncyCastle.Asn1.Asn1Object.FromByteArray(gn.GetDerEncoded());

                        Org.BouncyCastle.Asn1.DerOctetString uriOctets = (Org.BouncyCastle.Asn1.DerOctetString)taggedName.GetObject();
                        byte[] bytesLDAP = uriOctets.GetOctets();

                        // Array.Copy widens each byte to one char of the same numeric value, so
                        // the result has exactly as many characters as the location has bytes.
                        char[] dizinAdresi = new char[bytesLDAP.Length];
                        System.Array.Copy(bytesLDAP, dizinAdresi, bytesLDAP.Length);

                        return new string(dizinAdresi);
                    }
                }

                return null;
            }

            return null;
        }
    }
}
