Imports System.Drawing
Imports System.Windows.Forms
Imports VideoDownloader

''' <summary>One test a job of Form1 (shared/JOBS.md, V1 to V17), run against the stand-ins.</summary>
Public Class Isler
    ''' <summary>
    ''' The video and playlist links that most jobs below load.
    ''' </summary>
    Private Const Deniz As String = "https://www.youtube.com/watch?v=kPx7Q2mLa1Z"
    Private Const Liste As String = "https://www.youtube.com/playlist?list=PLgeziListesi01"

    <Fact>
    Public Sub V1_VideoBilgileriYuklenir_OlmayanVideoMesajVerir()
        Dim form = YeniForm()
        ' A first video is loaded and 240p picked. Loading the next one then checks that a quality
        ' choice survives a new load when the new video offers it.
        Yukle(form, "https://youtu.be/Rt5vB8nWq3E")
        form.cmbKalite.SelectedItem = "240p"
        Yukle(form, Deniz)
        Assert.Equal("Deniz Kıyısı", form.lblVideoAdi.Text)
        Assert.Equal("Kanal Adı: Mavi Kanal", form.lblYazar.Text)
        Assert.Equal("Süre: 00:00:06", form.lblSure.Text)
        Assert.Equal("00:00:06", form.mskBitis.Text)
        ' Qualities are listed highest first, and the choice made before the load is kept.
        Assert.Equal(New Object() {"360p", "240p"}, form.cmbKalite.Items.Cast(Of Object)().ToArray())
        Assert.Equal("240p", form.cmbKalite.SelectedItem)
        ' Either decimal mark is accepted, so the check does not depend on the culture. The
        ' estimate must change with the chosen quality.
        Assert.Matches("^\d+[.,]\d MB$", form.lblBoyut.Text)
        Dim boyut240 = form.lblBoyut.Text
        form.cmbKalite.SelectedItem = "360p"
        Assert.NotEqual(boyut240, form.lblBoyut.Text)
        ' Layout: the estimate must not start inside its caption, and the thumbnail is scaled to
        ' the picture box's client size.
        Assert.True(form.lblBoyut.Left >= form.Label3.Right, "lblBoyut starts inside Label3")
        Assert.Equal(form.pbResim.ClientSize, form.pbResim.Image.Size)
        ' Loading also records the subtitle language found and keeps the manifest for the later
        ' download.
        Assert.Equal("tr", Alan(form, "bulunanDilKodu"))
        Assert.NotNull(Alan(form, "aktifManifest"))
        Assert.True(form.btnIndir.Enabled)

        ' A video that does not exist must end in a red message and leave downloading disabled.
        Yukle(form, "https://www.youtube.com/watch?v=aaaaaaaaaaa")
        Assert.Contains("not available", form.lblDurum.Text)
        Assert.False(form.btnIndir.Enabled)
        form.Close()
    End Sub

    <Fact>
    Public Sub V2_Mp4SecilenKalitedeIndirilirVeGecmiseYazilir()
        Dim form = YeniForm()
        ' YeniMasaustu points the Desktop at an empty temp folder and ticks automatic saving, so
        ' the file lands there named after the title.
        Dim masaustu = YeniMasaustu(form)
        Yukle(form, Deniz)
        form.cmbKalite.SelectedItem = "240p"
        Indir(form)
        Dim dosya = Path.Combine(masaustu, "Deniz Kıyısı.mp4")
        Assert.Equal("240", Yukseklik(dosya))
        Assert.Equal(100, form.prgIndirme.Value)
        Assert.StartsWith("Tüm işlemler", form.lblDurum.Text)
        Assert.True(form.btnDosyaAc.Enabled)
        ' The history file sits in the working folder; its newest line ends with title and full
        ' path, separated by bars.
        Assert.EndsWith("|Deniz Kıyısı|" & dosya, File.ReadAllLines("gecmis.txt").Last())
        form.Close()
    End Sub

    <Fact>
    Public Sub V3_KesilirAltyaziKaydirilirVeGomulur()
        Dim form = YeniForm()
        Dim masaustu = YeniMasaustu(form)
        Yukle(form, Deniz)
        ' Cutting 1–4 s gives about 3 s. The sidecar subtitle is shifted by the 1 s start, so its
        ' first cue runs 0–1 s.
        form.chkKes.Checked = True
        form.mskBasla.Text = "00:00:01"
        form.mskBitis.Text = "00:00:04"
        form.chkAltyazi.Checked = True
        Indir(form)
        Dim duz = Path.Combine(masaustu, "duz.mp4")
        ' The plain result is renamed so the second run, with burning-in, can write the same name.
        File.Move(Path.Combine(masaustu, "Deniz Kıyısı.mp4"), duz)
        Assert.InRange(Sure(duz), 2.8, 3.2)
        Assert.StartsWith("1" & Environment.NewLine & "00:00:00,000 --> 00:00:01,000" & Environment.NewLine & "Merhaba deniz",
                          File.ReadAllText(Path.Combine(masaustu, "Deniz Kıyısı.srt")))

        form.chkAltyaziGom.Checked = True
        form.chkSiyahArkaPlan.Checked = True
        Indir(form)
        Dim gomulu = Path.Combine(masaustu, "Deniz Kıyısı.mp4")
        ' With burning-in, no .srt is left beside the video, and the frame at 0.5 s must differ
        ' from the plain one.
        Assert.False(File.Exists(Path.Combine(masaustu, "Deniz Kıyısı.srt")))
        Assert.NotEqual(Kare(duz), Kare(gomulu))
        ' The finished file is shown selected in the file manager. Kayit reads the arguments that
        ' program was called with, one line per call.
        Bekle(Function() Kayit("explorer.exe").EndsWith("/select," & gomulu & vbLf), 10)
        form.Close()
    End Sub

    <Fact>
    Public Sub V4_Mp3EtiketleriVeKapagiylaIndirilir()
        Dim form = YeniForm()
        Dim masaustu = YeniMasaustu(form)
        form.rbMp3.Checked = True
        Yukle(form, Deniz)
        Indir(form)
        ' Only the mp3 may remain; no video or cover file is left behind.
        Assert.Equal({"Deniz Kıyısı.mp3"}, Directory.GetFiles(masaustu).Select(AddressOf Path.GetFileName))
        Using mp3 = TagLib.File.Create(Path.Combine(masaustu, "Deniz Kıyısı.mp3"))
            Assert.Equal("Deniz Kıyısı", mp3.Tag.Title)
            Assert.Equal("Mavi Kanal", mp3.Tag.FirstPerformer)
            Assert.Equal(TagLib.PictureType.FrontCover, mp3.Tag.Pictures.Single().Type)
            ' The single picture is a front cover kept at 1280 pixels wide.
            Assert.Equal(1280, Image.FromStream(New MemoryStream(mp3.Tag.Pictures(0).Data.Data)).Width)
        End Using
        form.Close()
    End Sub

    <Fact>
    Public Sub V5_IptalIndirmeyiDurdururVeDosyalariSiler()
        Dim form = YeniForm()
        Dim masaustu = YeniMasaustu(form)
        Yukle(form, "https://www.youtube.com/watch?v=Rt5vB8nWq3E")
        form.chkSessiz.Checked = True
        ' The same button starts the download and, clicked again once progress shows, cancels it.
        ' Cancelling leaves no file and restores the caption.
        form.btnIndir.PerformClick()
        Bekle(Function() form.prgIndirme.Value > 0)
        form.btnIndir.PerformClick()
        Bekle(Function() Not CBool(Alan(form, "indirmeDevamEdiyorMu")))
        Assert.Equal("İndirme iptal edildi.", form.lblDurum.Text)
        Assert.Empty(Directory.GetFiles(masaustu))
        Assert.Equal("İndirme ve Altyazı İşlemlerini Başlat", form.btnIndir.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub V6_PlaylistBilgileriYuklenir()
        Dim form = YeniForm()
        form.chkKes.Checked = True
        ' Typed by hand, three keys at a time: only the whole link is loaded, not a part of it.
        Dim durumlar As New List(Of String)
        AddHandler form.lblDurum.TextChanged, Sub() durumlar.Add(form.lblDurum.Text)
        ' The last chunk may be shorter than three. Between chunks, Bekle pumps messages for 100
        ' ms instead of sleeping, so the form's timers and events still run.
        For i As Integer = 0 To Liste.Length - 1 Step 3
            form.txtUrl.Text &= Liste.Substring(i, Math.Min(3, Liste.Length - i))
            Dim tus = DateTime.Now.AddMilliseconds(100)
            Bekle(Function() DateTime.Now > tus)
        Next
        Bekle(Function() durumlar.Contains("Playlist hazır. 2 video bulundu."))
        ' Exactly these two statuses, in this order: a part of the link never started a load of
        ' its own.
        Assert.Equal({"Liste bilgileri yükleniyor...", "Playlist hazır. 2 video bulundu."}, durumlar)
        Assert.True(form.btnIndir.Enabled)
        Assert.Equal("📋 Playlist: Gezi Listesi", form.lblVideoAdi.Text)
        Assert.Equal("Kanal: Gezgin", form.lblYazar.Text)
        Assert.Equal("2 video | Toplam ~00:00:07", form.lblSure.Text)
        ' The quality list comes from the playlist, highest first. The size cannot be estimated
        ' ahead, and cutting is turned off and locked.
        Assert.Equal(New Object() {"480p", "240p"}, form.cmbKalite.Items.Cast(Of Object)().ToArray())
        Assert.Equal("seçimle değişir", form.lblBoyut.Text)
        Assert.Equal("Listeyi İndir", form.btnIndir.Text)
        Assert.False(form.chkKes.Checked OrElse form.chkKes.Enabled)
        form.Close()
    End Sub

    <Fact>
    Public Sub V7_PlaylistTekKlasoreIndirilir()
        Dim form = YeniForm()
        Dim masaustu = YeniMasaustu(form)
        Yukle(form, Liste)
        form.cmbKalite.SelectedItem = "240p"
        Indir(form)
        ' A playlist goes into one folder named after the list, with each video named after its
        ' title.
        Dim klasor = Path.Combine(masaustu, "Gezi Listesi")
        Assert.Equal({"240", "240"}, {"Şehir Turu.mp4", "Kısa Klip.mp4"}.Select(Function(ad) Yukseklik(Path.Combine(klasor, ad))))
        Assert.Equal(100, form.prgIndirme.Value)
        form.Close()
    End Sub

    <Fact>
    Public Sub V8_BaskaSiteYtDlpIleYuklenir_YtDlpYoksaMesajVerir()
        Dim form = YeniForm()
        ' A link from another site is read with yt-dlp. The size cannot be estimated, and its
        ' label must still fit inside the group box.
        Yukle(form, Site)
        Assert.Equal("Yerel Klip", form.lblVideoAdi.Text)
        Assert.Equal("Kaynak: Yerel Site", form.lblYazar.Text)
        Assert.Equal("Süre: 00:00:04", form.lblSure.Text)
        Assert.Equal("Başlat", form.btnIndir.Text)
        Assert.Equal("önceden hesaplanamıyor", form.lblBoyut.Text)
        Assert.True(form.lblBoyut.Right <= form.GroupBox2.ClientSize.Width, "the estimate runs out of its box")
        Assert.NotNull(form.pbResim.Image)

        ' yt-dlp.exe is renamed in the working folder to make it absent. Finally puts it back even
        ' when an assertion fails, so later tests still find it.
        File.Move("yt-dlp.exe", "yt-dlp.exe.yok")
        Try
            ' The query string makes the text differ from the loaded link, so a new load starts.
            Yukle(form, Site & "?yeniden")
            Assert.Equal("Bu site için gerekli bileşen eksik.", form.lblDurum.Text)
            Assert.False(form.btnIndir.Enabled)
        Finally
            File.Move("yt-dlp.exe.yok", "yt-dlp.exe")
        End Try
        form.Close()
    End Sub

    <Fact>
    Public Sub V9_BaskaSiteSecilenKalitedeKesilerekIndirilir()
        Dim form = YeniForm()
        Dim masaustu = YeniMasaustu(form)
        Yukle(form, Site)
        form.cmbKalite.SelectedItem = "480p"
        form.chkKes.Checked = True
        form.mskBasla.Text = "00:00:01"
        form.mskBitis.Text = "00:00:03"
        ' From another site, the chosen 480p is kept and the cut gives about 2 s. Only the final
        ' file is left on the Desktop.
        Indir(form)
        Dim dosya = Path.Combine(masaustu, "Yerel Klip.mp4")
        Assert.Equal("480", Yukseklik(dosya))
        Assert.InRange(Sure(dosya), 1.8, 2.2)
        Assert.Equal({"Yerel Klip.mp4"}, Directory.GetFiles(masaustu).Select(AddressOf Path.GetFileName))
        form.Close()
    End Sub

    <Fact>
    Public Sub V10_SonDosyaKlasordeGosterilir()
        Dim form = YeniForm()
        Dim dosya = KlipYap(GeciciKlasor(), 1)
        ' The last download path is set directly, so the button can be checked without
        ' downloading.
        AlanAta(form, "indirilenDosyaYolu", dosya)
        form.btnDosyaAc.PerformClick()
        Bekle(Function() Kayit("explorer.exe").EndsWith("/select," & dosya & vbLf), 10)
        form.Close()
    End Sub

    <Fact>
    Public Sub V11_GecmisEnYenisiUsteGosterilir()
        Dim form = YeniForm()
        ' A line in date|title|path form is appended. The window must show it as the first row
        ' split into three columns, so the newest entry is on top.
        File.AppendAllText("gecmis.txt", "01.02.2026 10:30|V11 Klibi|/tmp/v11.mp4" & Environment.NewLine)
        form.btnGecmis.PerformClick()
        Dim pencere = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Text = "İndirme Geçmişi")
        Dim ilk = DirectCast(pencere.Controls(0), ListView).Items(0)
        Assert.Equal({"01.02.2026 10:30", "V11 Klibi", "/tmp/v11.mp4"}, ilk.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))
        pencere.Close()
        form.Close()
    End Sub

    <Fact>
    Public Sub V12_TemizleBaglantiyiVeListeyiUnutur()
        Dim form = YeniForm()
        Yukle(form, Liste)
        ' Clearing empties the link and labels, drops playlist mode and its video list, and
        ' enables cutting again.
        form.btnTemizle.PerformClick()
        Assert.Equal("", form.txtUrl.Text)
        Assert.Equal("-", form.lblVideoAdi.Text)
        Assert.Equal("Süre:", form.lblSure.Text)
        Assert.False(CBool(Alan(form, "playlistModu")))
        Assert.Null(Alan(form, "aktifPlaylistVideolari"))
        Assert.Null(form.pbResim.Image)
        Assert.True(form.chkKes.Enabled)
        Assert.Equal("İndirme ve Altyazı İşlemlerini Başlat", form.btnIndir.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub V13_YerelDosyaKesilipSeciliAltyaziylaIslenir()
        Dim form = YeniForm()
        Dim klasor = GeciciKlasor()
        Dim klip = KlipYap(klasor, 4)
        Dim srt = Path.Combine(klasor, "benim.srt")
        File.WriteAllText(srt, "1" & vbLf & "00:00:02,000 --> 00:00:04,000" & vbLf & "YEREL" & vbLf)
        ' The user's own subtitle file is set directly, as if it had been chosen.
        AlanAta(form, "yerelSrtYolu", srt)
        form.chkAltyazi.Checked = True
        form.chkAltyaziGom.Checked = True
        form.chkKes.Checked = True
        form.mskBasla.Text = "00:00:01"
        form.mskBitis.Text = "00:00:03"
        Dim cikti = Path.Combine(klasor, "klip_duzenlenmis.mp4")
        Cagir(form, "YerelDosyayiIsle", klip, cikti)
        Assert.InRange(Sure(cikti), 1.8, 2.2)
        ' The result lasts about 2 s, yet the chosen file still reads 2–4 s, so the shift is not
        ' written back into the user's file.
        Assert.Contains("00:00:02,000 --> 00:00:04,000", File.ReadAllText(srt))
        Assert.Equal("İşlem tamamlandı: klip_duzenlenmis.mp4", form.lblDurum.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub V14_KoyuModAcilipKapanir()
        Dim form = YeniForm()
        ' Five colours taken before dark mode; turning it off must give back exactly these.
        Dim renkler = Function() {form.BackColor, form.txtUrl.BackColor, form.numSesSeviyesi.BackColor, form.numSesSeviyesi.ForeColor, form.Label5.ForeColor}
        Dim ilk = renkler()
        form.chkKoyuMod.Checked = True
        Assert.Equal(Color.FromArgb(30, 30, 30), form.BackColor)
        Assert.Equal(Color.FromArgb(45, 45, 48), form.txtUrl.BackColor)
        Assert.Equal(Color.White, form.btnYaziRengi.BackColor)
        form.chkKoyuMod.Checked = False
        Assert.Equal(ilk, renkler())
        Assert.Equal(SystemColors.AppWorkspace, form.Label5.ForeColor)
        form.Close()
    End Sub

    <Fact>
    Public Sub V15_PanodakiYeniBaglantiKutuyaGelir()
        Dim form = YeniForm()
        ' A copied link is put into the box and loaded. After the user types over it, 1.5 s of
        ' pumped messages must not bring the same clipboard text back.
        Clipboard.SetText(Site)
        Bekle(Function() form.txtUrl.Text = Site, 10)
        Bekle(Function() form.lblDurum.ForeColor = Color.Green)
        form.txtUrl.Text = "elle yazıldı"
        Application.DoEvents()
        Threading.Thread.Sleep(1500)
        Application.DoEvents()
        Assert.Equal("elle yazıldı", form.txtUrl.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub V16_SecenegeBagliDenetimlerYalnizcaGecerliykenKullanilir()
        Dim form = YeniForm()
        ' Cut times, burning-in and font size start disabled until their boxes are ticked;
        ' transparency stays disabled even with burning-in on. Choosing MP3 then disables quality
        ' and subtitle styling.
        Assert.False(form.mskBasla.Enabled OrElse form.chkAltyaziGom.Enabled OrElse form.numYaziBoyutu.Enabled)
        form.chkKes.Checked = True
        form.chkAltyazi.Checked = True
        form.chkAltyaziGom.Checked = True
        Assert.True(form.mskBitis.Enabled AndAlso form.numYaziBoyutu.Enabled AndAlso Not form.numSaydamlik.Enabled)
        form.rbMp3.Checked = True
        Assert.False(form.cmbKalite.Enabled OrElse form.chkAltyaziGom.Enabled OrElse form.numYaziBoyutu.Enabled)
        ' While ayarlarYukleniyor is True, unticking chkKes leaves the cut times enabled.
        AlanAta(form, "ayarlarYukleniyor", True)
        form.chkKes.Checked = False
        Assert.True(form.mskBasla.Enabled)
        form.Close()
    End Sub

    <Fact>
    Public Sub V17_BitenIndirmedenSonraBilgisayarKapatilir()
        Dim form = YeniForm()
        YeniMasaustu(form)
        ' The shutdown log is read first, so only the line added by this download is compared.
        Dim onceki = Kayit("shutdown")
        form.chkOtoKapat.Checked = True
        Yukle(form, "https://www.youtube.com/watch?v=Zy9cT4hJd6U")
        Indir(form)
        ' Once the download ends with chkOtoKapat ticked, shutdown is called with /s /t 10 and a
        ' status message names the 10 s delay.
        Bekle(Function() Kayit("shutdown") = onceki & "/s /t 10" & vbLf, 10)
        Assert.Equal("Bilgisayar 10 saniye içinde kapatılıyor...", form.lblDurum.Text)
        form.Close()
    End Sub
End Class
