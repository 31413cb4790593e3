/*
 * Checks archived revocation data against the references kept for it, checks certificates against
 * given OCSP responses or CRLs, and fetches missing intermediate issuer certificates. The two
 * compare methods match a stored CRL or OCSP reference against the actual object by issuer or
 * responder, time, number and digest, and return a status code; most catch blocks also store the
 * exception in escxlongDogrulamaException. The certificate checks confirm that a response or list
 * belongs to the certificate before handing it to OCSPIslemleri or CRLIslemleri, and
 * getMessageForRevocationCheckResult turns the resulting codes into Turkish messages.
 * altKokleriOtomatikIndir climbs the issuer chain by downloading each issuer from the address
 * named in the certificate, appending verified intermediates to kokler.
 */
using System;
using System.Collections;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Ocsp;
using System.Net;
using KontrolIslemleri;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.Esf;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Asn1.Ocsp;

namespace ImzaDogrulamaKutuphanesi
{
	/// <summary>
	/// Özetle, dış kaynaklar olmadan doğrulanamayacak
	/// imzanın da doğrulanabilmesi için gerekli kontrol
	/// verisininin oluşturulmasını sağlar. Gerekli kontrol
	/// verileri arşivleme imza nesnesine eklenip getirilebilir.
	/// </summary>
	public partial class ArsivlemeNesnesi
	{
		/// <summary>
		/// Instance defaults set when the object is created; the two hash defaults both start as
		/// SHA_256.
		/// </summary>
		private int minimumAnahtarUzunlugu= 2048;
		private int zamanDamgasiGunLimiti= 30;
		private string tsReqHashAlgorithm = SHA_256;
		private string referansOzetAlgoritmasi = SHA_256;

		/// <summary>
		/// Doğrulamaları verilen CRL nesnesindeki verilerle kontrol edip
		/// sonucu döndürür.
		/// </summary>
		/// <param name="crlValId">CRL nesnesindeki veri referansı.</param>
		/// <param name="crl">Kontrol edilmek istenen CRL nesnesi.</param>
		/// <returns>Sonuçlar</returns>
		private int compareCrlRefWithValue(CrlValidatedID crlValId, CertificateList crl)
		{
			byte[] bytes, extOctets, crlHash;
			X509Extension x509Ext;
			DerInteger extInt;
			IDigest hashAlgorithm;
			int result;

			try
			{
				// The DER bytes are taken first because the reference digest is computed over this
				// exact encoding.
				bytes = crl.GetDerEncoded();
				// If the issuer has no CN, indexing [0] throws here, so the method returns
				// REF_CRL_EXCEPTION before any comparison.
				Console.WriteLine("In compareCrlRefWithValue, Issuer CN = " + (String) crl.Issuer.GetValues(X509Name.CN)[0]);

				// Issuer, time and number are checked only when the reference carries a
				// CrlIdentifier; otherwise only the digest decides.
				if (crlValId.CrlIdentifier != null)
				{
					if (!crlValId.CrlIdentifier.CrlIssuer.Equivalent(crl.Issuer))
					{
						return REF_CRL_NAME_ERROR;
					}

					DateTime time = crlValId.CrlIdentifier.CrlIssuedTime;
					// CompareTo demands exact equality, so a reference time one second off from
					// ThisUpdate still yields REF_CRL_TIME_ERROR.
					if (time.CompareTo(crl.ThisUpdate.ToDateTime()) != 0)
					{
						return REF_CRL_TIME_ERROR;
					}

					// If the CRL lacks this extension the number check is skipped and passes,
					// rather than failing.
					if (crlValId.CrlIdentifier.CrlNumber != null)
					{
						x509Ext = crl.TbsCertList.Extensions.GetExtension(new DerObjectIdentifier("2.5.29.20"));

						if(x509Ext != null)
						{
							extOctets = x509Ext.Value.GetOctets();
							// The extension value is an OCTET STRING wrapping a DER INTEGER, so it
							// is parsed again to reach the number.
							extInt = (DerInteger) Asn1Object.FromByteArray(extOctets);
							if (crlValId.CrlIdentifier.CrlNumber.CompareTo(extInt.Value) != 0)
							{
								return REF_CRL_NUMBER_ERROR;
							}
						}
					}
				}

				Console.WriteLine("Starting hash check");

				// When the reference names no hash algorithm, SHA_1 is used. An OID that
				// getDigestObject does not know gives null, so BlockUpdate throws and the result
				// becomes REF_CRL_EXCEPTION.
				crlHash = crlValId.CrlHash.GetHashValue();
				hashAlgorithm = null;
				if (crlValId.CrlHash.HashAlgorithm != null)
				{
					hashAlgorithm = getDigestObject(crlValId.CrlHash.HashAlgorithm.ObjectID.Id);
				}
				else
				{
					hashAlgorithm = getDigestObject(SHA_1);
				}

				hashAlgorithm.BlockUpdate(bytes, 0, bytes.Length);

				byte[] hashVal = new byte[hashAlgorithm.GetDigestSize()];
				hashAlgorithm.DoFinal(hashVal, 0);
				if (!DogrulamaNesnesi.areByteArraysEqual(crlHash, hashVal))
				{
					Console.WriteLine("Hash error");
					return REF_CRL_HASH_ERROR;
				}

				Console.WriteLine("Hash OK");
				result = REF_CRL_OK;
			}
			catch (Exception e)
			{
				escxlongDogrulamaException = e;
				Console.WriteLine(e.Message);
				Console.WriteLine(e.StackTrace);
				result = REF_CRL_EXCEPTION;
			}
			return result;
		}

