Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The strings and images of My.Resources (Resources.resx). A string's name is the start of its
    ''' text, cut to 30 characters; the images are blank placeholders.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("solviTra.Viewer.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Bilgi() As String
            Get
                Return ResourceManager.GetString("Bilgi")
            End Get
        End Property

        Friend ReadOnly Property Bir_dahaki_sefer() As String
            Get
                Return ResourceManager.GetString("Bir_dahaki_sefer")
            End Get
        End Property

        Friend ReadOnly Property Bu_dokümandaki_dipnotlarda_değ() As String
            Get
                Return ResourceManager.GetString("Bu_dokümandaki_dipnotlarda_değ")
            End Get
        End Property

        Friend ReadOnly Property Bu_dokümanı_bilgisayarınıza_ka() As String
            Get
                Return ResourceManager.GetString("Bu_dokümanı_bilgisayarınıza_ka")
            End Get
        End Property

        Friend ReadOnly Property Bu_dokümanı_yazdırma_hakkınız_() As String
            Get
                Return ResourceManager.GetString("Bu_dokümanı_yazdırma_hakkınız_")
            End Get
        End Property

        Friend ReadOnly Property Bu_ekranı_tekrar_göster() As String
            Get
                Return ResourceManager.GetString("Bu_ekranı_tekrar_göster")
            End Get
        End Property

        Friend ReadOnly Property Bu_sayfanın_açılmaması_ya_da_g() As String
            Get
                Return ResourceManager.GetString("Bu_sayfanın_açılmaması_ya_da_g")
            End Get
        End Property

        Friend ReadOnly Property Değişiklikler_kaydedilemedi_Ha() As String
            Get
                Return ResourceManager.GetString("Değişiklikler_kaydedilemedi_Ha")
            End Get
        End Property

        Friend ReadOnly Property Değişiklikler_sunucuya_gönderi() As String
            Get
                Return ResourceManager.GetString("Değişiklikler_sunucuya_gönderi")
            End Get
        End Property

        Friend ReadOnly Property Değişiklikleri_kaydetme_hakkın() As String
            Get
                Return ResourceManager.GetString("Değişiklikleri_kaydetme_hakkın")
            End Get
        End Property

        Friend ReadOnly Property Dipnot_bilgileri_sunucudan_alı() As String
            Get
                Return ResourceManager.GetString("Dipnot_bilgileri_sunucudan_alı")
            End Get
        End Property

        Friend ReadOnly Property Dipnot_bilgileri_sunucudan_alı1() As String
            Get
                Return ResourceManager.GetString("Dipnot_bilgileri_sunucudan_alı1")
            End Get
        End Property

        Friend ReadOnly Property Dipnotlar_gösterime_hazırlanıy() As String
            Get
                Return ResourceManager.GetString("Dipnotlar_gösterime_hazırlanıy")
            End Get
        End Property

        Friend ReadOnly Property Doküman_dipnot_bilgileri_gönde() As String
            Get
                Return ResourceManager.GetString("Doküman_dipnot_bilgileri_gönde")
            End Get
        End Property

        Friend ReadOnly Property Doküman_dipnot_bilgileri_sunuc() As String
            Get
                Return ResourceManager.GetString("Doküman_dipnot_bilgileri_sunuc")
            End Get
        End Property

        Friend ReadOnly Property Doküman_dipnot_bilgileri_sunuc0() As String
            Get
                Return ResourceManager.GetString("Doküman_dipnot_bilgileri_sunuc0")
            End Get
        End Property

        Friend ReadOnly Property Doküman_gösterime_hazırlanıyor() As String
            Get
                Return ResourceManager.GetString("Doküman_gösterime_hazırlanıyor")
            End Get
        End Property

        Friend ReadOnly Property Doküman_içerisinde() As String
            Get
                Return ResourceManager.GetString("Doküman_içerisinde")
            End Get
        End Property

        Friend ReadOnly Property Doküman_sunucuda_gösterim_için() As String
            Get
                Return ResourceManager.GetString("Doküman_sunucuda_gösterim_için")
            End Get
        End Property

        Friend ReadOnly Property Doküman_sunucudan_alınamadı_Do() As String
            Get
                Return ResourceManager.GetString("Doküman_sunucudan_alınamadı_Do")
            End Get
        End Property

        Friend ReadOnly Property Doküman_sunucudan_alınıyor() As String
            Get
                Return ResourceManager.GetString("Doküman_sunucudan_alınıyor")
            End Get
        End Property

        Friend ReadOnly Property Doküman_şifresi_çözülemedi() As String
            Get
                Return ResourceManager.GetString("Doküman_şifresi_çözülemedi")
            End Get
        End Property

        Friend ReadOnly Property Doküman_şifresi_çözülüyor() As String
            Get
                Return ResourceManager.GetString("Doküman_şifresi_çözülüyor")
            End Get
        End Property

        Friend ReadOnly Property Dökümanda_dipnot_yok() As String
            Get
                Return ResourceManager.GetString("Dökümanda_dipnot_yok")
            End Get
        End Property

        Friend ReadOnly Property England() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("England"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Gizlemeler_açık() As String
            Get
                Return ResourceManager.GetString("Gizlemeler_açık")
            End Get
        End Property

        Friend ReadOnly Property Gizlemeler_kapalı() As String
            Get
                Return ResourceManager.GetString("Gizlemeler_kapalı")
            End Get
        End Property

        Friend ReadOnly Property Hata() As String
            Get
                Return ResourceManager.GetString("Hata")
            End Get
        End Property

        Friend ReadOnly Property Hazır() As String
            Get
                Return ResourceManager.GetString("Hazır")
            End Get
        End Property

        Friend ReadOnly Property Kaydedilecek_herhangi_bir_dipn() As String
            Get
                Return ResourceManager.GetString("Kaydedilecek_herhangi_bir_dipn")
            End Get
        End Property

        Friend ReadOnly Property Kaydetme_bilgileri_sunucuya_gö() As String
            Get
                Return ResourceManager.GetString("Kaydetme_bilgileri_sunucuya_gö")
            End Get
        End Property

        Friend ReadOnly Property Kaydetme_bilgileri_sunucuya_gö0() As String
            Get
                Return ResourceManager.GetString("Kaydetme_bilgileri_sunucuya_gö0")
            End Get
        End Property

        Friend ReadOnly Property Lütfen_Maskeleme_Edit_e_tıklay() As String
            Get
                Return ResourceManager.GetString("Lütfen_Maskeleme_Edit_e_tıklay")
            End Get
        End Property

        Friend ReadOnly Property Lütfen_bir_not_giriniz() As String
            Get
                Return ResourceManager.GetString("Lütfen_bir_not_giriniz")
            End Get
        End Property

        Friend ReadOnly Property Lütfen_solviTra_da_dökümanı_Sa() As String
            Get
                Return ResourceManager.GetString("Lütfen_solviTra_da_dökümanı_Sa")
            End Get
        End Property

        Friend ReadOnly Property MB_saniye() As String
            Get
                Return ResourceManager.GetString("MB_saniye")
            End Get
        End Property

        Friend ReadOnly Property Metin() As String
            Get
                Return ResourceManager.GetString("Metin")
            End Get
        End Property

        Friend ReadOnly Property Onay() As String
            Get
                Return ResourceManager.GetString("Onay")
            End Get
        End Property

        Friend ReadOnly Property SafeVision_düzgün_çalışmaktadı() As String
            Get
                Return ResourceManager.GetString("SafeVision_düzgün_çalışmaktadı")
            End Get
        End Property

        Friend ReadOnly Property Saudi_Arabia() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Saudi_Arabia"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Select_language() As String
            Get
                Return ResourceManager.GetString("Select_language")
            End Get
        End Property

        Friend ReadOnly Property Seçilen() As String
            Get
                Return ResourceManager.GetString("Seçilen")
            End Get
        End Property

        Friend ReadOnly Property Seçilen_dili_kullan() As String
            Get
                Return ResourceManager.GetString("Seçilen_dili_kullan")
            End Get
        End Property

        Friend ReadOnly Property The_language_change_will_take_() As String
            Get
                Return ResourceManager.GetString("The_language_change_will_take_")
            End Get
        End Property

        Friend ReadOnly Property The_settings_have_been_saved() As String
            Get
                Return ResourceManager.GetString("The_settings_have_been_saved")
            End Get
        End Property

        Friend ReadOnly Property Turkey() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Turkey"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tüm_dipnotları_silmek_istediği() As String
            Get
                Return ResourceManager.GetString("Tüm_dipnotları_silmek_istediği")
            End Get
        End Property

        Friend ReadOnly Property Uyarı() As String
            Get
                Return ResourceManager.GetString("Uyarı")
            End Get
        End Property

        Friend ReadOnly Property Varsayılan_dili_kullan() As String
            Get
                Return ResourceManager.GetString("Varsayılan_dili_kullan")
            End Get
        End Property

        Friend ReadOnly Property Yazdırma_bilgileri_sunucuya_gö() As String
            Get
                Return ResourceManager.GetString("Yazdırma_bilgileri_sunucuya_gö")
            End Get
        End Property

        Friend ReadOnly Property Yazdırma_bilgileri_sunucuya_gö0() As String
            Get
                Return ResourceManager.GetString("Yazdırma_bilgileri_sunucuya_gö0")
            End Get
        End Property

        Friend ReadOnly Property Yeni_sürümü_kurmak_için_kullan() As String
            Get
                Return ResourceManager.GetString("Yeni_sürümü_kurmak_için_kullan")
            End Get
        End Property

        Friend ReadOnly Property _Dipnotlar_açık() As String
            Get
                Return ResourceManager.GetString("_Dipnotlar_açık")
            End Get
        End Property

        Friend ReadOnly Property _Dipnotlar_kapalı() As String
            Get
                Return ResourceManager.GetString("_Dipnotlar_kapalı")
            End Get
        End Property

        Friend ReadOnly Property _Kopya() As String
            Get
                Return ResourceManager.GetString("_Kopya")
            End Get
        End Property

        Friend ReadOnly Property _Sayfa() As String
            Get
                Return ResourceManager.GetString("_Sayfa")
            End Get
        End Property

        Friend ReadOnly Property _Toplam_Kalan() As String
            Get
                Return ResourceManager.GetString("_Toplam_Kalan")
            End Get
        End Property

        Friend ReadOnly Property _Toplam_Sayfa_Sayısı() As String
            Get
                Return ResourceManager.GetString("_Toplam_Sayfa_Sayısı")
            End Get
        End Property

        Friend ReadOnly Property _Tüm_Sayfalar() As String
            Get
                Return ResourceManager.GetString("_Tüm_Sayfalar")
            End Get
        End Property

        Friend ReadOnly Property _bulunamadı() As String
            Get
                Return ResourceManager.GetString("_bulunamadı")
            End Get
        End Property

        Friend ReadOnly Property _next() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_next"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _numaralı_yeni_versiyonu() As String
            Get
                Return ResourceManager.GetString("_numaralı_yeni_versiyonu")
            End Get
        End Property

        Friend ReadOnly Property _silmek_istediğinizden_emin_mi() As String
            Get
                Return ResourceManager.GetString("_silmek_istediğinizden_emin_mi")
            End Get
        End Property

        Friend ReadOnly Property _tarihinde_yayınlanmıştır() As String
            Get
                Return ResourceManager.GetString("_tarihinde_yayınlanmıştır")
            End Get
        End Property

        Friend ReadOnly Property change_language() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("change_language"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dipnotu() As String
            Get
                Return ResourceManager.GetString("dipnotu")
            End Get
        End Property

        Friend ReadOnly Property find() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("find"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property first() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("first"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fit_all() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fit_all"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fit_height() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fit_height"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fit_width() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("fit_width"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property gizleme_objesini() As String
            Get
                Return ResourceManager.GetString("gizleme_objesini")
            End Get
        End Property

        Friend ReadOnly Property last() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("last"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property note_128() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("note_128"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property previous() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("previous"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property printer() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("printer"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property redactions_next() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("redactions_next"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property res() As String
            Get
                Return ResourceManager.GetString("res")
            End Get
        End Property

        Friend ReadOnly Property res0() As String
            Get
                Return ResourceManager.GetString("res0")
            End Get
        End Property

        Friend ReadOnly Property res2() As String
            Get
                Return ResourceManager.GetString("res2")
            End Get
        End Property

        Friend ReadOnly Property rotate_left() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("rotate_left"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property rotate_right() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("rotate_right"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property solviTra_SafeVision() As String
            Get
                Return ResourceManager.GetString("solviTra_SafeVision")
            End Get
        End Property

        Friend ReadOnly Property solviTra_SafeVision_Ticket_dos() As String
            Get
                Return ResourceManager.GetString("solviTra_SafeVision_Ticket_dos")
            End Get
        End Property

        Friend ReadOnly Property solviTra_SafeVision_Yeni_Versi() As String
            Get
                Return ResourceManager.GetString("solviTra_SafeVision_Yeni_Versi")
            End Get
        End Property

        Friend ReadOnly Property solviTra_SafeVision_için_gerek() As String
            Get
                Return ResourceManager.GetString("solviTra_SafeVision_için_gerek")
            End Get
        End Property

        Friend ReadOnly Property solviTra_SafeVision_versiyon_b() As String
            Get
                Return ResourceManager.GetString("solviTra_SafeVision_versiyon_b")
            End Get
        End Property

        Friend ReadOnly Property solviTra_SafeVision_ın() As String
            Get
                Return ResourceManager.GetString("solviTra_SafeVision_ın")
            End Get
        End Property

        Friend ReadOnly Property solviTra_SafeVision_ın_çalışma() As String
            Get
                Return ResourceManager.GetString("solviTra_SafeVision_ın_çalışma")
            End Get
        End Property

        Friend ReadOnly Property solviTra_Title0() As String
            Get
                Return ResourceManager.GetString("solviTra_Title0")
            End Get
        End Property

        Friend ReadOnly Property solviTra_uzantısı_uygulama_ile() As String
            Get
                Return ResourceManager.GetString("solviTra_uzantısı_uygulama_ile")
            End Get
        End Property

        Friend ReadOnly Property solviTra_uzantısı_uygulama_ile0() As String
            Get
                Return ResourceManager.GetString("solviTra_uzantısı_uygulama_ile0")
            End Get
        End Property

        Friend ReadOnly Property solvitra() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("solvitra"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property zoomIn() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("zoomIn"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property zoomOut() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("zoomOut"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Çıkmadan_önce_yapılan_dipnot_d() As String
            Get
                Return ResourceManager.GetString("Çıkmadan_önce_yapılan_dipnot_d")
            End Get
        End Property

    End Module
End Namespace
