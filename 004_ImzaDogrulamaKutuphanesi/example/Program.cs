using System;
using System.IO;
using ImzaDogrulamaKutuphanesi;

namespace ImzaDogrulaOrnek
{
    /// <summary>
    /// Örnek: komut satırında verilen imza dosyasını doğrular, sonuç kodunu ve imza sahibinin adını yazar.
    /// Kullanım: ImzaDogrulaOrnek.exe imza.p7s [kok sertifikalari dizini] [ayrik imzanin veri dosyasi]
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.WriteLine("Kullanım: ImzaDogrulaOrnek imza.p7s [kok sertifikalari dizini] [ayrik imzanin veri dosyasi]");
                return 2;
            }
            if (args.Length > 1)
                DogrulamaNesnesi.dizindenKokleriYukle(args[1]);

            byte[] imza = File.ReadAllBytes(args[0]);
            SonucBilgileri sonuc = args.Length > 2
                ? DogrulamaNesnesi.dosyaImzasiDogrula(imza, args[2])
                : DogrulamaNesnesi.imzaDogrula(imza);

            Console.WriteLine("Sonuç kodu: " + sonuc.getImzaDogrulamaSonucu());
            Console.WriteLine("İmza sahibi: " + (sonuc.getImzaSahibiSertifika() != null ? DogrulamaNesnesi.sertifikadanIsimAl(sonuc) : "-"));
            return sonuc.getImzaDogrulamaSonucu() == DogrulamaNesnesi.IMZA_GECERLI ? 0 : 1;
        }
    }
}