		/// <summary>
		/// Doğrulamaları verilen OCSP cevabıyla kontrol edip
		/// sonucu döndürür.
		/// </summary>
		/// <param name="responseId">OCSP cevabı içeriğindeki referans veri.</param>
		/// <param name="basicOcspResp">Kontrol edilecek OCSP cevabı</param>
		/// <returns>Sonuçlar</returns>
		private int compareOcspRefWithValue(OcspResponsesID responseId,
			Org.BouncyCastle.Asn1.Ocsp.BasicOcspResponse basicOcspResp)
		{
			byte[] id1, id2, basicOcspRespEncoded, hashValue, calculatedHash;
			IDigest hashDigest;
			int result;

			try
			{
				// Responder IDs are compared as DER encodings, byte for byte, so the same
				// responder encoded in another ResponderID form does not match.
				id1 = responseId.OcspIdentifier.OcspResponderID.GetDerEncoded();
				id2 = basicOcspResp.TbsResponseData.ResponderID.GetDerEncoded();
				if (!DogrulamaNesnesi.areByteArraysEqual(id1, id2))
				{
					return REF_OCSP_ID_ERROR;
				}

				DateTime time1 = responseId.OcspIdentifier.ProducedAt;
				if (time1.CompareTo(basicOcspResp.TbsResponseData.ProducedAt.ToDateTime()) != 0)
				{
					return REF_OCSP_TIME_ERROR;
				}

				basicOcspRespEncoded = basicOcspResp.GetDerEncoded();
				// A reference without OcspRepHash is accepted on responder ID and time alone.
				if(responseId.OcspRepHash != null)
				{
					hashValue = responseId.OcspRepHash.GetHashValue();
					hashDigest = null;
					if (responseId.OcspRepHash.HashAlgorithm != null)
					{
						hashDigest = getDigestObject(responseId.OcspRepHash.HashAlgorithm.ObjectID.Id);
					}
					else
					{
						hashDigest = getDigestObject(SHA_1);
					}

					hashDigest.BlockUpdate(basicOcspRespEncoded, 0, basicOcspRespEncoded.Length);

					calculatedHash = new byte[hashDigest.GetDigestSize()];
					hashDigest.DoFinal(calculatedHash, 0);
					if (!DogrulamaNesnesi.areByteArraysEqual(hashValue, calculatedHash))
					{
						return REF_OCSP_HASH_ERROR;
					}
				}
				result = REF_OCSP_OK;
			}
			catch (Exception e)
			{
				escxlongDogrulamaException = e;
				Console.WriteLine(e.Message);
				Console.WriteLine(e.StackTrace);
				result = REF_OCSP_EXCEPTION;
			}
			return result;
		}

