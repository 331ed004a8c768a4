' Downloads a single YouTube video, a whole playlist, or a link handed to yt-dlp, as MP4 or MP3.
' It can then run an FFmpeg pass that cuts, changes the volume or burns in subtitles. Each entry
' point picks an output path into indirilenDosyaYolu, which history, cleanup and progress all
' share, and calls IndirmeyiBaslat for a fresh token and the busy state. A started download then
' ends in IslemTamamlandi, IndirmeIptalEdildi or IndirmeHatasi, or in IslemiSifirla directly when
' the user backs out, and each of these returns the controls to idle. Download progress goes to
' prgIndirme through IndirmeIlerlemesiGuncelle, while FFmpeg progress goes to prgAltyazi through
' FfmpegCalistir.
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
    ''' <summary>
    ''' Used by TekVideoIndir to fetch the caption manifest and, in MP3 mode, the video's thumbnail.
    ''' </summary>
    Private aktifVideoUrl As String = ""
    ' Language code of the video's own caption track; TekVideoIndir looks for it first.
    Private bulunanDilKodu As String = ""
    ''' <summary>
    ''' True from IndirmeyiBaslat until IslemiSifirla; IndirmeIlerlemesiGuncelle ignores progress
    ''' reports while it is False.
    ''' </summary>
    Private indirmeDevamEdiyorMu As Boolean
    ''' <summary>
    ''' Replaced for every download because a cancelled source can't be reused; its token goes to
    ''' the YoutubeExplode calls, and a cancellation surfaces as OperationCanceledException, which
    ''' each download method routes to IndirmeIptalEdildi.
    ''' </summary>
    Private iptalKumandasi As Threading.CancellationTokenSource
    ''' <summary>
    ''' Restarted in IndirmeyiBaslat and stopped in IslemTamamlandi, which reports the elapsed
    ''' seconds.
    ''' </summary>
    Private ReadOnly kronometre As New Stopwatch()
    ''' <summary>
    ''' Final output path of the running download; in a playlist, of the current item. GecmiseYaz
    ''' records it and TemizlemeYap deletes around it after a cancel.
    ''' </summary>
    Private indirilenDosyaYolu As String = ""
    ''' <summary>
    ''' Together with ytDlpModu, decides the idle caption that IslemiSifirla gives btnIndir.
    ''' </summary>
    Private playlistModu As Boolean
    Private aktifPlaylistId As String = ""
    ''' <summary>
    ''' The videos PlaylistIndir walks through; aktifPlaylistBaslik names the folder they go into.
    ''' </summary>
    Private aktifPlaylistVideolari As List(Of YoutubeExplode.Playlists.PlaylistVideo)
    Private aktifPlaylistBaslik As String = ""
    ' Raised while the code itself changes options, so that ArayuzDurumunuGuncelle runs once after.
    Private ayarlarYukleniyor As Boolean
    Private ytDlpModu As Boolean
    ''' <summary>
    ''' YtDlpIndir downloads ytDlpUrl and names the file and history entry after ytDlpBaslik.
    ''' </summary>
    Private ytDlpUrl As String = ""
    Private ytDlpBaslik As String = ""
    Private ytDlpYazar As String = ""
    Private ytDlpSureSn As Double
    Private ytDlpThumbUrl As String = ""
    Private videoToplamSaniye As Double

    ''' <summary>
    ''' Single-video download through YoutubeExplode. MP4 merges the chosen-height video with the
    ''' best audio, then optionally adds captions and an FFmpeg pass; MP3 downloads the best audio,
    ''' converts it and tags it.
    ''' </summary>
    Private Async Function TekVideoIndir() As Task
        If aktifManifest Is Nothing Then
            MessageBox.Show("Lütfen önce geçerli bir bağlantı girin.",
                            "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Called only after the manifest check, so the early return above leaves the controls
        ' idle.
        IndirmeyiBaslat()


        ' Clears the subtitle status left by the previous run before anything new is reported.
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
            ' The file name comes from the title label, and the channel from the author label with
            ' its prefix removed; both feed the MP3 tags.
            Dim dosyaAdi As String = DosyaAdiDuzelt(lblVideoAdi.Text)
            Dim kanalAdi As String = lblYazar.Text.Replace("Kanal Adı: ", "")
            ' Nothing means the save dialog was cancelled; Exit Try then skips history and
            ' completion.
            Dim kayitYolu As String = KayitYoluSec(dosyaAdi)
            If kayitYolu Is Nothing Then
                lblDurum.Text = "İptal edildi."
                IslemiSifirla()
                Exit Try
            End If
            indirilenDosyaYolu = kayitYolu

            ' Built on the UI thread, so YoutubeExplode's reports reach the controls on that
            ' thread.
            Dim prog As New Progress(Of Double)(AddressOf IndirmeIlerlemesiGuncelle)

            Dim sesStreamleri = aktifManifest.GetAudioOnlyStreams()

            ' Both branches need an audio stream, so a manifest without one fails before any file
            ' is written.
            If sesStreamleri Is Nothing OrElse Not sesStreamleri.Any() Then
                Throw New Exception("Sesli içerik bulunamadı. Bağlantıyı kontrol edin.")
            End If

            Dim enIyiSes = sesStreamleri.GetWithHighestBitrate()

            If rbMp4.Checked Then
                Dim secilenKaliteText As String = If(cmbKalite.SelectedItem IsNot Nothing, cmbKalite.SelectedItem.ToString(), "")

                If String.IsNullOrEmpty(secilenKaliteText) Then
                    Throw New Exception("Lütfen bir kalite seçin.")
                End If

                ' "720p" becomes 720; text that isn't a number makes CInt throw, which lands in
                ' IndirmeHatasi.
                Dim hedefSayi As Integer = CInt(secilenKaliteText.Replace("p", ""))

                Dim uyumluVideo = UyumluVideoBul(aktifManifest, hedefSayi)

                If uyumluVideo Is Nothing Then
                    lblDurum.Text = "Seçtiğiniz kalite mevcut değil."
                    lblDurum.ForeColor = Color.Orange
                    IslemiSifirla()
                    Exit Try
                End If

                ' The converter muxes the video-only and audio-only streams into one MP4 at the
                ' request's path.
                Dim streamsToMerge As New List(Of YoutubeExplode.Videos.Streams.IStreamInfo) From {
                    uyumluVideo,
                    enIyiSes
                }

                ' A temporary file is needed whenever FFmpeg must rewrite the download: for mute
                ' or volume, burned-in subtitles, or a cut.
                Dim sesAyarlarMi As Boolean = chkSessiz.Checked OrElse numSesSeviyesi.Value <> 100
                Dim altyaziAyarlarMi As Boolean = (chkAltyazi.Checked AndAlso chkAltyaziGom.Checked) OrElse chkKes.Checked
                Dim tempDosyaKullanilacakMi As Boolean = altyaziAyarlarMi OrElse sesAyarlarMi

                Dim tempDosyaYolu As String = indirilenDosyaYolu
                ' ChangeExtension with Nothing strips ".mp4", so "C:\x\Klip.mp4" downloads to
                ' "C:\x\Klip_temp.mp4" and FFmpeg writes the real name.
                If tempDosyaKullanilacakMi Then tempDosyaYolu = Path.ChangeExtension(indirilenDosyaYolu, Nothing) & "_temp.mp4"

                Dim request = New ConversionRequestBuilder(tempDosyaYolu).Build()

                Await youtube.Videos.DownloadAsync(streamsToMerge, request, prog, iptalKumandasi.Token)
                Dim altyaziDosyaYolu As String = ""

                ' Captions are handled in their own Try, so a caption failure only shows on
                ' lblAltyaziDurum and the video download still completes.
                If chkAltyazi.Checked Then
                    Try
                        lblAltyaziDurum.Text = "Altyazı aranıyor..."
                        lblAltyaziDurum.ForeColor = Color.Blue
                        Dim manifest = Await youtube.Videos.ClosedCaptions.GetManifestAsync(aktifVideoUrl)

                        ' Three fallbacks: the exact code, then a prefix match ("en" finds
                        ' "en-US"), then whatever track comes first.
                        Dim onayliAltyazi = manifest.Tracks.FirstOrDefault(Function(t) t.Language.Code = bulunanDilKodu)
                        If onayliAltyazi Is Nothing Then
                            onayliAltyazi = manifest.Tracks.FirstOrDefault(Function(t) t.Language.Code.StartsWith(bulunanDilKodu))
                        End If
                        If onayliAltyazi Is Nothing Then
                            onayliAltyazi = manifest.Tracks.FirstOrDefault()
                        End If

                        If onayliAltyazi IsNot Nothing Then
                            lblAltyaziDurum.Text = "Dil: " & onayliAltyazi.Language.Name
                            ' The .srt shares the output's base name; the deletion below and
                            ' TemizlemeYap find it by that name.
                            altyaziDosyaYolu = Path.ChangeExtension(indirilenDosyaYolu, ".srt")
                            Await youtube.Videos.ClosedCaptions.DownloadAsync(onayliAltyazi, altyaziDosyaYolu, Nothing, Nothing)
                            ' With a cut, cues are shifted by its start so they line up with the
                            ' trimmed video. With a start of 00:01:00, a cue at 00:01:05 becomes
                            ' 00:00:05.
                            AltyaziZamanlaVeDuzelt(altyaziDosyaYolu, If(chkKes.Checked, TimeSpan.Parse(mskBasla.Text), TimeSpan.Zero))
                        Else
                            lblAltyaziDurum.Text = "Altyazı yok."
                            lblAltyaziDurum.ForeColor = Color.Red
                        End If
                    Catch ex As Exception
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
                    ' altyaziDosyaYolu is still "" when no captions were fetched; FfmpegIleIsle
                    ' checks File.Exists before burning in, and File.Exists("") is False.
                    Await FfmpegIleIsle(tempDosyaYolu, altyaziDosyaYolu, indirilenDosyaYolu)
                    Try
                        If File.Exists(tempDosyaYolu) Then File.Delete(tempDosyaYolu)
                        ' The .srt is removed only when it was burned in; a caption downloaded
                        ' without burning in stays next to the video.
                        If File.Exists(altyaziDosyaYolu) AndAlso chkAltyaziGom.Checked Then
                            File.Delete(altyaziDosyaYolu)
                        End If
                    Catch
                    End Try

                    lblAltyaziDurum.Text = "Tüm işlemler tamamlandı."
                    lblAltyaziDurum.ForeColor = Color.Green
                    prgAltyazi.Visible = False

                    ' "/select," opens Explorer with the finished file highlighted; this happens
                    ' only after an FFmpeg pass.
                    Process.Start("explorer.exe", "/select,""" & indirilenDosyaYolu & """")
                End If

            Else
                ' The temporary audio keeps its container's extension, for example
                ' "Şarkı_temp.webm", so FFmpeg can detect the input.
                Dim uzanti As String = "." & enIyiSes.Container.Name
                Dim sesDosyaYolu As String = Path.ChangeExtension(indirilenDosyaYolu, Nothing) & "_temp" & uzanti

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
                ' The video metadata is fetched again because the manifest carries no thumbnails;
                ' the largest thumbnail becomes the MP3 cover.
                Dim videoVer = Await youtube.Videos.GetAsync(aktifVideoUrl)
                Dim kapakResmi = videoVer.Thumbnails.GetWithHighestResolution()

                If kapakResmi IsNot Nothing Then
                    Await Mp3Etiketle(indirilenDosyaYolu, dosyaAdi, kanalAdi, kapakResmi.Url)
                End If
            End If

            ' Reached only on success; both Exit Try paths skip history and completion.
            GecmiseYaz(dosyaAdi)
            IslemTamamlandi()

        Catch ex As OperationCanceledException
            ' This handler sits before the general Exception handler, which would otherwise take
            ' cancellations as errors.
            IndirmeIptalEdildi()

        Catch ex As Exception
            IndirmeHatasi(ex)
        End Try
    End Function

    ''' <summary>Puts the controls into the download state, with a new token and a running stopwatch.</summary>
    Private Sub IndirmeyiBaslat()
        indirmeDevamEdiyorMu = True
        iptalKumandasi = New Threading.CancellationTokenSource()

        kronometre.Restart()
        ' While busy, btnIndir shows a cancel caption and colours; IslemiSifirla restores them.
        btnIndir.Text = "İptal Et"
        btnIndir.BackColor = Color.IndianRed
        btnIndir.ForeColor = Color.White
        btnDosyaAc.Enabled = False
        btnTemizle.Enabled = False
    End Sub

    ''' <summary>
    ''' Replaces each character Windows forbids in file names with "_", so "A/B: C?" becomes "A_B_
    ''' C_", then keeps at most 100 characters.
    ''' </summary>
    Private Function DosyaAdiDuzelt(dosyaAdi As String) As String
        Dim yasakliKarakterler As Char() = Path.GetInvalidFileNameChars()
        For Each karakter As Char In yasakliKarakterler
            dosyaAdi = dosyaAdi.Replace(karakter, "_"c)
        Next

        ' The extension is added afterwards, so only the base name is capped.
        If dosyaAdi.Length > 100 Then dosyaAdi = dosyaAdi.Substring(0, 100)
        Return dosyaAdi
    End Function

    ''' <summary>
    ''' Where a download is saved: on the Desktop without asking when chkOtoKayit is set, else where
    ''' the save dialog says; Nothing when the dialog is cancelled.
    ''' </summary>
    Private Function KayitYoluSec(dosyaAdi As String) As String
        If chkOtoKayit.Checked Then
            Dim indirilenler As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            ' The extension follows the format radio button, which is the only way the path knows
            ' MP4 from MP3.
            Dim uzanti As String = If(rbMp4.Checked, ".mp4", ".mp3")
            Return Path.Combine(indirilenler, dosyaAdi & uzanti)
        End If
        Dim kaydetPenceresi As New SaveFileDialog()
        kaydetPenceresi.FileName = dosyaAdi

        If rbMp4.Checked Then
            kaydetPenceresi.Filter = "Video File|*.mp4"
            kaydetPenceresi.DefaultExt = "mp4"
        Else
            kaydetPenceresi.Filter = "Audio File|*.mp3"
            kaydetPenceresi.DefaultExt = "mp3"
        End If

        ' Any result other than OK, including closing the window, counts as a cancel.
        If kaydetPenceresi.ShowDialog() <> DialogResult.OK Then Return Nothing
        Return kaydetPenceresi.FileName
    End Function

    ''' <summary>The stream of the chosen height; Nothing when every one is taller.</summary>
    Private Function UyumluVideoBul(manifest As StreamManifest, hedefSayi As Integer) As IVideoStreamInfo
        ' An exact height wins first, taking the first such stream in manifest order whatever its
        ' container.
        Dim uyumluVideo = manifest.GetVideoStreams().
                                        FirstOrDefault(Function(v) v.VideoQuality.MaxHeight = hedefSayi)

        If uyumluVideo Is Nothing Then
            ' Otherwise the tallest stream that doesn't exceed the target: asking 1080 with 720
            ' and 480 on offer gives 720.
            uyumluVideo = manifest.GetVideoStreams().
                                        OrderByDescending(Function(v) v.VideoQuality.MaxHeight).
                   FirstOrDefault(Function(v) v.VideoQuality.MaxHeight <= hedefSayi)
        End If
        Return uyumluVideo
    End Function

    ''' <summary>Adds the download of indirilenDosyaYolu to the history in gecmis.txt.</summary>
    Private Sub GecmiseYaz(dosyaAdi As String)
        Try
            Dim zaman As String = DateTime.Now.ToString("dd.MM.yyyy HH:mm")
            ' One line per download in the form "time|name|path", with the time formatted as
            ' dd.MM.yyyy HH:mm.
            Dim kayit As String = $"{zaman}|{dosyaAdi}|{indirilenDosyaYolu}{Environment.NewLine}"
            ' A relative name, so the history file sits in the process's current directory; write
            ' errors are swallowed so history never fails a download.
            File.AppendAllText("gecmis.txt", kayit, System.Text.Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>The end of a finished download, then the shutdown when chkOtoKapat asks for it.</summary>
    Private Sub IslemTamamlandi()
        ' Stopped before Elapsed is read; 42.6 seconds shows as "43".
        kronometre.Stop()
        prgIndirme.Value = 100

        lblDurum.Text = "Tüm işlemler " & kronometre.Elapsed.TotalSeconds.ToString("0") & " saniyede tamamlandı."
        lblDurum.ForeColor = Color.Green
        Me.Text = "Tamamlandı."

        btnDosyaAc.Enabled = True
        btnTemizle.Enabled = True
        ' IslemiSifirla runs before the optional shutdown, so the controls are idle while the
        ' countdown runs.
        IslemiSifirla()
        If chkOtoKapat.Checked Then
            lblDurum.Text = "Bilgisayar 10 saniye içinde kapatılıyor..."
            ' Windows "shutdown /s /t 10" powers off after ten seconds; only the status text warns
            ' of it.
            Process.Start("shutdown", "/s /t 10")
        End If
    End Sub

    Private Sub IndirmeIptalEdildi()
        prgIndirme.Value = 0
        lblDurum.Text = "İndirme iptal edildi."
        lblAltyaziDurum.Text = "Altyazı iptal edildi."
        Me.Text = "İptal edildi."

        prgAltyazi.Visible = False
        lblDurum.ForeColor = Color.Orange
        ' Only the current indirilenDosyaYolu is cleaned up; in a playlist, items already finished
        ' stay in the folder.
        TemizlemeYap(indirilenDosyaYolu)
        IslemiSifirla()
    End Sub

    ''' <summary>
    ''' Unlike a cancel, an error leaves any partial files in place and also shows a message box.
    ''' </summary>
    Private Sub IndirmeHatasi(ex As Exception)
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
    End Sub

    ''' <summary>
    ''' Downloads every video of the loaded playlist into one folder named after it: MP4 at the
    ''' chosen quality, or MP3 with its tags. The progress runs over the whole list.
    ''' </summary>
    Private Async Function PlaylistIndir() As Task
        ' The list is kept here, so that loading another link meanwhile can't change it.
        Dim videolar = aktifPlaylistVideolari
        ' The Desktop is the default; a folder picked in the dialog replaces it when automatic
        ' saving is off.
        Dim klasor As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        If Not chkOtoKayit.Checked Then
            Using klasorPenceresi As New FolderBrowserDialog()
                ' Returning here happens before IndirmeyiBaslat, so there is no busy state to
                ' undo.
                If klasorPenceresi.ShowDialog() <> DialogResult.OK Then
                    lblDurum.Text = "İptal edildi."
                    Return
                End If
                klasor = klasorPenceresi.SelectedPath
            End Using
        End If
        ' Every item goes into a subfolder named after the sanitised playlist title.
        klasor = Path.Combine(klasor, DosyaAdiDuzelt(aktifPlaylistBaslik))
        IndirmeyiBaslat()
        Try
            Directory.CreateDirectory(klasor)
            Dim youtube As New YoutubeClient()
            For sira As Integer = 0 To videolar.Count - 1
                Dim video = videolar(sira)
                ' A per-iteration copy, because each Progress callback may run after the loop has
                ' moved on.
                Dim oncekiler As Integer = sira
                ' Progress covers the whole list: the third of ten items (sira 2) at 50% gives (2
                ' + 0.5) / 10 = 25%.
                Dim prog As New Progress(Of Double)(Sub(oran) IndirmeIlerlemesiGuncelle((oncekiler + oran) / videolar.Count))
                Dim dosyaAdi As String = DosyaAdiDuzelt(video.Title)
                lblAltyaziDurum.Text = $"{sira + 1}/{videolar.Count}: {video.Title}"
                Dim manifest = Await youtube.Videos.Streams.GetManifestAsync(video.Id, iptalKumandasi.Token)
                Dim enIyiSes = manifest.GetAudioOnlyStreams().GetWithHighestBitrate()
                If rbMp4.Checked Then
                    indirilenDosyaYolu = Path.Combine(klasor, dosyaAdi & ".mp4")
                    Dim uyumluVideo = UyumluVideoBul(manifest, CInt(cmbKalite.SelectedItem.ToString().Replace("p", "")))
                    ' A missing quality throws, which stops the whole list rather than skipping
                    ' this item.
                    If uyumluVideo Is Nothing Then Throw New Exception("Seçtiğiniz kalite mevcut değil.")
                    ' Playlist items go straight to the final .mp4, so the cut, volume and
                    ' subtitle options aren't applied here.
                    Await youtube.Videos.DownloadAsync(New List(Of IStreamInfo) From {uyumluVideo, enIyiSes},
                                                       New ConversionRequestBuilder(indirilenDosyaYolu).Build(), prog, iptalKumandasi.Token)
                Else
                    indirilenDosyaYolu = Path.Combine(klasor, dosyaAdi & ".mp3")
                    Dim sesDosyaYolu As String = Path.Combine(klasor, dosyaAdi & "_temp." & enIyiSes.Container.Name)
                    Await youtube.Videos.Streams.DownloadAsync(enIyiSes, sesDosyaYolu, prog, iptalKumandasi.Token)
                    prgAltyazi.Visible = True
                    Await FfmpegSesDonustur(sesDosyaYolu, indirilenDosyaYolu)
                    prgAltyazi.Visible = False
                    File.Delete(sesDosyaYolu)
                    ' Title, channel and cover come from the playlist entry rather than from a
                    ' second metadata request.
                    Await Mp3Etiketle(indirilenDosyaYolu, video.Title, video.Author.ChannelTitle, video.Thumbnails.GetWithHighestResolution().Url)
                End If
                GecmiseYaz(dosyaAdi)
            Next
            IslemTamamlandi()
        Catch ex As OperationCanceledException
            IndirmeIptalEdildi()
        Catch ex As Exception
            IndirmeHatasi(ex)
        End Try
    End Function

    ''' <summary>
    ''' Downloads the link loaded through yt-dlp at the chosen height as MP4, or as MP3, then runs
    ''' the FFmpeg step when cutting or changing the volume. yt-dlp's own lines give the progress.
    ''' </summary>
    Private Async Function YtDlpIndir() As Task
        ' The path is chosen before IndirmeyiBaslat, so cancelling the dialog needs no reset.
        Dim kayitYolu As String = KayitYoluSec(DosyaAdiDuzelt(ytDlpBaslik))
        If kayitYolu Is Nothing Then
            lblDurum.Text = "İptal edildi."
            Return
        End If
        indirilenDosyaYolu = kayitYolu
        IndirmeyiBaslat()
        Try
            ' Subtitles play no part in yt-dlp mode; only a cut or an audio change needs the
            ' FFmpeg pass.
            Dim isleme As Boolean = chkKes.Checked OrElse chkSessiz.Checked OrElse numSesSeviyesi.Value <> 100
            ' yt-dlp adds the extension itself: "Klip.%(ext)s", or "Klip_temp.%(ext)s" when FFmpeg follows.
            Dim sablon As String = Path.ChangeExtension(indirilenDosyaYolu, Nothing) & If(isleme, "_temp", "") & ".%(ext)s"
            ' The format options force mp4 or mp3, so the real name is known: with a cut,
            ' "C:\x\Klip.mp4" gives "C:\x\Klip_temp.mp4".
            Dim indirilen As String = sablon.Replace("%(ext)s", If(rbMp4.Checked, "mp4", "mp3"))
            ' Without a selection the height limit is 1080.
            Dim yukseklik As String = If(cmbKalite.SelectedItem IsNot Nothing, cmbKalite.SelectedItem.ToString().Replace("p", ""), "1080")
            ' For MP4: the best video no taller than the limit plus the best audio, else a
            ' combined stream within the limit, else the best there is; the result is remuxed to
            ' mp4. For MP3: the best audio, extracted and converted.
            Dim bicim As String = If(rbMp4.Checked,
                $"-f ""bv*[height<={yukseklik}]+ba/b[height<={yukseklik}]/b"" --merge-output-format mp4 --remux-video mp4",
                "-f ""ba/b"" -x --audio-format mp3")
            Dim prog As IProgress(Of Double) = New Progress(Of Double)(AddressOf IndirmeIlerlemesiGuncelle)
            Dim takip As Action(Of String) =
                Sub(satir)
                    ' "[download]  42.3% of ..." gives 42.3, reported as 0.423; the invariant
                    ' culture keeps the dot as the decimal separator.
                    Dim eslesme = System.Text.RegularExpressions.Regex.Match(satir, "^\[download\]\s+([\d.]+)%")
                    If eslesme.Success Then prog.Report(Double.Parse(eslesme.Groups(1).Value, Globalization.CultureInfo.InvariantCulture) / 100)
                End Sub
            ' --newline puts each progress update on its own line so takip can match it, and a
            ' quote in the URL becomes %22 so it can't close the quoted argument.
            Dim argumanlar As String = $"--newline --no-warnings --no-playlist {bicim} -o ""{sablon}"" ""{ytDlpUrl.Replace("""", "%22")}"""
            ' Runs on a worker thread to keep the form responsive; prog was made on the UI thread,
            ' so its reports still reach the controls there.
            Dim sonuc = Await Task.Run(Function() ProcessCalistir("yt-dlp.exe", argumanlar, "", takip))
            ' A non-zero third tuple item counts as failure, and the trimmed second item becomes
            ' the error text.
            If sonuc.Item3 <> 0 Then Throw New Exception(sonuc.Item2.Trim())
            If isleme Then
                prgAltyazi.Visible = True
                ' An empty subtitle path means FfmpegIleIsle only cuts or changes the volume.
                Await FfmpegIleIsle(indirilen, "", indirilenDosyaYolu)
                File.Delete(indirilen)
                prgAltyazi.Visible = False
            End If
            GecmiseYaz(ytDlpBaslik)
            IslemTamamlandi()
        Catch ex As OperationCanceledException
            IndirmeIptalEdildi()
        Catch ex As Exception
            IndirmeHatasi(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the controls to idle after a download; btnIndir's caption follows the loaded mode.
    ''' </summary>
    Private Sub IslemiSifirla()
        indirmeDevamEdiyorMu = False
        ' For example, after a playlist finishes the button reads "Listeyi İndir" again.
        btnIndir.Text = If(playlistModu, "Listeyi İndir", If(ytDlpModu, "Başlat", "İndirme ve Altyazı İşlemlerini Başlat"))
        TemaUygula(btnIndir)
        btnTemizle.Enabled = True
    End Sub

    ''' <summary>Shows a download progress of 0 to 1 on prgIndirme and in the status.</summary>
    Private Sub IndirmeIlerlemesiGuncelle(oran As Double)
        ' A report that arrives after the download has ended changes nothing.
        If Not indirmeDevamEdiyorMu Then Return
        ' Clamped to 0 to 1 before scaling, so 1.2 shows 100 and 0.456 shows 46.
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
        ' Matches SRT timestamps such as "00:01:05,500".
        Dim zamanBicimi As String = "hh\:mm\:ss\,fff"
        ' Carriage returns are removed first, so CRLF and LF files both split into blocks at blank
        ' lines.
        Dim bloklar = File.ReadAllText(srtYolu).Replace(vbCr, "").Split({vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim sonuc As New System.Text.StringBuilder()
        Dim sira As Integer = 0
        For Each blok As String In bloklar
            Dim satirlar = blok.Trim(CChar(vbLf)).Split(CChar(vbLf)).ToList()
            ' The timing line is searched for rather than assumed to be second, and blocks without
            ' one are skipped.
            Dim zamanSatiri As Integer = satirlar.FindIndex(Function(s) s.Contains("-->"))
            If zamanSatiri < 0 Then Continue For
            ' With a 60-second shift, "00:00:58,000 --> 00:01:02,000" becomes -2 s to 2 s; the
            ' start is then raised to zero.
            Dim zamanlar = satirlar(zamanSatiri).Split({"-->"}, StringSplitOptions.None).
                Select(Function(z) TimeSpan.ParseExact(z.Trim(), zamanBicimi, Globalization.CultureInfo.InvariantCulture) - kaydirma).ToArray()
            ' A cue that ends at or before the cut start, such as 00:00:50 to 00:00:59 with a
            ' 60-second shift, is dropped.
            If zamanlar(1) <= TimeSpan.Zero Then Continue For
            If zamanlar(0) < TimeSpan.Zero Then zamanlar(0) = TimeSpan.Zero
            sira += 1
            sonuc.AppendLine(sira.ToString())
            sonuc.AppendLine(zamanlar(0).ToString(zamanBicimi) & " --> " & zamanlar(1).ToString(zamanBicimi))
            ' The cue's text lines are copied unchanged after the new number and times.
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
            ' With -ss and -to placed before -i, FFmpeg seeks the input; sure is the length of the
            ' cut, 00:01:00 to 00:02:30 giving 90 seconds, used for the progress bar.
            argumanlar.Append($"-ss {basla.TotalSeconds} -to {bitis.TotalSeconds} ")
            sure = (bitis - basla).TotalSeconds
        End If
        argumanlar.Append($"-i ""{girdi}"" ")
        If chkAltyazi.Checked AndAlso chkAltyaziGom.Checked AndAlso File.Exists(srtYolu) Then
            Dim renk As Color = btnYaziRengi.BackColor
            ' ASS colours are written &HAABBGGRR with the bytes reversed, so yellow (R 255, G 255,
            ' B 0) becomes &H0000FFFF.
            Dim stil As String = $"FontSize={numYaziBoyutu.Value},PrimaryColour=&H00{renk.B:X2}{renk.G:X2}{renk.R:X2},Outline={numKenarlik.Value}"
            If chkSiyahArkaPlan.Checked Then
                ' ASS alpha runs from 00 (opaque) to FF (clear), as numSaydamlik does.
                Dim arkaPlan As String = $"&H{CInt(numSaydamlik.Value):X2}000000"
                ' BorderStyle 3 draws an opaque box behind the text in the outline and back
                ' colours.
                stil &= $",BorderStyle=3,OutlineColour={arkaPlan},BackColour={arkaPlan}"
            End If
            ' In a filter, "C:\a.srt" is written 'C\:/a.srt'.
            Dim filtreYolu As String = srtYolu.Replace("\", "/").Replace(":", "\:")
            argumanlar.Append($"-vf ""subtitles='{filtreYolu}':force_style='{stil}'"" ")
        End If
        If chkSessiz.Checked Then
            ' Mute drops the audio track entirely; otherwise 150 percent becomes "volume=1.5",
            ' formatted with a dot by the invariant culture.
            argumanlar.Append("-an ")
        ElseIf numSesSeviyesi.Value <> 100 Then
            argumanlar.Append($"-af volume={(numSesSeviyesi.Value / 100).ToString(Globalization.CultureInfo.InvariantCulture)} ")
        End If
        ' The output path goes last, after every input, filter and audio option.
        argumanlar.Append($"""{cikti}""")
        Await FfmpegCalistir(argumanlar.ToString(), sure)
    End Function

    ''' <summary>Converts a downloaded audio stream to MP3.</summary>
    Private Async Function FfmpegSesDonustur(girdi As String, cikti As String) As Task
        ' -vn leaves out any video or cover stream; libmp3lame with -q:a 2 encodes
        ' variable-bitrate MP3. Passing 0 makes the duration come from FFmpeg's own output.
        Await FfmpegCalistir($"-i ""{girdi}"" -vn -c:a libmp3lame -q:a 2 ""{cikti}""", 0)
    End Function

    ''' <summary>
    ''' Runs ffmpeg.exe, found as yt-dlp.exe is, and shows its progress on prgAltyazi. toplamSaniye
    ''' is the output's length; 0 takes the input's own. A failed run throws with FFmpeg's last
    ''' lines.
    ''' </summary>
    Private Async Function FfmpegCalistir(argumanlar As String, toplamSaniye As Double) As Task
        prgAltyazi.Style = ProgressBarStyle.Blocks
        ' Created on the UI thread, so reports from the worker thread update prgAltyazi safely.
        Dim ilerleme As IProgress(Of Integer) = New Progress(Of Integer)(Sub(yuzde) prgAltyazi.Value = yuzde)
        Dim takip As Action(Of String) =
            Sub(satir)
                Dim eslesme = System.Text.RegularExpressions.Regex.Match(satir, "Duration: (\d+:\d+:\d+\.\d+)")
                Dim mikroSaniye As Long
                ' The first "Duration:" line fixes the total when none was given, and later ones
                ' are ignored. out_time_ms holds microseconds, so 100,000,000 over 200 seconds
                ' gives 100000000 / 10000 / 200 = 50%.
                If toplamSaniye <= 0 AndAlso eslesme.Success Then
                    toplamSaniye = TimeSpan.Parse(eslesme.Groups(1).Value, Globalization.CultureInfo.InvariantCulture).TotalSeconds
                ElseIf toplamSaniye > 0 AndAlso satir.StartsWith("out_time_ms=") AndAlso Long.TryParse(satir.Substring(12), mikroSaniye) Then
                    ilerleme.Report(CInt(Math.Max(0, Math.Min(100, mikroSaniye / 10000 / toplamSaniye))))
                End If
            End Sub
        ' -y overwrites the output, -nostdin stops FFmpeg from reading the console, and -progress
        ' pipe:1 writes key=value progress lines, including out_time_ms, to standard output.
        Dim sonuc = Await Task.Run(Function() ProcessCalistir("ffmpeg.exe", "-y -nostdin -nostats -progress pipe:1 " & argumanlar, "", takip))
        If sonuc.Item3 <> 0 Then
            Dim satirlar = sonuc.Item2.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' Only the last two non-empty lines of the second tuple item go into the message, to
            ' keep it short.
            Throw New Exception("FFmpeg: " & String.Join(" ", satirlar.Skip(Math.Max(0, satirlar.Length - 2))))
        End If
        ' Set to 100 because the last progress report may fall just short of the end.
        prgAltyazi.Value = 100
    End Function

    ''' <summary>
    ''' Removes what a cancelled download left: the file, its _temp files (e.g. "Klip_temp.mp4" or
    ''' "Şarkı_temp.webm"), its partial files and its .srt.
    ''' </summary>
    Private Sub TemizlemeYap(dosyaYolu As String)
        If String.IsNullOrEmpty(dosyaYolu) Then Return
        ' The output itself and its .srt, which shares the base name.
        Dim silinecekler As New List(Of String) From {dosyaYolu, Path.ChangeExtension(dosyaYolu, ".srt")}
        Dim klasor As String = Path.GetDirectoryName(dosyaYolu)
        If Directory.Exists(klasor) Then
            ' Catches each "_temp" variant, for example "Klip_temp.mp4" or "Klip_temp.webm".
            silinecekler.AddRange(Directory.GetFiles(klasor, Path.GetFileNameWithoutExtension(dosyaYolu) & "_temp*"))
            ' What a download leaves beside the file while it runs: "Klip.mp4.part", "Klip.mp4.part0.mp4"...
            silinecekler.AddRange(Directory.GetFiles(klasor, Path.GetFileName(dosyaYolu) & ".*"))
        End If
        For Each dosya As String In silinecekler
            Try
                ' Each deletion is tried on its own, so one locked file doesn't stop the rest from
                ' going.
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
        ' Burning in is possible only for MP4 and when captions are requested.
        chkAltyaziGom.Enabled = rbMp4.Checked AndAlso chkAltyazi.Checked
        ' Uses Enabled as well as Checked, so a box left ticked under MP3 doesn't enable the style
        ' controls.
        Dim stilAcik As Boolean = chkAltyaziGom.Enabled AndAlso chkAltyaziGom.Checked
        For Each kontrol As Control In New Control() {numYaziBoyutu, btnYaziRengi, chkSiyahArkaPlan, numKenarlik}
            kontrol.Enabled = stilAcik
        Next
        ' Transparency applies only to the black background box, so it also needs
        ' chkSiyahArkaPlan.
        numSaydamlik.Enabled = stilAcik AndAlso chkSiyahArkaPlan.Checked
    End Sub
End Class
End Namespace
