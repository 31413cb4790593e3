using System;
using Org.BouncyCastle.X509;

namespace ImzaDogrulamaKutuphanesi
{
    /// <summary>
    /// Immutable holder: values are set only in the constructor and no setter exists, so the
    /// getters always return what was passed in, including null.
    /// </summary>
    public class ZamanDamgasiBilgileri
    {
        /** İlgili zaman damgası servisine ait bilgiler. */
        private string zdHizmetSaglayici;
        private DateTime zdZamani;
        private X509Certificate zdCert;

        /// <summary>
        /// No argument is checked; a null name or certificate is stored as is and returned later
        /// unchanged.
        /// </summary>
        public ZamanDamgasiBilgileri(string zamanDamgasiHizmetSaglayici, DateTime zamanDamgasiZamani, X509Certificate zamanDamgasiSertifikasi) {
            zdHizmetSaglayici = zamanDamgasiHizmetSaglayici;
            zdZamani = zamanDamgasiZamani;
            // The certificate object itself is kept, not a copy.
            zdCert = zamanDamgasiSertifikasi;
        }
        
        /** İlgili zaman damgası servisinin adını döndürür.
        */
        public string getHizmetSaglayiciAdi() {
            return zdHizmetSaglayici;
        }
        
        /** Bu zaman damgasının alındığı zaman bilgisini döndürür.
        @return	İlgili zaman damgası servisi tarafından bu
        zaman damgasına işlenmiş olan zaman değeridir.
        */
        public DateTime getZaman() {
            return zdZamani;
        }
        
        /** Bu zaman damgasının sertifikasını döndürür.
        @return İlgili zaman damgasını imzalayan sertifikanın değeridir
        */
        public X509Certificate getZamanDamgasiSertifikasi() {
            return zdCert;
        }
    }
}