		private X509Certificate findCertificateMatchingGivenBasicOCSPResp(
			Org.BouncyCastle.Asn1.Ocsp.BasicOcspResponse boresp,
			ArrayList sortedChainOfCerts)
		{
			try
			{
				X509Certificate cert, issuerCertPossibility;
				// Walks from the last entry down, pairing each certificate with the one before it
				// as its issuer. For [root, sub, leaf] it tries leaf/sub, then sub/root, then
				// root/root, and the first match from the end wins.
				for (int i = sortedChainOfCerts.Count - 1; i >= 0; i--)
				{
					cert = (X509Certificate) sortedChainOfCerts[i];
					issuerCertPossibility = null;
					if (i > 0)
					{
						issuerCertPossibility = (X509Certificate) sortedChainOfCerts[i-1];
					}
					else
					{
						// The first entry has no predecessor, so it is paired with itself, which
						// matches only when the response was issued for a self-issued certificate.
						issuerCertPossibility = (X509Certificate) sortedChainOfCerts[i];
					}

					if(isGivenBasicOCSPRespForGivenCert(boresp, cert, issuerCertPossibility))
					{
						return cert;
					}
				}
				return null;
			}
			catch (Exception e)
			{
				escxlongDogrulamaException = e;
				Console.WriteLine(e.Message);
				Console.WriteLine(e.StackTrace);
				return null;
			}
		}

		private bool isGivenBasicOCSPRespForGivenCert(
			Org.BouncyCastle.Asn1.Ocsp.BasicOcspResponse boresp,
			X509Certificate cert, X509Certificate issuerCert)
		{
			try
			{
				BasicOcspResp basicOcspResp = new BasicOcspResp(boresp);
				// Only the first SingleResp is examined. An empty Responses list throws, and the
				// method returns false.
				SingleResp singResp = basicOcspResp.Responses[0];
				CertificateID id = singResp.GetCertID();
				// A match needs both the issuer name and key hashes in the CertificateID and the
				// serial number to agree; serial alone is not enough.
				if(id.MatchesIssuer(issuerCert))
				{
					if(id.SerialNumber.Equals(cert.SerialNumber))
					{
						return true;
					}
				}
				return false;
			}
			catch (Exception e)
			{
				escxlongDogrulamaException = e;
				Console.WriteLine(e.Message);
				Console.WriteLine(e.StackTrace);
				return false;
			}
		}

		private int checkCertWithGivenBasicOCSPResp(X509Certificate cert,
			X509Certificate issuerCert,
			ArrayList trustedCerts,
			Org.BouncyCastle.Asn1.Ocsp.BasicOcspResponse boresp, DateTime referansZaman,
			ArrayList availableCrls)
		{
			try
			{
				BasicOcspResp basicOcspResp = new BasicOcspResp(boresp);
				SingleResp singResp = basicOcspResp.Responses[0];
				CertificateID id = singResp.GetCertID();
				if(id.MatchesIssuer(issuerCert))
				{
					if(id.SerialNumber.Equals(cert.SerialNumber))
					{
						OCSPIslemleri ocspIslemleri = new OCSPIslemleri();
						// The responder certificate is validated offline, using only trustedCerts
						// and the supplied CRLs at referansZaman.
						ocspIslemleri.setCevapSertifikasiCevrimiciKontrol(false);
						ocspIslemleri.eshsSertifikaListesiYukle(trustedCerts);
						int result = ocspIslemleri.verilenCevabiKontrolEt(boresp.GetDerEncoded(), referansZaman, availableCrls);
						// The chain result is saved only for this code, because the message for
						// OCSP_YANIT_DOGRULAMA_SERTIFIKASI_DOGRULANAMADI reads
						// sonOcspZincirKontrolSonucu.
						if(result == OCSP_YANIT_DOGRULAMA_SERTIFIKASI_DOGRULANAMADI)
						{
							this.sonOcspZincirKontrolSonucu = ocspIslemleri.sonZincirKontrolSonucuAl();
						}
						return result;
					}
				}
				// This is returned when the response is not for this certificate; any exception,
				// including a malformed response, maps to OCSP_YANIT_GECERSIZ instead.
				return OCSP_CEVABI_VERILEN_SERTIFIKA_ICIN_DEGIL;
			}
			catch (Exception e)
			{
				escxlongDogrulamaException = e;
				Console.WriteLine(e.Message);
				Console.WriteLine(e.StackTrace);
				return OCSP_YANIT_GECERSIZ;
			}
		}

