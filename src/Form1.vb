Imports System.IO
Imports YoutubeExplode
Imports YoutubeExplode.Common
Imports YoutubeExplode.Converter
Imports YoutubeExplode.Videos.Streams

Namespace VideoDownloader
Partial Public Class Form1
    Inherits Form

    ' ================== DURUM ==================
    Private aktifManifest As StreamManifest
    Private aktifVideoUrl As String = ""
    ' Language code of the video's own caption track; TekVideoIndir looks for it first.
    Private bulunanDilKodu As String = ""
    Private indirmeDevamEdiyorMu As Boolean
    Private iptalKumandasi As Threading.CancellationTokenSource
    Private ReadOnly kronometre As New Stopwatch()
    Private indirilenDosyaYolu As String = ""
    Private playlistModu As Boolean
    Private aktifPlaylistId As String = ""
    Private aktifPlaylistVideolari As List(Of YoutubeExplode.Playlists.PlaylistVideo)
    Private aktifPlaylistBaslik As String = ""
    ' Raised while the code itself changes options, so that ArayuzDurumunuGuncelle runs once after.
    Private ayarlarYukleniyor As Boolean
    Private ytDlpModu As Boolean
    Private ytDlpUrl As String = ""
    Private ytDlpBaslik As String = ""
    Private ytDlpYazar As String = ""
    Private ytDlpSureSn As Double
    Private ytDlpThumbUrl As String = ""
    Private videoToplamSaniye As Double

    ''' <summary>
    ''' Downloads the loaded video either as an MP4 (video plus best audio) or as a tagged MP3.
    ''' Every exit path ends in IslemiSifirla so the button and controls return to their idle state.
    ''' </summary>
    Private Async Function TekVideoIndir() As Task
        If aktifManifest Is Nothing Then
            MessageBox.Show("Lütfen önce geçerli bir bağlantı girin.",
                            "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        indirmeDevamEdiyorMu = True
        ' A new token source is made for each run so that an earlier cancellation does not affect
        ' this download.
        iptalKumandasi = New Threading.CancellationTokenSource()

        kronometre.Restart()
        btnIndir.Text = "İptal Et"
        btnIndir.BackColor = Color.IndianRed
        btnIndir.ForeColor = Color.White
        btnDosyaAc.Enabled = False
        btnTemizle.Enabled = False


        lblAltyaziDurum.Text = "Beklemede..."
        lblAltyaziDurum.ForeColor = Color.Gray
        prgAltyazi.Visible = False
        prgAltyazi.Style = ProgressBarStyle.Blocks
        prgAltyazi.Value = 0

        Try
            prgIndirme.Value = 0
            lblDurum.Text = "Hazırlanıyor..."
            Me.Text = "Hazırlanıyor..."

            Dim youtube As New YoutubeClient()
            Dim adimDosyaAdi As String = lblVideoAdi.Text
            Dim kanalAdi As String = lblYazar.Text.Replace("Kanal Adı: ", "")
            Dim yasakliKarakterler As Char() = Path.GetInvalidFileNameChars()
            For Each karakter As Char In yasakliKarakterler
                adimDosyaAdi = adimDosyaAdi.Replace(karakter, "_"c)
            Next

            ' Invalid filename characters become "_" and the name is capped at 100 characters, so
            ' "a/b" becomes "a_b".
            If adimDosyaAdi.Length > 100 Then adimDosyaAdi = adimDosyaAdi.Substring(0, 100)
            If chkOtoKayit.Checked Then
                Dim indirilenler As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                Dim uzanti As String = If(rbMp4.Checked, ".mp4", ".mp3")
                indirilenDosyaYolu = Path.Combine(indirilenler, adimDosyaAdi & uzanti)
            Else
                Dim kaydetPenceresi As New SaveFileDialog()
                kaydetPenceresi.FileName = adimDosyaAdi

                If rbMp4.Checked Then
                    kaydetPenceresi.Filter = "Video File|*.mp4"
                    kaydetPenceresi.DefaultExt = "mp4"
                Else
                    kaydetPenceresi.Filter = "Audio File|*.mp3"
                    kaydetPenceresi.DefaultExt = "mp3"
                End If

                If kaydetPenceresi.ShowDialog() <> DialogResult.OK Then
                    lblDurum.Text = "İptal edildi."
                    IslemiSifirla()
                    ' Exit Try skips the history entry and success messages; the state is reset
                    ' just above.
                    Exit Try
                End If
                indirilenDosyaYolu = kaydetPenceresi.FileName
            End If

            Dim prog As New Progress(Of Double)(AddressOf IndirmeIlerlemesiGuncelle)

            Dim sesStreamleri = aktifManifest.GetAudioOnlyStreams()

            If sesStreamleri Is Nothing OrElse Not sesStreamleri.Any() Then
                Throw New Exception("Sesli içerik bulunamadı. Bağlantıyı kontrol edin.")
            End If

            Dim enIyiSes = sesStreamleri.GetWithHighestBitrate()

            If rbMp4.Checked Then
                Dim secilenKaliteText As String = If(cmbKalite.SelectedItem IsNot Nothing, cmbKalite.SelectedItem.ToString(), "")

                If String.IsNullOrEmpty(secilenKaliteText) Then
                    Throw New Exception("Lütfen bir kalite seçin.")
                End If

                ' "720p" becomes 720. Text that is not a number makes CInt throw, and the general
                ' handler below reports it.
                Dim hedefSayi As Integer = CInt(secilenKaliteText.Replace("p", ""))

                ' An exact height match is preferred. Otherwise the tallest stream not above the
                ' target is used, so a 1080 target with 1440, 720 and 480 on offer picks 720.
                Dim uyumluVideo = aktifManifest.GetVideoStreams().
                                                FirstOrDefault(Function(v) v.VideoQuality.MaxHeight = hedefSayi)

                If uyumluVideo Is Nothing Then
                    uyumluVideo = aktifManifest.GetVideoStreams().
                                                OrderByDescending(Function(v) v.VideoQuality.MaxHeight).
                           FirstOrDefault(Function(v) v.VideoQuality.MaxHeight <= hedefSayi)
                End If

                If uyumluVideo Is Nothing Then
                    lblDurum.Text = "Seçtiğiniz kalite mevcut değil."
                    lblDurum.ForeColor = Color.Orange
                    IslemiSifirla()
                    Exit Try
                End If

                Dim streamsToMerge As New List(Of YoutubeExplode.Videos.Streams.IStreamInfo) From {
                    uyumluVideo,
                    enIyiSes
                }

                Dim sesAyarligarMi As Boolean = chkSessiz.Checked OrElse numSesSeviyesi.Value <> 100
                Dim altyaziAyarlarMi As Boolean = (chkAltyazi.Checked AndAlso chkAltyaziGom.Checked) OrElse chkKes.Checked
                ' Any later processing needs an intermediate file, because the final path is
                ' produced by the FFmpeg step. For example, "Klip.mp4" is first downloaded as
                ' "Klip_temp.mp4".
                Dim tempDosyaKullanilacakMi As Boolean = altyaziAyarlarMi OrElse sesAyarligarMi

                Dim tempDosyaYolu As String = indirilenDosyaYolu
                If tempDosyaKullanilacakMi Then tempDosyaYolu = indirilenDosyaYolu.Replace(".mp4", "_temp.mp4")

                Dim request = New ConversionRequestBuilder(tempDosyaYolu).Build()

                Await youtube.Videos.DownloadAsync(streamsToMerge, request, prog, iptalKumandasi.Token)
                Dim altyaziDosyaYolu As String = ""

                If chkAltyazi.Checked Then
                    Try
                        lblAltyaziDurum.Text = "Altyazı aranıyor..."
                        lblAltyaziDurum.ForeColor = Color.Blue
                        Dim manifest = Await youtube.Videos.ClosedCaptions.GetManifestAsync(aktifVideoUrl)

                        ' Track choice falls back in order: exact language code, then a code
                        ' starting with it ("tr" matches "tr-TR"), then the first track of any
                        ' language.
                        Dim onayliAltyazi = manifest.Tracks.FirstOrDefault(Function(t) t.Language.Code = bulunanDilKodu)
                        If onayliAltyazi Is Nothing Then
                            onayliAltyazi = manifest.Tracks.FirstOrDefault(Function(t) t.Language.Code.StartsWith(bulunanDilKodu))
                        End If
                        If onayliAltyazi Is Nothing Then
                            onayliAltyazi = manifest.Tracks.FirstOrDefault()
                        End If

                        If onayliAltyazi IsNot Nothing Then
                            lblAltyaziDurum.Text = "Dil: " & onayliAltyazi.Language.Name
                            altyaziDosyaYolu = Path.ChangeExtension(indirilenDosyaYolu, ".srt")
                            Await youtube.Videos.ClosedCaptions.DownloadAsync(onayliAltyazi, altyaziDosyaYolu, Nothing, Nothing)
                            ' When cutting, subtitle times are shifted by the clip start so they
                            ' line up with the shortened video. A malformed start time throws here
                            ' and lands in the subtitle catch below, not the outer one.
                            AltyaziZamanlaVeDuzelt(altyaziDosyaYolu, If(chkKes.Checked, TimeSpan.Parse(mskBasla.Text), TimeSpan.Zero))
                        Else
                            lblAltyaziDurum.Text = "Altyazı yok."
                            lblAltyaziDurum.ForeColor = Color.Red
                        End If
                    Catch ex As Exception
                        ' Subtitle failures are only shown on the label, so the video download
                        ' still completes.
                        lblAltyaziDurum.Text = "Altyazı hatası: " & ex.Message
                        lblAltyaziDurum.ForeColor = Color.Red
                    End Try
                End If


                If tempDosyaKullanilacakMi Then
                    lblAltyaziDurum.Text = "Altyazı yerleştiriliyor..."
                    lblAltyaziDurum.ForeColor = Color.Orange
                    prgAltyazi.Visible = True
                    lblDurum.Text = "Altyazı yerleştiriliyor..."
                    Me.Text = "Altyazı yerleştiriliyor..."
                    Await FfmpegIleIsle(tempDosyaYolu, altyaziDosyaYolu, indirilenDosyaYolu)
                    Try
                        If File.Exists(tempDosyaYolu) Then File.Delete(tempDosyaYolu)
                        ' The .srt is kept beside the video unless it was embedded.
                        If File.Exists(altyaziDosyaYolu) AndAlso chkAltyaziGom.Checked Then
                            File.Delete(altyaziDosyaYolu)
                        End If
                    Catch
                    End Try

                    lblAltyaziDurum.Text = "Tüm işlemler tamamlandı."
                    lblAltyaziDurum.ForeColor = Color.Green
                    prgAltyazi.Visible = False

                    Process.Start("explorer.exe", "/select,""" & indirilenDosyaYolu & """")
                End If

            Else
                Dim uzanti As String = "." & enIyiSes.Container.Name
                ' Audio is saved in its native container before conversion, so "Song.mp3" first
                ' becomes, for example, "Song_temp.webm".
                Dim sesDosyaYolu As String = indirilenDosyaYolu.Replace(".mp3", "_temp" & uzanti)

                lblDurum.Text = "Ses dosyası indiriliyor..."
                Await youtube.Videos.Streams.DownloadAsync(enIyiSes, sesDosyaYolu, prog, iptalKumandasi.Token)

                lblDurum.Text = "Sese dönüştürülüyor..."
                Me.Text = "Sese dönüştürülüyor..."

                prgAltyazi.Visible = True
                Await FfmpegSesDonustur(sesDosyaYolu, indirilenDosyaYolu)

                Try
                    If File.Exists(sesDosyaYolu) Then File.Delete(sesDosyaYolu)
                Catch
                End Try
                prgAltyazi.Visible = False

                lblDurum.Text = "Kapak resmi ekleniyor..."
                ' The video metadata is fetched again only to get the largest thumbnail for the
                ' MP3 cover.
                Dim videoVer = Await youtube.Videos.GetAsync(aktifVideoUrl)
                Dim kapakResmi = videoVer.Thumbnails.GetWithHighestResolution()

                If kapakResmi IsNot Nothing Then
                    Await Mp3Etiketle(indirilenDosyaYolu, adimDosyaAdi, kanalAdi, kapakResmi.Url)
                End If
            End If

            ' Errors while writing the history are ignored so they cannot turn a finished download
            ' into a failure.
            Try
                Dim zaman As String = DateTime.Now.ToString("dd.MM.yyyy HH:mm")
                ' Each history line has the form "dd.MM.yyyy HH:mm|name|path". The relative file
                ' name resolves against the current working directory.
                Dim kayit As String = $"{zaman}|{adimDosyaAdi}|{indirilenDosyaYolu}{Environment.NewLine}"
                File.AppendAllText("gecmis.txt", kayit, System.Text.Encoding.UTF8)
            Catch
            End Try

            kronometre.Stop()
            prgIndirme.Value = 100

            lblDurum.Text = "Tüm işlemler " & kronometre.Elapsed.TotalSeconds.ToString("0") & " saniyede tamamlandı."
            lblDurum.ForeColor = Color.Green
            Me.Text = "Tamamlandı."

            btnDosyaAc.Enabled = True
            btnTemizle.Enabled = True
            IslemiSifirla()
            If chkOtoKapat.Checked Then
                lblDurum.Text = "Bilgisayar 10 saniye içinde kapatılıyor..."
                ' The shutdown is only reached on the success path, and Windows waits 10 seconds
                ' before it starts.
                Process.Start("shutdown", "/s /t 10")
            End If

        Catch ex As OperationCanceledException
            prgIndirme.Value = 0
            lblDurum.Text = "İndirme iptal edildi."
            lblAltyaziDurum.Text = "Altyazı iptal edildi."
            Me.Text = "İptal edildi."

            prgAltyazi.Visible = False
            lblDurum.ForeColor = Color.Orange
            TemizlemeYap(indirilenDosyaYolu)
            IslemiSifirla()

        Catch ex As Exception
            prgIndirme.Value = 0
            lblDurum.Text = "Hata: " & ex.Message
            lblAltyaziDurum.Text = "Hata oluştu."
            Me.Text = "Hata oluştu."
            prgAltyazi.Visible = False
            lblDurum.ForeColor = Color.Red
            MessageBox.Show("Hata Detayı:" & Environment.NewLine & ex.Message & Environment.NewLine & Environment.NewLine &
                            "Lütfen biraz sonra tekrar deneyin.",
                            "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
            IslemiSifirla()
        End Try
    End Function

    ''' <summary>
    ''' Returns the controls to idle after a download; btnIndir's caption follows the loaded mode.
    ''' </summary>
    Private Sub IslemiSifirla()
        indirmeDevamEdiyorMu = False
        btnIndir.Text = If(playlistModu, "Listeyi İndir", If(ytDlpModu, "Başlat", "İndirme ve Altyazı İşlemlerini Başlat"))
        btnIndir.BackColor = SystemColors.Control
        btnIndir.ForeColor = SystemColors.ControlText
        btnIndir.UseVisualStyleBackColor = True
        btnTemizle.Enabled = True
    End Sub

    ''' <summary>Shows a download progress of 0 to 1 on prgIndirme and in the status.</summary>
    Private Sub IndirmeIlerlemesiGuncelle(oran As Double)
        Dim yuzde As Integer = CInt(Math.Max(0, Math.Min(1, oran)) * 100)
        prgIndirme.Value = yuzde
        lblDurum.Text = $"İndiriliyor... %{yuzde}"
        Me.Text = $"%{yuzde} İndiriliyor..."
    End Sub

    ''' <summary>
    ''' Rewrites the .srt with every cue moved back by kaydirma. Cues that end before zero are
    ''' dropped, one that straddles zero starts at zero, and the rest are numbered again from 1.
    ''' </summary>
    Private Sub AltyaziZamanlaVeDuzelt(srtYolu As String, kaydirma As TimeSpan)
        Dim zamanBicimi As String = "hh\:mm\:ss\,fff"
        Dim bloklar = File.ReadAllText(srtYolu).Replace(vbCr, "").Split({vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim sonuc As New System.Text.StringBuilder()
        Dim sira As Integer = 0
        For Each blok As String In bloklar
            Dim satirlar = blok.Trim(CChar(vbLf)).Split(CChar(vbLf)).ToList()
            Dim zamanSatiri As Integer = satirlar.FindIndex(Function(s) s.Contains("-->"))
            If zamanSatiri < 0 Then Continue For
            Dim zamanlar = satirlar(zamanSatiri).Split({"-->"}, StringSplitOptions.None).
                Select(Function(z) TimeSpan.ParseExact(z.Trim(), zamanBicimi, Globalization.CultureInfo.InvariantCulture) - kaydirma).ToArray()
            If zamanlar(1) <= TimeSpan.Zero Then Continue For
            If zamanlar(0) < TimeSpan.Zero Then zamanlar(0) = TimeSpan.Zero
            sira += 1
            sonuc.AppendLine(sira.ToString())
            sonuc.AppendLine(zamanlar(0).ToString(zamanBicimi) & " --> " & zamanlar(1).ToString(zamanBicimi))
            satirlar.Skip(zamanSatiri + 1).ToList().ForEach(Sub(s) sonuc.AppendLine(s))
            sonuc.AppendLine()
        Next
        File.WriteAllText(srtYolu, sonuc.ToString(), System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' One FFmpeg run doing what the options ask: the cut between mskBasla and mskBitis (chkKes),
    ''' mute (chkSessiz) or numSesSeviyesi percent, and the .srt burnt in with the style controls
    ''' when chkAltyazi and chkAltyaziGom are set and the file exists. The input is seeked, so the
    ''' output starts at zero, as the shifted .srt does.
    ''' </summary>
    Private Async Function FfmpegIleIsle(girdi As String, srtYolu As String, cikti As String) As Task
        Dim argumanlar As New System.Text.StringBuilder()
        Dim sure As Double = 0
        If chkKes.Checked Then
            Dim basla As TimeSpan = TimeSpan.Parse(mskBasla.Text), bitis As TimeSpan = TimeSpan.Parse(mskBitis.Text)
            argumanlar.Append($"-ss {basla.TotalSeconds} -to {bitis.TotalSeconds} ")
            sure = (bitis - basla).TotalSeconds
        End If
        argumanlar.Append($"-i ""{girdi}"" ")
        If chkAltyazi.Checked AndAlso chkAltyaziGom.Checked AndAlso File.Exists(srtYolu) Then
            Dim renk As Color = btnYaziRengi.BackColor
            Dim stil As String = $"FontSize={numYaziBoyutu.Value},PrimaryColour=&H00{renk.B:X2}{renk.G:X2}{renk.R:X2},Outline={numKenarlik.Value}"
            If chkSiyahArkaPlan.Checked Then
                ' ASS alpha runs from 00 (opaque) to FF (clear), as numSaydamlik does.
                Dim arkaPlan As String = $"&H{CInt(numSaydamlik.Value):X2}000000"
                stil &= $",BorderStyle=3,OutlineColour={arkaPlan},BackColour={arkaPlan}"
            End If
            ' In a filter, "C:\a.srt" is written 'C\:/a.srt'.
            Dim filtreYolu As String = srtYolu.Replace("\", "/").Replace(":", "\:")
            argumanlar.Append($"-vf ""subtitles='{filtreYolu}':force_style='{stil}'"" ")
        End If
        If chkSessiz.Checked Then
            argumanlar.Append("-an ")
        ElseIf numSesSeviyesi.Value <> 100 Then
            argumanlar.Append($"-af volume={(numSesSeviyesi.Value / 100).ToString(Globalization.CultureInfo.InvariantCulture)} ")
        End If
        argumanlar.Append($"""{cikti}""")
        Await FfmpegCalistir(argumanlar.ToString(), sure)
    End Function

    ''' <summary>Converts a downloaded audio stream to MP3.</summary>
    Private Async Function FfmpegSesDonustur(girdi As String, cikti As String) As Task
        Await FfmpegCalistir($"-i ""{girdi}"" -vn -c:a libmp3lame -q:a 2 ""{cikti}""", 0)
    End Function

    ''' <summary>
    ''' Runs ffmpeg.exe, found as yt-dlp.exe is, and shows its progress on prgAltyazi. toplamSaniye
    ''' is the output's length; 0 takes the input's own. A failed run throws with FFmpeg's last
    ''' lines.
    ''' </summary>
    Private Async Function FfmpegCalistir(argumanlar As String, toplamSaniye As Double) As Task
        prgAltyazi.Style = ProgressBarStyle.Blocks
        Dim ilerleme As IProgress(Of Integer) = New Progress(Of Integer)(Sub(yuzde) prgAltyazi.Value = yuzde)
        Dim takip As Action(Of String) =
            Sub(satir)
                Dim eslesme = System.Text.RegularExpressions.Regex.Match(satir, "Duration: (\d+:\d+:\d+\.\d+)")
                Dim mikroSaniye As Long
                If toplamSaniye <= 0 AndAlso eslesme.Success Then
                    toplamSaniye = TimeSpan.Parse(eslesme.Groups(1).Value, Globalization.CultureInfo.InvariantCulture).TotalSeconds
                ElseIf toplamSaniye > 0 AndAlso satir.StartsWith("out_time_ms=") AndAlso Long.TryParse(satir.Substring(12), mikroSaniye) Then
                    ilerleme.Report(CInt(Math.Max(0, Math.Min(100, mikroSaniye / 10000 / toplamSaniye))))
                End If
            End Sub
        Dim sonuc = Await Task.Run(Function() ProcessCalistir("ffmpeg.exe", "-y -nostdin -nostats -progress pipe:1 " & argumanlar, "", takip))
        If sonuc.Item3 <> 0 Then
            Dim satirlar = sonuc.Item2.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Throw New Exception("FFmpeg: " & String.Join(" ", satirlar.Skip(Math.Max(0, satirlar.Length - 2))))
        End If
        prgAltyazi.Value = 100
    End Function

    ''' <summary>
    ''' Removes what a cancelled download left: the file, its _temp files (e.g. "Klip_temp.mp4" or
    ''' "Şarkı_temp.webm") and its .srt.
    ''' </summary>
    Private Sub TemizlemeYap(dosyaYolu As String)
        If String.IsNullOrEmpty(dosyaYolu) Then Return
        Dim silinecekler As New List(Of String) From {dosyaYolu, Path.ChangeExtension(dosyaYolu, ".srt")}
        Dim klasor As String = Path.GetDirectoryName(dosyaYolu)
        If Directory.Exists(klasor) Then
            silinecekler.AddRange(Directory.GetFiles(klasor, Path.GetFileNameWithoutExtension(dosyaYolu) & "_temp*"))
        End If
        For Each dosya As String In silinecekler
            Try
                If File.Exists(dosya) Then File.Delete(dosya)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Makes the controls that depend on an option usable only when it applies: the trim times with
    ''' chkKes, the volume unless muted, quality and subtitles for MP4, burning in with chkAltyazi,
    ''' its style with chkAltyaziGom and the background opacity with chkSiyahArkaPlan.
    ''' </summary>
    Private Sub ArayuzDurumunuGuncelle()
        If ayarlarYukleniyor Then Return
        mskBasla.Enabled = chkKes.Checked
        mskBitis.Enabled = chkKes.Checked
        numSesSeviyesi.Enabled = Not chkSessiz.Checked
        cmbKalite.Enabled = rbMp4.Checked
        chkAltyazi.Enabled = rbMp4.Checked
        chkAltyaziGom.Enabled = rbMp4.Checked AndAlso chkAltyazi.Checked
        Dim stilAcik As Boolean = chkAltyaziGom.Enabled AndAlso chkAltyaziGom.Checked
        For Each kontrol As Control In New Control() {numYaziBoyutu, btnYaziRengi, chkSiyahArkaPlan, numKenarlik}
            kontrol.Enabled = stilAcik
        Next
        numSaydamlik.Enabled = stilAcik AndAlso chkSiyahArkaPlan.Checked
    End Sub
End Class
End Namespace
