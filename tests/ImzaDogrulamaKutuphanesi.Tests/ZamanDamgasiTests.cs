using System.Text;
using Xunit;

namespace ImzaDogrulamaKutuphanesi.Tests
{
    /// <summary>Timestamps through the library against the stand-in TSA.</summary>
    public class ZamanDamgasiTests
    {
        private static readonly byte[] veri = Encoding.UTF8.GetBytes("zaman damgasi icin veri");

        [Fact]
        public void ZamanDamgasiOlusturulurVeDogrulanir()
        {
            ZamanDamgasiNesnesi zd = new ZamanDamgasiNesnesi();
            Assert.True(zd.dizindenKokleriYukle(TestPki.RootsFolder()));
            byte[] token = zd.zamanDamgasiOlustur(veri, TestPki.Server.TsaUrl, "", "");
            Assert.NotNull(token);
            Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_GECERLI, zd.zamanDamgasiDogrula(veri, token));
            Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ, zd.zamanDamgasiDogrula(Encoding.UTF8.GetBytes("baska veri"), token));
        }
    }
}