		private int checkCertWithGivenCRL(X509Certificate cert, X509Certificate issuerCert, CertificateList crl, DateTime referansZaman)
		{
			try
			{
				SertifikaBilgileri sBil= new SertifikaBilgileri();
				sBil.sertifikaYukle(cert.GetEncoded());
				
				// Used only for logging, but a CRL issuer without a CN makes this throw, and the
				// whole check returns IPTAL_LISTESI_ISLENIRKEN_HATA_OLUSTU.
				String aranilanCRLSahibi = (String) crl.Issuer.GetValues(X509Name.CN)[0];
				Console.WriteLine("Checking cert with given CRL, cn = " + sBil.sertifikaSahibiIsimAl() + "   crl by= " + aranilanCRLSahibi);

				// Matching is by issuer name only; the signature and the revocation entry are left
				// to CRLIslemleri.
				if(!crl.Issuer.Equivalent(cert.IssuerDN))
				{
					return IPTAL_LISTESI_VERILEN_SERTIFIKA_ICIN_DEGIL;
				}

				CRLIslemleri crlIslemleri = new CRLIslemleri();
				
				return crlIslemleri.verilenCrlIleKontrolYap(crl.GetDerEncoded(), cert, issuerCert, referansZaman);
			}
			catch (Exception e)
			{
				Console.WriteLine(e.Message);
				Console.WriteLine(e.StackTrace);
				return IPTAL_LISTESI_ISLENIRKEN_HATA_OLUSTU;
			}
		}

		private String getMessageForRevocationCheckResult(int revCheckRes, X509Certificate checkedCert)
		{
			// When the subject has no CN, cn is null, and concatenation treats it as empty, so the
			// message starts without a name.
			String cn = getCommonName(checkedCert.SubjectDN);
			switch(revCheckRes)
			{
				case OCSP_YANIT_GECERSIZ:
				{
					return cn + " isimli sertifika için verilen OCSP cevabı geçersiz";
				}
				case OCSP_SERTIFIKA_GECERLI:
				{
					return cn + " isimli sertifika OCSP kontrolüne göre geçerli";
				}
				case OCSP_SERTIFIKA_IPTAL_EDILMIS:
				{
					return cn + " isimli sertifika OCSP kontrolüne göre iptal edilmiş";
				}
				case OCSP_SERTIFIKA_BILINMIYOR:
				{
					return cn + " isimli sertifika OCSP kontrolüne göre ESHS tarafından bilinmiyor";
				}
				case OCSP_YANIT_BILINMEYEN_IMZA_ALGORITMASI:
				{
					return cn + " isimli sertifika için verilen OCSP cevabı üzerindeki imza algoritması desteklenmiyor";
				}
				case OCSP_YANIT_DOGRULAMA_ISLEMINDE_HATA:
				{
					return cn + " isimli sertifika için verilen OCSP cevabı doğrulama işleminde hata";
				}
				case OCSP_YANIT_ZAMANI_YANIT_SERTIFIKASI_GECERLILIK_SURESI_ILE_UYUMSUZ:
				{
					return cn + " isimli sertifika için verilen OCSP cevabının zamanı yanıt doğrulama sertifikasının süresi dışında";
				}
				case OCSP_YANIT_ZAMANI_REFERANS_ZAMAN_ILE_UYUMSUZ:
				{
					return cn + " isimli sertifika için verilen OCSP cevabı referans zamandan eski";
				}
				case OCSP_YANIT_DOGRULAMA_SERTIFIKASI_BULUNAMADI:
				{
					return cn + " isimli sertifika için verilen OCSP cevabında yanıt doğrulama sertifikası bulunamadı";
				}
				case OCSP_YANIT_DOGRULAMA_SERTIFIKASI_SURE_HATASI:
				{
					return cn + " isimli sertifika için verilen OCSP cevabı doğrulama sertifikası geçerlilik süresi sona ermiş";
				}
				case OCSP_YANIT_DOGRULAMA_SERTIFIKASI_CRL_HATASI:
				{
					return cn + " isimli sertifika için verilen OCSP cevabı doğrulama sertifikası SİL kontrolüyle doğrulanamadı";
				}
				case OCSP_YANIT_DOGRULAMA_SERTIFIKASI_DOGRULANAMADI:
				{
					// Relies on sonOcspZincirKontrolSonucu saved by the most recent
					// checkCertWithGivenBasicOCSPResp call on this object that returned this code.
					return cn + " isimli sertifika için verilen OCSP cevabı doğrulama sertifikası güvenilir sertifikalarla doğrulanamadı: " + sonOcspZincirKontrolSonucu.dogrulamaSonucMesajiAl();
				}
				case OCSP_CEVABI_VERILEN_SERTIFIKA_ICIN_DEGIL:
				{
					return "OCSP cevabı " + cn + " isimli sertifika için oluşturulmamış";
				}
				case CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI:
				{
					return cn + " isimli sertifika SİL kontrolüne göre geçerli";
				}
				case CRL_KONTROLUNE_GORE_SERTIFIKA_IPTAL_EDILMIS:
				{
					return cn + " isimli sertifika SİL kontrolüne göre iptal edilmiş";
				}
				case CRL_DOSYA_YAPISI_BOZUK:
				{
					return cn + " isimli sertifika için verilen SİL dosya yapısı bozuk";
				}
				case CRL_DOSYASI_ESKI:
				{
					return cn + " isimli sertifika için verilen SİL dosyası geçerlilik süresi uygun değil";
				}
				case CRL_DOSYASI_UZERINDEKI_IMZA_GECERSIZ:
				{
					return cn + " isimli sertifika için verilen SİL dosyası üzerindeki imza geçerli değil";
				}
				case CRL_DOSYASINI_IMZALAYAN_ESHS_SERTIFIKASI_BILINMIYOR:
				{
					return cn + " isimli sertifika için verilen SİL dosyası güvenilir sertifikalarla doğrulanamadı";
				}
				case CRL_KONTROLUNDE_ISTEMCI_HATASI:
				{
					return cn + " isimli sertifika için verilen SİL dosyası kontrol edilirken hata oluştu";
				}
				case IPTAL_KAYDI_BULUNAMADI:
				{
					return cn + " isimli sertifika için iptal kontrolü bilgisi bulunamadı";
				}
				case IPTAL_KAYDI_KONTROLUNDE_HATA_OLUSTU:
				{
					return cn + " isimli sertifika için iptal kontrolü bilgileri işlenirken hata oluştu";
				}
			}
			// Codes not listed above yield an empty string, not an exception.
			return "";
		}

