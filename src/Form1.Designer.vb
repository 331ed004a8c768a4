Namespace VideoDownloader
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOT: Aşağıdaki yordam Windows Form Tasarımcısı için gereklidir.
    'Windows Form Tasarımcısı kullanılarak değiştirilebilir.  
    'Kod düzenleyici kullanılarak değiştirmeyin.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(Form1))
        txtUrl = New TextBox()
        btnIndir = New Button()
        lblDurum = New Label()
        Label1 = New Label()
        GroupBox1 = New GroupBox()
        rbMp3 = New RadioButton()
        rbMp4 = New RadioButton()
        cmbKalite = New ComboBox()
        GroupBox2 = New GroupBox()
        Label3 = New Label()
        lblBoyut = New Label()
        GroupBox3 = New GroupBox()
        Label11 = New Label()
        Label2 = New Label()
        lblSure = New Label()
        lblYazar = New Label()
        GroupBox4 = New GroupBox()
        pbResim = New PictureBox()
        lblVideoAdi = New Label()
        btnDosyaAc = New Button()
        prgIndirme = New ProgressBar()
        PictureBox1 = New PictureBox()
        GroupBox5 = New GroupBox()
        GroupBox10 = New GroupBox()
        numSesSeviyesi = New NumericUpDown()
        Label12 = New Label()
        chkSessiz = New CheckBox()
        GroupBox9 = New GroupBox()
        chkKes = New CheckBox()
        mskBitis = New MaskedTextBox()
        Label7 = New Label()
        Label8 = New Label()
        mskBasla = New MaskedTextBox()
        GroupBox6 = New GroupBox()
        numKenarlik = New NumericUpDown()
        Label10 = New Label()
        numSaydamlik = New NumericUpDown()
        Label9 = New Label()
        chkSiyahArkaPlan = New CheckBox()
        btnYaziRengi = New Button()
        Label6 = New Label()
        numYaziBoyutu = New NumericUpDown()
        prgAltyazi = New ProgressBar()
        lblAltyaziDurum = New Label()
        Label4 = New Label()
        chkAltyaziGom = New CheckBox()
        chkAltyazi = New CheckBox()
        chkOtoKapat = New CheckBox()
        chkOtoKayit = New CheckBox()
        chkKoyuMod = New CheckBox()
        GroupBox7 = New GroupBox()
        btnGecmis = New Button()
        GroupBox8 = New GroupBox()
        Label5 = New Label()
        ColorDialog1 = New ColorDialog()
        tmrPano = New Timer(components)
        btnTemizle = New Button()
        btnYerelSec = New Button()
        btnYerelSrtSec = New Button()
        GroupBox11 = New GroupBox()
        GroupBox1.SuspendLayout()
        GroupBox2.SuspendLayout()
        GroupBox3.SuspendLayout()
        GroupBox4.SuspendLayout()
        CType(pbResim, ComponentModel.ISupportInitialize).BeginInit()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        GroupBox5.SuspendLayout()
        GroupBox10.SuspendLayout()
        CType(numSesSeviyesi, ComponentModel.ISupportInitialize).BeginInit()
        GroupBox9.SuspendLayout()
        GroupBox6.SuspendLayout()
        CType(numKenarlik, ComponentModel.ISupportInitialize).BeginInit()
        CType(numSaydamlik, ComponentModel.ISupportInitialize).BeginInit()
        CType(numYaziBoyutu, ComponentModel.ISupportInitialize).BeginInit()
        GroupBox7.SuspendLayout()
        GroupBox8.SuspendLayout()
        GroupBox11.SuspendLayout()
        SuspendLayout()
        ' txtUrl
        txtUrl.Location = New Point(12, 27)
        txtUrl.Name = "txtUrl"
        txtUrl.Size = New Size(641, 23)
        txtUrl.TabIndex = 0
        ' btnIndir
        btnIndir.Location = New Point(13, 44)
        btnIndir.Name = "btnIndir"
        btnIndir.Size = New Size(242, 34)
        btnIndir.TabIndex = 1
        btnIndir.Text = "İndirme ve Altyazı İşlemlerini Başlat"
        btnIndir.UseVisualStyleBackColor = True
        ' lblDurum
        lblDurum.AutoSize = True
        lblDurum.Font = New Font("Segoe UI", 10F)
        lblDurum.Location = New Point(13, 20)
        lblDurum.Name = "lblDurum"
        lblDurum.Size = New Size(134, 19)
        lblDurum.TabIndex = 2
        lblDurum.Text = "Durum: Beklemede..."
        lblDurum.TextAlign = ContentAlignment.TopRight
        ' Label1
        Label1.AutoSize = True
        Label1.Location = New Point(10, 9)
        Label1.Name = "Label1"
        Label1.Size = New Size(150, 15)
        Label1.TabIndex = 3
        Label1.Text = "İndirme bağlantısını giriniz:"
        ' GroupBox1
        GroupBox1.Controls.Add(rbMp3)
        GroupBox1.Controls.Add(rbMp4)
        GroupBox1.Location = New Point(11, 20)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New Size(128, 51)
        GroupBox1.TabIndex = 4
        GroupBox1.TabStop = False
        GroupBox1.Text = "Tür:"
        ' rbMp3
        rbMp3.AutoSize = True
        rbMp3.Location = New Point(63, 26)
        rbMp3.Name = "rbMp3"
        rbMp3.Size = New Size(49, 19)
        rbMp3.TabIndex = 1
        rbMp3.Text = "MP3"
        rbMp3.UseVisualStyleBackColor = True
        ' rbMp4
        rbMp4.AutoSize = True
        rbMp4.Checked = True
        rbMp4.Location = New Point(6, 26)
        rbMp4.Name = "rbMp4"
        rbMp4.Size = New Size(49, 19)
        rbMp4.TabIndex = 0
        rbMp4.TabStop = True
        rbMp4.Text = "MP4"
        rbMp4.UseVisualStyleBackColor = True
        ' cmbKalite
        cmbKalite.DropDownStyle = ComboBoxStyle.DropDownList
        cmbKalite.FormattingEnabled = True
        cmbKalite.Items.AddRange(New Object() {"1080p", "720p", "480p", "360p", "240p"})
        cmbKalite.Location = New Point(5, 22)
        cmbKalite.Name = "cmbKalite"
        cmbKalite.Size = New Size(94, 23)
        cmbKalite.TabIndex = 5
        ' GroupBox2
        GroupBox2.Controls.Add(Label3)
        GroupBox2.Controls.Add(lblBoyut)
        GroupBox2.Controls.Add(cmbKalite)
        GroupBox2.Location = New Point(145, 21)
        GroupBox2.Margin = New Padding(3, 2, 3, 2)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Padding = New Padding(3, 2, 3, 2)
        GroupBox2.Size = New Size(340, 51)
        GroupBox2.TabIndex = 6
        GroupBox2.TabStop = False
        GroupBox2.Text = "Video Kalitesi:"
        ' Label3
        Label3.AutoSize = True
        Label3.Location = New Point(104, 25)
        Label3.Name = "Label3"
        Label3.Size = New Size(86, 15)
        Label3.TabIndex = 7
        Label3.Text = "Tahmini Boyut:"
        ' lblBoyut
        lblBoyut.AutoSize = True
        lblBoyut.Location = New Point(190, 25)
        lblBoyut.Name = "lblBoyut"
        lblBoyut.Size = New Size(12, 15)
        lblBoyut.TabIndex = 6
        lblBoyut.Text = "-"
        ' GroupBox3
        GroupBox3.Controls.Add(Label11)
        GroupBox3.Controls.Add(Label2)
        GroupBox3.Controls.Add(lblSure)
        GroupBox3.Controls.Add(lblYazar)
        GroupBox3.Controls.Add(GroupBox4)
        GroupBox3.Controls.Add(lblVideoAdi)
        GroupBox3.Location = New Point(12, 52)
        GroupBox3.Margin = New Padding(3, 2, 3, 2)
        GroupBox3.Name = "GroupBox3"
        GroupBox3.Padding = New Padding(3, 2, 3, 2)
        GroupBox3.Size = New Size(352, 329)
        GroupBox3.TabIndex = 7
        GroupBox3.TabStop = False
        GroupBox3.Text = "Video Bilgileri:"
        ' Label11
        Label11.AutoSize = True
        Label11.Font = New Font("Segoe UI", 7.8F, FontStyle.Italic, GraphicsUnit.Point, CByte(162))
        Label11.Location = New Point(16, 295)
        Label11.Name = "Label11"
        Label11.Size = New Size(310, 26)
        Label11.TabIndex = 8
        Label11.Text = "İndirme bilgileri videonun bulunduğu platformdan alınmaktadır." & vbCrLf & "Geçerli bir bağlantı girdiğinizden emin olunuz." & vbCrLf
        Label11.TextAlign = ContentAlignment.MiddleCenter
        ' Label2
        Label2.AutoSize = True
        Label2.Location = New Point(5, 17)
        Label2.Name = "Label2"
        Label2.Size = New Size(61, 15)
        Label2.TabIndex = 7
        Label2.Text = "Video Adı:"
        ' lblSure
        lblSure.AutoSize = True
        lblSure.Location = New Point(5, 80)
        lblSure.Name = "lblSure"
        lblSure.Size = New Size(33, 15)
        lblSure.TabIndex = 6
        lblSure.Text = "Süre:"
        ' lblYazar
        lblYazar.AutoSize = True
        lblYazar.Location = New Point(5, 62)
        lblYazar.Name = "lblYazar"
        lblYazar.Size = New Size(60, 15)
        lblYazar.TabIndex = 5
        lblYazar.Text = "Kanal Adı:"
        ' GroupBox4
        GroupBox4.Controls.Add(pbResim)
        GroupBox4.Location = New Point(5, 102)
        GroupBox4.Margin = New Padding(3, 2, 3, 2)
        GroupBox4.Name = "GroupBox4"
        GroupBox4.Padding = New Padding(3, 2, 3, 2)
        GroupBox4.Size = New Size(337, 191)
        GroupBox4.TabIndex = 4
        GroupBox4.TabStop = False
        GroupBox4.Text = "Kapak Görseli:"
        ' pbResim
        pbResim.Location = New Point(5, 20)
        pbResim.Margin = New Padding(3, 2, 3, 2)
        pbResim.Name = "pbResim"
        pbResim.Size = New Size(326, 166)
        pbResim.SizeMode = PictureBoxSizeMode.Zoom
        pbResim.TabIndex = 0
        pbResim.TabStop = False
        ' lblVideoAdi
        lblVideoAdi.Location = New Point(6, 32)
        lblVideoAdi.Name = "lblVideoAdi"
        lblVideoAdi.Size = New Size(340, 26)
        lblVideoAdi.TabIndex = 3
        lblVideoAdi.Text = "-"
        ' btnDosyaAc
        btnDosyaAc.Location = New Point(261, 44)
        btnDosyaAc.Margin = New Padding(3, 2, 3, 2)
        btnDosyaAc.Name = "btnDosyaAc"
        btnDosyaAc.Size = New Size(232, 34)
        btnDosyaAc.TabIndex = 9
        btnDosyaAc.Text = "Son İndirilen Dosyayı Klasörde Aç"
        btnDosyaAc.UseVisualStyleBackColor = True
        ' prgIndirme
        prgIndirme.Location = New Point(14, 83)
        prgIndirme.Margin = New Padding(3, 2, 3, 2)
        prgIndirme.Name = "prgIndirme"
        prgIndirme.Size = New Size(480, 22)
        prgIndirme.TabIndex = 4
        ' PictureBox1
        PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), Image)
        PictureBox1.Location = New Point(10, 502)
        PictureBox1.Margin = New Padding(3, 2, 3, 2)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(492, 52)
        PictureBox1.SizeMode = PictureBoxSizeMode.StretchImage
        PictureBox1.TabIndex = 8
        PictureBox1.TabStop = False
        ' GroupBox5
        GroupBox5.Controls.Add(GroupBox10)
        GroupBox5.Controls.Add(GroupBox2)
        GroupBox5.Controls.Add(GroupBox9)
        GroupBox5.Controls.Add(GroupBox6)
        GroupBox5.Controls.Add(GroupBox1)
        GroupBox5.Location = New Point(374, 59)
        GroupBox5.Margin = New Padding(3, 2, 3, 2)
        GroupBox5.Name = "GroupBox5"
        GroupBox5.Padding = New Padding(3, 2, 3, 2)
        GroupBox5.Size = New Size(492, 322)
        GroupBox5.TabIndex = 11
        GroupBox5.TabStop = False
        GroupBox5.Text = "Video Seçenekleri:"
        ' GroupBox10
        GroupBox10.Controls.Add(numSesSeviyesi)
        GroupBox10.Controls.Add(Label12)
        GroupBox10.Controls.Add(chkSessiz)
        GroupBox10.Location = New Point(276, 76)
        GroupBox10.Margin = New Padding(3, 2, 3, 2)
        GroupBox10.Name = "GroupBox10"
        GroupBox10.Padding = New Padding(3, 2, 3, 2)
        GroupBox10.Size = New Size(203, 73)
        GroupBox10.TabIndex = 15
        GroupBox10.TabStop = False
        GroupBox10.Text = "Ses Seçenekleri:"
        ' numSesSeviyesi
        numSesSeviyesi.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        numSesSeviyesi.Location = New Point(112, 43)
        numSesSeviyesi.Margin = New Padding(3, 2, 3, 2)
        numSesSeviyesi.Name = "numSesSeviyesi"
        numSesSeviyesi.Size = New Size(53, 23)
        numSesSeviyesi.TabIndex = 2
        numSesSeviyesi.TextAlign = HorizontalAlignment.Center
        numSesSeviyesi.Value = New Decimal(New Integer() {100, 0, 0, 0})
        ' Label12
        Label12.AutoSize = True
        Label12.Location = New Point(38, 46)
        Label12.Name = "Label12"
        Label12.Size = New Size(71, 15)
        Label12.TabIndex = 1
        Label12.Text = "Ses Seviyesi:"
        ' chkSessiz
        chkSessiz.AutoSize = True
        chkSessiz.Location = New Point(38, 20)
        chkSessiz.Margin = New Padding(3, 2, 3, 2)
        chkSessiz.Name = "chkSessiz"
        chkSessiz.Size = New Size(131, 19)
        chkSessiz.TabIndex = 0
        chkSessiz.Text = "Videoyu sessiz indir."
        chkSessiz.UseVisualStyleBackColor = True
        ' GroupBox9
        GroupBox9.Controls.Add(chkKes)
        GroupBox9.Controls.Add(mskBitis)
        GroupBox9.Controls.Add(Label7)
        GroupBox9.Controls.Add(Label8)
        GroupBox9.Controls.Add(mskBasla)
        GroupBox9.Location = New Point(11, 76)
        GroupBox9.Margin = New Padding(3, 2, 3, 2)
        GroupBox9.Name = "GroupBox9"
        GroupBox9.Padding = New Padding(3, 2, 3, 2)
        GroupBox9.Size = New Size(260, 74)
        GroupBox9.TabIndex = 14
        GroupBox9.TabStop = False
        GroupBox9.Text = "Video Süresi:"
        ' chkKes
        chkKes.AutoSize = True
        chkKes.Location = New Point(70, 20)
        chkKes.Margin = New Padding(3, 2, 3, 2)
        chkKes.Name = "chkKes"
        chkKes.Size = New Size(127, 19)
        chkKes.TabIndex = 8
        chkKes.Text = "Video Süresini Kırp:"
        chkKes.UseVisualStyleBackColor = True
        ' mskBitis
        mskBitis.Location = New Point(185, 42)
        mskBitis.Margin = New Padding(3, 2, 3, 2)
        mskBitis.Mask = "00:00:00"
        mskBitis.Name = "mskBitis"
        mskBitis.Size = New Size(59, 23)
        mskBitis.TabIndex = 12
        mskBitis.Text = "000000"
        mskBitis.TextAlign = HorizontalAlignment.Center
        ' Label7
        Label7.AutoSize = True
        Label7.Location = New Point(17, 45)
        Label7.Name = "Label7"
        Label7.Size = New Size(60, 15)
        Label7.TabIndex = 9
        Label7.Text = "Başlangıç:"
        ' Label8
        Label8.AutoSize = True
        Label8.Location = New Point(141, 45)
        Label8.Name = "Label8"
        Label8.Size = New Size(40, 15)
        Label8.TabIndex = 11
        Label8.Text = "- Bitiş:"
        ' mskBasla
        mskBasla.Location = New Point(80, 42)
        mskBasla.Margin = New Padding(3, 2, 3, 2)
        mskBasla.Mask = "00:00:00"
        mskBasla.Name = "mskBasla"
        mskBasla.Size = New Size(58, 23)
        mskBasla.TabIndex = 10
        mskBasla.Text = "000000"
        mskBasla.TextAlign = HorizontalAlignment.Center
        ' GroupBox6
        GroupBox6.Controls.Add(numKenarlik)
        GroupBox6.Controls.Add(Label10)
        GroupBox6.Controls.Add(numSaydamlik)
        GroupBox6.Controls.Add(Label9)
        GroupBox6.Controls.Add(chkSiyahArkaPlan)
        GroupBox6.Controls.Add(btnYaziRengi)
        GroupBox6.Controls.Add(Label6)
        GroupBox6.Controls.Add(numYaziBoyutu)
        GroupBox6.Controls.Add(prgAltyazi)
        GroupBox6.Controls.Add(lblAltyaziDurum)
        GroupBox6.Controls.Add(Label4)
        GroupBox6.Controls.Add(chkAltyaziGom)
        GroupBox6.Controls.Add(chkAltyazi)
        GroupBox6.Location = New Point(11, 154)
        GroupBox6.Margin = New Padding(3, 2, 3, 2)
        GroupBox6.Name = "GroupBox6"
        GroupBox6.Padding = New Padding(3, 2, 3, 2)
        GroupBox6.Size = New Size(468, 163)
        GroupBox6.TabIndex = 7
        GroupBox6.TabStop = False
        GroupBox6.Text = "Altyazı Seçenekleri:"
        ' numKenarlik
        numKenarlik.Location = New Point(417, 47)
        numKenarlik.Margin = New Padding(3, 2, 3, 2)
        numKenarlik.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        numKenarlik.Name = "numKenarlik"
        numKenarlik.Size = New Size(44, 23)
        numKenarlik.TabIndex = 21
        numKenarlik.TextAlign = HorizontalAlignment.Center
        numKenarlik.Value = New Decimal(New Integer() {2, 0, 0, 0})
        ' Label10
        Label10.AutoSize = True
        Label10.Location = New Point(292, 50)
        Label10.Name = "Label10"
        Label10.Size = New Size(123, 15)
        Label10.TabIndex = 20
        Label10.Text = "Altyazı Çevre Kalınlığı:"
        ' numSaydamlik
        numSaydamlik.Location = New Point(394, 78)
        numSaydamlik.Margin = New Padding(3, 2, 3, 2)
        numSaydamlik.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        numSaydamlik.Name = "numSaydamlik"
        numSaydamlik.Size = New Size(58, 23)
        numSaydamlik.TabIndex = 19
        numSaydamlik.TextAlign = HorizontalAlignment.Center
        numSaydamlik.Value = New Decimal(New Integer() {100, 0, 0, 0})
        ' Label9
        Label9.AutoSize = True
        Label9.Location = New Point(159, 80)
        Label9.Name = "Label9"
        Label9.Size = New Size(232, 15)
        Label9.TabIndex = 18
        Label9.Text = "Arkaplan Opaklığı (0: Opak - 255: Saydam):"
        ' chkSiyahArkaPlan
        chkSiyahArkaPlan.AutoSize = True
        chkSiyahArkaPlan.Location = New Point(18, 79)
        chkSiyahArkaPlan.Margin = New Padding(3, 2, 3, 2)
        chkSiyahArkaPlan.Name = "chkSiyahArkaPlan"
        chkSiyahArkaPlan.Size = New Size(136, 19)
        chkSiyahArkaPlan.TabIndex = 17
        chkSiyahArkaPlan.Text = "Arkaplan Ekle (Siyah)"
        chkSiyahArkaPlan.UseVisualStyleBackColor = True
        ' btnYaziRengi
        btnYaziRengi.BackColor = Color.White
        btnYaziRengi.Font = New Font("Segoe UI", 8F)
        btnYaziRengi.Location = New Point(157, 48)
        btnYaziRengi.Margin = New Padding(3, 2, 3, 2)
        btnYaziRengi.Name = "btnYaziRengi"
        btnYaziRengi.Size = New Size(129, 21)
        btnYaziRengi.TabIndex = 16
        btnYaziRengi.Text = "Altyazı Rengi"
        btnYaziRengi.UseVisualStyleBackColor = False
        ' Label6
        Label6.AutoSize = True
        Label6.ImageAlign = ContentAlignment.MiddleLeft
        Label6.Location = New Point(9, 50)
        Label6.Name = "Label6"
        Label6.Size = New Size(86, 15)
        Label6.TabIndex = 15
        Label6.Text = "Altyazı Boyutu:"
        ' numYaziBoyutu
        numYaziBoyutu.Location = New Point(97, 47)
        numYaziBoyutu.Margin = New Padding(3, 2, 3, 2)
        numYaziBoyutu.Maximum = New Decimal(New Integer() {40, 0, 0, 0})
        numYaziBoyutu.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        numYaziBoyutu.Name = "numYaziBoyutu"
        numYaziBoyutu.Size = New Size(50, 23)
        numYaziBoyutu.TabIndex = 14
        numYaziBoyutu.TextAlign = HorizontalAlignment.Center
        numYaziBoyutu.ThousandsSeparator = True
        numYaziBoyutu.Value = New Decimal(New Integer() {16, 0, 0, 0})
        ' prgAltyazi
        prgAltyazi.Location = New Point(7, 123)
        prgAltyazi.Margin = New Padding(3, 2, 3, 2)
        prgAltyazi.Name = "prgAltyazi"
        prgAltyazi.Size = New Size(455, 18)
        prgAltyazi.Style = ProgressBarStyle.Marquee
        prgAltyazi.TabIndex = 13
        ' lblAltyaziDurum
        lblAltyaziDurum.AutoSize = True
        lblAltyaziDurum.Font = New Font("Segoe UI", 9F)
        lblAltyaziDurum.Location = New Point(7, 106)
        lblAltyaziDurum.Name = "lblAltyaziDurum"
        lblAltyaziDurum.Size = New Size(288, 15)
        lblAltyaziDurum.TabIndex = 12
        lblAltyaziDurum.Text = "Alt yazı gömme ve video kırpma işlemleri beklemede."
        lblAltyaziDurum.TextAlign = ContentAlignment.MiddleCenter
        ' Label4
        Label4.AutoSize = True
        Label4.Font = New Font("Segoe UI", 7.7F, FontStyle.Italic)
        Label4.Location = New Point(17, 143)
        Label4.Name = "Label4"
        Label4.Size = New Size(432, 13)
        Label4.TabIndex = 11
        Label4.Text = "Altyazı yazma ve video kırpma işlemleri bilgisayarınızın performansına göre uzun sürebilir."
        ' chkAltyaziGom
        chkAltyaziGom.AutoSize = True
        chkAltyaziGom.Location = New Point(270, 20)
        chkAltyaziGom.Margin = New Padding(3, 2, 3, 2)
        chkAltyaziGom.Name = "chkAltyaziGom"
        chkAltyaziGom.Size = New Size(189, 19)
        chkAltyaziGom.TabIndex = 10
        chkAltyaziGom.Text = "İndirilen altyazıyı videoya göm."
        chkAltyaziGom.UseVisualStyleBackColor = True
        ' chkAltyazi
        chkAltyazi.AutoSize = True
        chkAltyazi.Location = New Point(10, 20)
        chkAltyazi.Margin = New Padding(3, 2, 3, 2)
        chkAltyazi.Name = "chkAltyazi"
        chkAltyazi.Size = New Size(258, 19)
        chkAltyazi.TabIndex = 1
        chkAltyazi.Text = "Eğer varsa altyazıyı indir. (.srt dosyası olarak)"
        chkAltyazi.UseVisualStyleBackColor = True
        ' chkOtoKapat
        chkOtoKapat.AutoSize = True
        chkOtoKapat.Location = New Point(69, 41)
        chkOtoKapat.Margin = New Padding(3, 2, 3, 2)
        chkOtoKapat.Name = "chkOtoKapat"
        chkOtoKapat.Size = New Size(210, 19)
        chkOtoKapat.TabIndex = 9
        chkOtoKapat.Text = "İşlemler Bittiğinde Bilgisayarı Kapat"
        chkOtoKapat.UseVisualStyleBackColor = True
        ' chkOtoKayit
        chkOtoKayit.AutoSize = True
        chkOtoKayit.Location = New Point(17, 20)
        chkOtoKayit.Margin = New Padding(3, 2, 3, 2)
        chkOtoKayit.Name = "chkOtoKayit"
        chkOtoKayit.Size = New Size(186, 19)
        chkOtoKayit.TabIndex = 7
        chkOtoKayit.Text = "Sormadan Masaüstüne Kaydet"
        chkOtoKayit.UseVisualStyleBackColor = True
        ' chkKoyuMod
        chkKoyuMod.AutoSize = True
        chkKoyuMod.Location = New Point(208, 20)
        chkKoyuMod.Margin = New Padding(3, 2, 3, 2)
        chkKoyuMod.Name = "chkKoyuMod"
        chkKoyuMod.Size = New Size(127, 19)
        chkKoyuMod.TabIndex = 0
        chkKoyuMod.Text = "Koyu Arayüz Modu"
        chkKoyuMod.UseVisualStyleBackColor = True
        ' GroupBox7
        GroupBox7.Controls.Add(chkOtoKayit)
        GroupBox7.Controls.Add(chkOtoKapat)
        GroupBox7.Controls.Add(chkKoyuMod)
        GroupBox7.Location = New Point(516, 487)
        GroupBox7.Margin = New Padding(3, 2, 3, 2)
        GroupBox7.Name = "GroupBox7"
        GroupBox7.Padding = New Padding(3, 2, 3, 2)
        GroupBox7.Size = New Size(343, 67)
        GroupBox7.TabIndex = 8
        GroupBox7.TabStop = False
        GroupBox7.Text = "Diğer Seçenekler:"
        ' btnGecmis
        btnGecmis.Location = New Point(748, 27)
        btnGecmis.Margin = New Padding(3, 2, 3, 2)
        btnGecmis.Name = "btnGecmis"
        btnGecmis.Size = New Size(118, 24)
        btnGecmis.TabIndex = 11
        btnGecmis.Text = "İndirme Geçmişi"
        btnGecmis.UseVisualStyleBackColor = True
        ' GroupBox8
        GroupBox8.Controls.Add(lblDurum)
        GroupBox8.Controls.Add(prgIndirme)
        GroupBox8.Controls.Add(btnIndir)
        GroupBox8.Controls.Add(btnDosyaAc)
        GroupBox8.Location = New Point(5, 382)
        GroupBox8.Margin = New Padding(3, 2, 3, 2)
        GroupBox8.Name = "GroupBox8"
        GroupBox8.Padding = New Padding(3, 2, 3, 2)
        GroupBox8.RightToLeft = RightToLeft.No
        GroupBox8.Size = New Size(506, 116)
        GroupBox8.TabIndex = 12
        GroupBox8.TabStop = False
        GroupBox8.Text = "İşlemler"
        ' Label5
        Label5.AutoSize = True
        Label5.Font = New Font("Segoe UI", 7.8F, FontStyle.Italic, GraphicsUnit.Point, CByte(162))
        Label5.ForeColor = SystemColors.AppWorkspace
        Label5.Location = New Point(12, 561)
        Label5.Name = "Label5"
        Label5.Size = New Size(590, 13)
        Label5.TabIndex = 13
        Label5.Text = "KompaKt Downloader |  Jordan Blake | v.1.2.0.0 | Mart 2026 www.site.example/ Tükenmişliğin yaratıcılıkla kesiştiği yer."
        Label5.TextAlign = ContentAlignment.MiddleCenter
        ' tmrPano
        tmrPano.Enabled = True
        tmrPano.Interval = 1000
        ' btnTemizle
        btnTemizle.Location = New Point(658, 27)
        btnTemizle.Margin = New Padding(3, 2, 3, 2)
        btnTemizle.Name = "btnTemizle"
        btnTemizle.Size = New Size(84, 24)
        btnTemizle.TabIndex = 14
        btnTemizle.Text = "Temizle"
        btnTemizle.UseVisualStyleBackColor = True
        ' btnYerelSec
        btnYerelSec.Location = New Point(176, 22)
        btnYerelSec.Name = "btnYerelSec"
        btnYerelSec.Size = New Size(165, 67)
        btnYerelSec.TabIndex = 17
        btnYerelSec.Text = "Bilgisayardan " & vbCrLf & "Video / Ses Aç"
        btnYerelSec.UseVisualStyleBackColor = True
        ' btnYerelSrtSec
        btnYerelSrtSec.Location = New Point(5, 22)
        btnYerelSrtSec.Name = "btnYerelSrtSec"
        btnYerelSrtSec.Size = New Size(165, 67)
        btnYerelSrtSec.TabIndex = 18
        btnYerelSrtSec.Text = "Bilgisayardan " & vbCrLf & "Altyazı Dosyası Aç"
        btnYerelSrtSec.UseVisualStyleBackColor = True
        ' GroupBox11
        GroupBox11.Controls.Add(btnYerelSrtSec)
        GroupBox11.Controls.Add(btnYerelSec)
        GroupBox11.Location = New Point(517, 387)
        GroupBox11.Name = "GroupBox11"
        GroupBox11.Size = New Size(349, 95)
        GroupBox11.TabIndex = 15
        GroupBox11.TabStop = False
        GroupBox11.Text = "Yerel Dosyalarla İşlem Yap:"
        ' Form1
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(878, 583)
        Controls.Add(GroupBox11)
        Controls.Add(btnGecmis)
        Controls.Add(btnTemizle)
        Controls.Add(Label5)
        Controls.Add(GroupBox8)
        Controls.Add(GroupBox7)
        Controls.Add(GroupBox5)
        Controls.Add(PictureBox1)
        Controls.Add(GroupBox3)
        Controls.Add(Label1)
        Controls.Add(txtUrl)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MaximizeBox = False
        Name = "Form1"
        Text = "KompaKt Downloader"
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        GroupBox2.ResumeLayout(False)
        GroupBox2.PerformLayout()
        GroupBox3.ResumeLayout(False)
        GroupBox3.PerformLayout()
        GroupBox4.ResumeLayout(False)
        CType(pbResim, ComponentModel.ISupportInitialize).EndInit()
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        GroupBox5.ResumeLayout(False)
        GroupBox10.ResumeLayout(False)
        GroupBox10.PerformLayout()
        CType(numSesSeviyesi, ComponentModel.ISupportInitialize).EndInit()
        GroupBox9.ResumeLayout(False)
        GroupBox9.PerformLayout()
        GroupBox6.ResumeLayout(False)
        GroupBox6.PerformLayout()
        CType(numKenarlik, ComponentModel.ISupportInitialize).EndInit()
        CType(numSaydamlik, ComponentModel.ISupportInitialize).EndInit()
        CType(numYaziBoyutu, ComponentModel.ISupportInitialize).EndInit()
        GroupBox7.ResumeLayout(False)
        GroupBox7.PerformLayout()
        GroupBox8.ResumeLayout(False)
        GroupBox8.PerformLayout()
        GroupBox11.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
End Class
End Namespace
