namespace ImzaDogrulamaKutuphanesi
{
	/// <summary>
	/// OCSPResponseOrCRL sınıfının bir nesnesi bu tip verilerden birini temsil etmeye
	/// yarar:
	/// <list type="[OCSP Bilgisi]"/> 
	/// <list type="[CRL (Sertifika İptal Listesi)]"/>
	/// </summary>
	internal class OCSPResponseOrCRL
	{
		/// <summary>Temsil edilen verinin OCSP Bilgisi olduğunu belirtir.</summary>
		public const int VALUE_OCSP_RESPONSE = 1;

		/// <summary>Temsil edilen verinin CRL olduğunu belirtir.</summary>
		public const int VALUE_CRL = 2;

		/// <summary>Nesne ile temsil edilen verinin tipini belirler.
		/// <seealso cref="VALUE_OCSP_RESPONSE"/> ve <seealso cref="VALUE_CRL"/>.
		/// </summary>
		private int valueType;

		/// <summary>
		/// OCSP verisinin ham baytları.
		/// </summary>
		private byte[] ocspResponseBytes;

		/// <summary>
		/// CRL verisinin ham baytları.
		/// </summary>
		private byte[] crlBytes;

		/// <summary>
		/// Holds either an OCSP response or a CRL as raw bytes. The bytes are stored without
		/// copying or parsing.
		/// </summary>
		public OCSPResponseOrCRL(int valueTypePar, byte[] valueBytes)
		{
			this.valueType = valueTypePar;
			// With any other valueType, both byte fields stay null, but valueType still keeps the
			// given number.
			if(valueTypePar == VALUE_OCSP_RESPONSE)
			{
				this.ocspResponseBytes = valueBytes;
			}
			else if (valueTypePar == VALUE_CRL)
			{
				this.crlBytes = valueBytes;
			}
		}

		public int getValueType()
		{
			return this.valueType;
		}

		/// <summary>
		/// Returns null unless the object was built with VALUE_OCSP_RESPONSE.
		/// </summary>
		public byte[] getOcspResponseBytes()
		{
			return this.ocspResponseBytes;
		}

		/// <summary>
		/// Returns null unless the object was built with VALUE_CRL.
		/// </summary>
		public byte[] getCrlBytes()
		{
			return this.crlBytes;
		}
	}
}