		private String getCommonName(X509Name givenName)
		{
			try
			{
				// GetValues returns every CN value in order; only the first is used, and a missing
				// CN throws and becomes null.
				return (String) givenName.GetValues(X509Name.CN)[0];
			}
			catch (Exception )
			{
				return null;
			}
		}

		private IDigest getDigestObject(String algorithmOid)
		{
			try
			{
				// OIDs are matched as exact dotted strings; any other algorithm, including a null
				// OID that throws inside the try, yields null, which callers must handle.
				if(algorithmOid.Equals(SHA_1))
				{
					return new Sha1Digest();
				}
				else if (algorithmOid.Equals(SHA_224))
				{
					return new Sha224Digest();
				}
				else if (algorithmOid.Equals(SHA_256))
				{
					return new Sha256Digest();
				}
				else if (algorithmOid.Equals(SHA_384))
				{
					return new Sha384Digest();
				}
				else if (algorithmOid.Equals(SHA_512))
				{
					return new Sha512Digest();
				}
				else if (algorithmOid.Equals(WHIRLPOOL))
				{
					return new WhirlpoolDigest();
				}
				else
				{
					return null;
				}
			}
			catch (Exception e)
			{
				Console.WriteLine(e.Message);
				Console.WriteLine(e.StackTrace);
				return null;
			}
		}
		
		public bool altKokleriOtomatikIndir(X509Certificate toBeVerifiedCert)
		{
			// kokler may still be null on first use; it is created here so findDirectIssuer can
			// iterate it.
			if(kokler == null)
			{
				kokler = new ArrayList();
			}
			return downloadSubRootChainIfNotInStore(toBeVerifiedCert);
		}

		private bool downloadSubRootChainIfNotInStore(X509Certificate toBeVerifiedCert)
		{
			// Starts each top-level download with an empty list of already-fetched certificates,
			// used to detect loops.
			return downloadSubRootChainIfNotInStore(toBeVerifiedCert, new ArrayList());
		}

