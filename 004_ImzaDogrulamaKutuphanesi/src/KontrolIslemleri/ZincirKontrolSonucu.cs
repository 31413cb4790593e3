using System;
using System.Collections;

namespace KontrolIslemleri
{
    /// <summary>
    /// Sertifika zinciri oluşturma ve doğrulama sonucu. Sonuç 0 ise zincir kurulmuş ve her sertifika
    /// bir üstündeki ile doğrulanmıştır; zincir kökten başlar, son eleman verilen sertifikadır.
    /// </summary>
    public class ZincirKontrolSonucu
    {
        private int dogrulamaSonucu;
        private String dogrulamaSonucMesaji;
        private ArrayList kokleBaslayanZincir;

        internal ZincirKontrolSonucu(int dogrulamaSonucu, String dogrulamaSonucMesaji, ArrayList kokleBaslayanZincir)
        {
            this.dogrulamaSonucu = dogrulamaSonucu;
            this.dogrulamaSonucMesaji = dogrulamaSonucMesaji;
            this.kokleBaslayanZincir = kokleBaslayanZincir;
        }

        public int dogrulamaSonucuAl()
        {
            return dogrulamaSonucu;
        }

        public String dogrulamaSonucMesajiAl()
        {
            return dogrulamaSonucMesaji;
        }

        public ArrayList kokleBaslayanZincirAl()
        {
            return kokleBaslayanZincir;
        }
    }
}