		private bool downloadSubRootChainIfNotInStore(X509Certificate toBeVerifiedCert, ArrayList indirilenler)
		{
			try
			{
				// Stops as soon as the store holds a certificate whose subject matches the issuer
				// name and whose key verifies the signature.
				X509Certificate issuerCert = findDirectIssuer(toBeVerifiedCert, kokler);
				if(issuerCert != null)
				{
					return true;
				}
				Console.WriteLine("Direct issuer not in store");

				SertifikaBilgileri certB = new SertifikaBilgileri(toBeVerifiedCert.GetEncoded());
				String issuerCertAddress = certB.sertifikayiImzalayanESHSSertifikasiAdresiniAl();
				if(issuerCertAddress == null)
				{
					Console.WriteLine("Issuer cert address null");
					return false;
				}
				Console.WriteLine("Issuer cert address = " + issuerCertAddress);
				WebClient client = new WebClient();
				// The certificate data comes from the address stored in the certificate itself;
				// download or parse failures fall through to the outer catch and return false.
				byte[] issuerBytes = client.DownloadData(issuerCertAddress);
				X509CertificateParser parser = new X509CertificateParser();
				X509Certificate downloadedIssuerCert = parser.ReadCertificate(issuerBytes);
				if(downloadedIssuerCert == null)
				{
					Console.WriteLine("Issuer cert could not be read");
					return false;
				}
				Console.WriteLine("Downloaded : " + downloadedIssuerCert.SubjectDN.ToString());
				// A certificate already fetched in this walk means the chain loops, so the climb
				// stops instead of recursing.
				if(indirilenler.Contains(downloadedIssuerCert))
				{
					Console.WriteLine("Issuer cert chain loops back to an already downloaded cert");
					return false;
				}

				// The download is used only if its subject equals the issuer name and its key
				// verifies this certificate's signature.
				if(toBeVerifiedCert.IssuerDN.Equivalent(downloadedIssuerCert.SubjectDN))
				{
					try
					{
						toBeVerifiedCert.Verify(downloadedIssuerCert.GetPublicKey());
					}
					catch (Exception )
					{
						Console.WriteLine("tobeVerifiedCert can not be verified by downloaded issuer cert");
						return false;
					}
				}
				else
				{
					Console.WriteLine("tobeVerifiedCert can not be verified by downloaded issuer cert");
					return false;
				}

				// A self-issued download is a root. Even when its self-signature verifies, it is
				// not added, so the walk fails unless the root is already in kokler.
				if(downloadedIssuerCert.SubjectDN.Equivalent(downloadedIssuerCert.IssuerDN))
				{
					try
					{
						downloadedIssuerCert.Verify(downloadedIssuerCert.GetPublicKey());
					}
					catch (Exception )
					{
						Console.WriteLine("issuer cert verification failure");
						return false;
					}
					Console.WriteLine("downloaded root cert is not in store");
					return false;
				}
				else
				{
					// Recorded before recursing so that a later download of the same certificate
					// is caught at the loop check.
					indirilenler.Add(downloadedIssuerCert);
					if(!downloadSubRootChainIfNotInStore(downloadedIssuerCert, indirilenler))
					{
						return false;
					}
					// Added only after the rest of the chain succeeds, so higher certificates
					// enter kokler first. For leaf→I2→I1→R with R stored, the walk downloads I2,
					// then I1, finds R, adds I1 and then I2.
					kokler.Add(downloadedIssuerCert);
					Console.WriteLine("issuer cert added to store");
					return true;
				}
			}
			catch (Exception e)
			{
				Console.WriteLine(e.Message);
				Console.WriteLine(e.StackTrace);
				return false;
			}
		}

		// Verilen sertifikayla doğrudan ilişkili bir sertifika varsa onu döndürür.
		// Yoksa null değerini döndürür.
		private X509Certificate findDirectIssuer(X509Certificate tbvcert, ArrayList kokler)
		{
			// Name matching comes first and gathers every candidate, since several stored
			// certificates can share a subject name.
			ArrayList possibles = new ArrayList();
			int i;
			for(i = 0; i < kokler.Count; i++)
			{
				if(tbvcert.IssuerDN.Equivalent(((X509Certificate) kokler[i]).SubjectDN))
				{
					possibles.Add(kokler[i]);
				}
			}
			if(possibles.Count == 0)
			{
				return null;
			}

			X509Certificate result = null;
			for(i = 0; i < possibles.Count; i++)
			{
				try
				{
					// Verify throws on a wrong key, so each candidate is tried in turn and the
					// first one whose key verifies is returned; if none verifies, the result is
					// null.
					tbvcert.Verify(((X509Certificate)possibles[i]).GetPublicKey());
					result = (X509Certificate) possibles[i];
					return result;
				}
				catch (Exception )
				{
					continue;
				}
			}

			return null;
		}

	}
}
