' Loads what a link points to (a YouTube playlist, a single YouTube video, or another site's video
' read through the yt-dlp program), fills the labels, quality list and thumbnail from it, and
' sends the download button to the matching download routine. txtUrl_TextChanged picks the loader
' and chains the loads through sonYukleme. Each loader sets the mode flags playlistModu and
' ytDlpModu, plus aktifManifest and aktifVideoUrl, which btnIndir_Click and BoyutGuncelle read
' later; BilgileriTemizle resets them all. The rest handles FFmpeg work on files of this computer,
' the dark theme, watching the clipboard, the history window, running an outside program with its
' output captured, and MP3 tagging through TagLib.
Imports System.Drawing.Drawing2D

Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Drawing.Imaging
Imports System.Net.Http
Imports YoutubeExplode
Imports YoutubeExplode.Videos
Imports YoutubeExplode.Videos.Streams
Imports YoutubeExplode.Converter
Imports TagLib




Namespace VideoDownloader
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' ================== PLAYLIST ==================
    Private Async Function PlaylistBilgisiGetir(url As String, plId As String) As Task
        ' Clearing aktifManifest makes BoyutGuncelle return early while a playlist is loaded.
        ' ytDlpModu is left as it is, but btnIndir_Click tests playlistModu first, so the playlist
        ' is what gets downloaded.
        playlistModu = True
        aktifManifest = Nothing
        aktifVideoUrl = ""
        aktifPlaylistId = plId
        aktifPlaylistVideolari = Nothing

        lblDurum.Text = "Liste bilgileri yükleniyor..."
        lblDurum.ForeColor = If(chkKoyuMod.Checked, Color.LightBlue, Color.Blue)
        btnIndir.Enabled = False

        Try
            Dim yt = New YoutubeClient()
            Dim playlist As YoutubeExplode.Playlists.Playlist = Await yt.Playlists.GetAsync(plId)
            aktifPlaylistBaslik = playlist.Title

            Dim videoListesi As New List(Of YoutubeExplode.Playlists.PlaylistVideo)()
            Dim playlistVideolari = yt.Playlists.GetVideosAsync(plId)
            ' The enumerator is walked by hand so that it is disposed even when listing fails part
            ' way.
            Dim numarator = playlistVideolari.GetAsyncEnumerator()
            Dim listeHatasi As Exception = Nothing
            Try
                While Await numarator.MoveNextAsync()
                    videoListesi.Add(numarator.Current)
                End While
            Catch ex As Exception
                ' The listing error is kept rather than thrown at once, so that the enumerator is
                ' still disposed before the outer Catch reports it.
                listeHatasi = ex
            End Try
            Try
                ' An error while disposing is swallowed so that it cannot replace the listing
                ' error kept above.
                Await numarator.DisposeAsync()
            Catch
            End Try
            If listeHatasi IsNot Nothing Then Throw listeHatasi

            ' This is set only after the whole list was read, so a failed listing leaves
            ' aktifPlaylistVideolari as Nothing.
            aktifPlaylistVideolari = videoListesi
            lblVideoAdi.Text = "📋 Playlist: " & playlist.Title
            lblYazar.Text = "Kanal: " & playlist.Author.ChannelTitle

            ' Videos without a duration add nothing, which is why the total is shown with "~". For
            ' example, 10:00 + 20:30 + one without a duration gives "3 video | Toplam ~00:30:30".
            Dim toplamSure As TimeSpan = TimeSpan.Zero
            For Each pv As YoutubeExplode.Playlists.PlaylistVideo In aktifPlaylistVideolari
                If pv.Duration.HasValue Then
                    toplamSure += pv.Duration.Value
                End If
            Next
            ' The hours count whole days too, so 25 hours prints as 25:00:00.
            lblSure.Text = $"{aktifPlaylistVideolari.Count} video | Toplam ~{Math.Floor(toplamSure.TotalHours):00}:{toplamSure:mm\:ss}"

            lblBoyut.Text = "seçimle değişir"

            Try
                If aktifPlaylistVideolari.Count > 0 Then
                    ' The thumbnail is that of the first video, with a URL built from its id. If
                    ' it fails, only the picture is cleared and the load goes on.
                    Dim thumbUrl As String = $"https://img.youtube.com/vi/{aktifPlaylistVideolari(0).Id.Value}/hqdefault.jpg"
                    Await ResmiKirpVeDoldur(thumbUrl)
                End If
            Catch
                pbResim.Image = Nothing
            End Try

            Try
                If aktifPlaylistVideolari.Count > 0 Then
                    ' The quality list comes from the first video's manifest alone. If that fails,
                    ' cmbKalite keeps what it held before.
                    Dim manifest As StreamManifest = Await yt.Videos.Streams.GetManifestAsync(aktifPlaylistVideolari(0).Url)
                    KaliteleriDoldur(manifest)
                End If
            Catch
            End Try

            btnIndir.Enabled = (aktifPlaylistVideolari.Count > 0)
            ' While a download runs, the button is the cancel button (see btnIndir_Click), so its
            ' text is left alone.
            If Not indirmeDevamEdiyorMu Then btnIndir.Text = "Listeyi İndir"
            lblDurum.Text = $"Playlist hazır. {aktifPlaylistVideolari.Count} video bulundu."
            lblDurum.ForeColor = Color.Green

            ' Cutting is turned off and locked for playlists. The uncheck raises CheckedChanged,
            ' which runs SecenekDegisti while ayarlarYukleniyor is True, and
            ' ArayuzDurumunuGuncelle then runs once more after it is False again.
            If chkKes.Checked Then
                ayarlarYukleniyor = True
                chkKes.Checked = False
                ayarlarYukleniyor = False
                ArayuzDurumunuGuncelle()
            End If
            chkKes.Enabled = False
        Catch ex As Exception
            lblDurum.Text = "Liste hatası: " & ex.Message
            lblDurum.ForeColor = Color.Red
            pbResim.Image = Nothing
            btnIndir.Enabled = False
            ' Dropping playlist mode on failure means the button no longer routes to
            ' PlaylistIndir.
            playlistModu = False
            chkKes.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Offers the manifest's heights in cmbKalite, keeping the earlier choice when it is still
    ''' offered.
    ''' </summary>
    Private Sub KaliteleriDoldur(manifest As StreamManifest)
        ' Each height appears once, highest first. For example, streams of 1080, 720, 720 and 360
        ' give "1080p", "720p" and "360p".
        Dim kaliteler = manifest.GetVideoStreams().Select(Function(s) s.VideoQuality.MaxHeight).Distinct().OrderByDescending(Function(h) h).ToList()
        Dim eskiKalite As String = If(cmbKalite.SelectedItem IsNot Nothing, cmbKalite.SelectedItem.ToString(), "")
        ' Clearing and then setting SelectedIndex raises SelectedIndexChanged, which runs
        ' BoyutGuncelle against whatever aktifManifest holds at that moment.
        cmbKalite.Items.Clear()

        For Each kaliteY As Integer In kaliteler
            cmbKalite.Items.Add(kaliteY & "p")
        Next
        If cmbKalite.Items.Count > 0 Then
            Dim eskiIndex = cmbKalite.Items.IndexOf(eskiKalite)
            ' An earlier "720p" that is still offered stays chosen at its new index. An earlier
            ' "1440p" that is no longer offered falls back to index 0, the highest height.
            cmbKalite.SelectedIndex = If(eskiIndex >= 0, eskiIndex, 0)
        End If
    End Sub

    ' ================== TEK VİDEO ==================
    Private Async Function VideoBilgisiGetir(url As String) As Task
        ' Clear playlist and yt-dlp state first so that neither is used together with this video.
        playlistModu = False
        ytDlpModu = False
        aktifManifest = Nothing
        aktifVideoUrl = ""
        bulunanDilKodu = ""

        lblDurum.Text = "Video bilgileri yükleniyor..."
        lblDurum.ForeColor = If(chkKoyuMod.Checked, Color.LightBlue, Color.Blue)
        btnIndir.Enabled = False
        ' A playlist load may have locked chkKes, so a single video unlocks it again.
        chkKes.Enabled = True
        ArayuzDurumunuGuncelle()

        Try
            Dim yt = New YoutubeClient()
            Dim video As Video = Await yt.Videos.GetAsync(url)
            Dim manifest As StreamManifest = Await yt.Videos.Streams.GetManifestAsync(video.Id)

            lblVideoAdi.Text = video.Title
            lblYazar.Text = "Kanal Adı: " & video.Author.ChannelTitle
            ' A video without a duration gets 0, so the labels show 00:00:00.
            videoToplamSaniye = If(video.Duration.HasValue, video.Duration.Value.TotalSeconds, 0)
            Dim sure As TimeSpan = TimeSpan.FromSeconds(videoToplamSaniye)
            lblSure.Text = "Süre: " & sure.ToString("hh\:mm\:ss")
            ' The cut end starts at the full length of the video.
            mskBitis.Text = sure.ToString("hh\:mm\:ss")

            Try
                ' The caption language is that of the video's own track, else of the first one.
                Dim altyazilar = Await yt.Videos.ClosedCaptions.GetManifestAsync(video.Id)
                Dim iz = If(altyazilar.Tracks.FirstOrDefault(Function(t) Not t.IsAutoGenerated), altyazilar.Tracks.FirstOrDefault())
                If iz IsNot Nothing Then bulunanDilKodu = iz.Language.Code
            Catch
            End Try

            Try
                Await ResmiKirpVeDoldur(video.Thumbnails.GetWithHighestResolution().Url)
            Catch
                pbResim.Image = Nothing
            End Try

            ' KaliteleriDoldur runs while aktifManifest is still Nothing, so the BoyutGuncelle
            ' call raised by the selection change returns early. The explicit call two lines down
            ' then computes the size with the new manifest.
            KaliteleriDoldur(manifest)
            aktifManifest = manifest
            aktifVideoUrl = url
            BoyutGuncelle()

            btnIndir.Enabled = True
            If Not indirmeDevamEdiyorMu Then btnIndir.Text = "İndirme ve Altyazı İşlemlerini Başlat"
            lblDurum.Text = "Video hazır."
            lblDurum.ForeColor = Color.Green
        Catch ex As Exception
            lblDurum.Text = "Video bulunamadı: " & ex.Message
            lblDurum.ForeColor = Color.Red
            pbResim.Image = Nothing
            btnIndir.Enabled = False
        End Try
    End Function

    ''' <summary>The loaded video's size at the chosen quality, with its best audio (MP3: that alone).</summary>
    Private Sub BoyutGuncelle()
        If aktifManifest Is Nothing Then Return
        ' When there is no audio-only stream, ses is Nothing and the audio adds 0 MB.
        Dim ses = aktifManifest.GetAudioOnlyStreams().TryGetWithHighestBitrate()
        Dim boyut As Double = If(ses IsNot Nothing, ses.Size.MegaBytes, 0)
        If rbMp4.Checked AndAlso cmbKalite.SelectedItem IsNot Nothing Then
            ' "720p" becomes 720. The stream that UyumluVideoBul returns, when not Nothing, adds
            ' its size. For example, 3.4 MB of audio plus 41.2 MB of video shows "44.6 MB".
            Dim video = UyumluVideoBul(aktifManifest, CInt(cmbKalite.SelectedItem.ToString().Replace("p", "")))
            If video IsNot Nothing Then boyut += video.Size.MegaBytes
        End If
        ' Label3 beside it already says "Tahmini Boyut:".
        lblBoyut.Text = $"{boyut:0.0} MB"
    End Sub

    ' ================== OLAYLAR ==================
    Private sonPanoMetni As String = ""
    ''' <summary>
    ''' The path of the SRT picked with btnYerelSrtSec. While it is "", YerelDosyayiIsle's
    ''' File.Exists test fails and no subtitles are used.
    ''' </summary>
    Private yerelSrtYolu As String = ""

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ArayuzDurumunuGuncelle()
        ' Takes every control's own colours before a download or the dark theme changes them.
        TemaUygula(Me)
        ' A link already on the clipboard at start is not a new one.
        If Clipboard.ContainsText() Then sonPanoMetni = Clipboard.GetText().Trim()
    End Sub

    ' The last load that txtUrl started; the next one waits for it.
    Private sonYukleme As Task = Task.CompletedTask

    ''' <summary>
    ''' A playlist link, a YouTube video link or another site's link is loaded once the box has held
    ''' it for half a second (typing has paused) and the load before has ended, so that the window
    ''' shows the link in the box, not a part of it typed earlier.
    ''' </summary>
    Private Async Sub txtUrl_TextChanged(sender As Object, e As EventArgs) Handles txtUrl.TextChanged
        ' Each keystroke starts its own run of this handler. For example, typing "ab" quickly
        ' gives two runs, and the run for "a" returns at the comparison below because the box then
        ' holds "ab".
        Dim url As String = txtUrl.Text.Trim()
        Await Task.Delay(500)
        ' Waiting for the previous load keeps two loaders from writing the labels and mode flags
        ' at the same time.
        Await sonYukleme
        If txtUrl.Text.Trim() <> url Then Return
        ' Only links containing "list=" are tried as playlists, and before videos. So a watch link
        ' that carries a list id loads the whole list.
        Dim listeId = If(url.Contains("list="), YoutubeExplode.Playlists.PlaylistId.TryParse(url), Nothing)
        If url = "" Then
            BilgileriTemizle()
        ElseIf listeId.HasValue Then
            sonYukleme = PlaylistBilgisiGetir(url, listeId.Value.Value)
        ElseIf VideoId.TryParse(url).HasValue Then
            sonYukleme = VideoBilgisiGetir(url)
        ElseIf url.StartsWith("http", StringComparison.OrdinalIgnoreCase) AndAlso Uri.IsWellFormedUriString(url, UriKind.Absolute) AndAlso
               Not (url.Contains("youtube.com/") OrElse url.Contains("youtu.be/")) Then
            sonYukleme = YtDlpVideoBilgisiGetir(url)
        End If
    End Sub

    ''' <summary>While a download runs the button cancels it; otherwise it downloads what is loaded.</summary>
    Private Async Sub btnIndir_Click(sender As Object, e As EventArgs) Handles btnIndir.Click
        If indirmeDevamEdiyorMu Then
            ' Cancelling signals the token that ProcessCalistir registers to kill the running
            ' program.
            iptalKumandasi.Cancel()
        ElseIf playlistModu Then
            Await PlaylistIndir()
        ElseIf ytDlpModu Then
            Await YtDlpIndir()
        Else
            Await TekVideoIndir()
        End If
    End Sub

    Private Sub cmbKalite_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbKalite.SelectedIndexChanged
        BoyutGuncelle()
    End Sub

    Private Sub SecenekDegisti(sender As Object, e As EventArgs) Handles chkKes.CheckedChanged, chkAltyazi.CheckedChanged,
            chkAltyaziGom.CheckedChanged, chkSiyahArkaPlan.CheckedChanged, chkSessiz.CheckedChanged, rbMp4.CheckedChanged
        ' Every option change updates which controls are enabled and recomputes the size, since
        ' MP4 or MP3 changes the estimate.
        ArayuzDurumunuGuncelle()
        BoyutGuncelle()
    End Sub

    Private Sub btnDosyaAc_Click(sender As Object, e As EventArgs) Handles btnDosyaAc.Click
        ' "/select," opens the folder with the file highlighted. The path is quoted so that spaces
        ' in it survive.
        If IO.File.Exists(indirilenDosyaYolu) Then Process.Start("explorer.exe", "/select,""" & indirilenDosyaYolu & """")
    End Sub

    ''' <summary>Shows the history in gecmis.txt, newest first, in a window of its own.</summary>
    Private Sub btnGecmis_Click(sender As Object, e As EventArgs) Handles btnGecmis.Click
        ' gecmis.txt is a relative path, so it is looked up in the current working folder.
        If Not IO.File.Exists("gecmis.txt") Then
            MessageBox.Show("Henüz indirme geçmişi yok.", "İndirme Geçmişi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim liste As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
        liste.Columns.Add("Tarih", 110)
        liste.Columns.Add("Ad", 250)
        liste.Columns.Add("Konum", 400)
        For Each satir As String In IO.File.ReadAllLines("gecmis.txt", System.Text.Encoding.UTF8).Reverse()
            ' Each line splits on "|" into date, name and location columns. Reverse puts the last
            ' appended line on top.
            liste.Items.Add(New ListViewItem(satir.Split("|"c)))
        Next
        Dim pencere As New Form With {.Text = "İndirme Geçmişi", .Size = New Size(780, 400)}
        pencere.Controls.Add(liste)
        pencere.Show(Me)
    End Sub

    Private Sub btnTemizle_Click(sender As Object, e As EventArgs) Handles btnTemizle.Click
        ' Clearing the box also raises TextChanged, which clears again after half a second; the
        ' direct call clears at once.
        txtUrl.Clear()
        BilgileriTemizle()
    End Sub

    ''' <summary>Forgets the loaded video, playlist or yt-dlp link and empties the labels.</summary>
    Private Sub BilgileriTemizle()
        aktifManifest = Nothing
        aktifVideoUrl = ""
        bulunanDilKodu = ""
        playlistModu = False
        aktifPlaylistId = ""
        aktifPlaylistVideolari = Nothing
        aktifPlaylistBaslik = ""
        ytDlpModu = False
        ytDlpUrl = ""
        ytDlpBaslik = ""
        ytDlpYazar = ""
        ytDlpSureSn = 0
        ytDlpThumbUrl = ""
        videoToplamSaniye = 0
        lblVideoAdi.Text = "-"
        lblYazar.Text = "Kanal Adı:"
        lblSure.Text = "Süre:"
        lblBoyut.Text = "-"
        lblDurum.Text = "Durum: Beklemede..."
        ' The status colour is taken from another label so that it follows the current theme.
        lblDurum.ForeColor = lblVideoAdi.ForeColor
        pbResim.Image = Nothing
        chkKes.Enabled = True
        ' During a download, the progress bar, the cancel button and IslemiSifirla's state are
        ' left to the running download.
        If Not indirmeDevamEdiyorMu Then
            prgIndirme.Value = 0
            btnIndir.Enabled = True
            IslemiSifirla()
        End If
    End Sub

    Private Sub btnYaziRengi_Click(sender As Object, e As EventArgs) Handles btnYaziRengi.Click
        ' The dialog opens on the current choice. The button's BackColor is where the chosen
        ' subtitle colour is kept.
        ColorDialog1.Color = btnYaziRengi.BackColor
        If ColorDialog1.ShowDialog() = DialogResult.OK Then btnYaziRengi.BackColor = ColorDialog1.Color
    End Sub

    Private Sub btnYerelSrtSec_Click(sender As Object, e As EventArgs) Handles btnYerelSrtSec.Click
        Using pencere As New OpenFileDialog With {.Filter = "Altyazı Dosyası|*.srt"}
            If pencere.ShowDialog() <> DialogResult.OK Then Return
            ' Cancelling the dialog returns before this line, so the earlier path stays.
            yerelSrtYolu = pencere.FileName
        End Using
        ' Picking subtitles for a file of this computer means burning them in.
        chkAltyazi.Checked = True
        chkAltyaziGom.Checked = True
        lblAltyaziDurum.Text = "Altyazı: " & IO.Path.GetFileName(yerelSrtYolu)
    End Sub

    Private Async Sub btnYerelSec_Click(sender As Object, e As EventArgs) Handles btnYerelSec.Click
        Dim girdi As String, cikti As String
        Using acPenceresi As New OpenFileDialog With {.Filter = "Video / Ses|*.mp4;*.mkv;*.webm;*.mov;*.avi;*.mp3;*.m4a;*.wav|Tüm Dosyalar|*.*"}
            If acPenceresi.ShowDialog() <> DialogResult.OK Then Return
            girdi = acPenceresi.FileName
        End Using
        Dim uzanti As String = IO.Path.GetExtension(girdi)
        ' The suggested name for "clip.mp4" is "clip_duzenlenmis.mp4". The filter allows only the
        ' same extension, so the output keeps the input's container.
        Using kaydetPenceresi As New SaveFileDialog With {.FileName = IO.Path.GetFileNameWithoutExtension(girdi) & "_duzenlenmis" & uzanti,
                                                          .Filter = $"{uzanti}|*{uzanti}", .DefaultExt = uzanti.TrimStart("."c)}
            If kaydetPenceresi.ShowDialog() <> DialogResult.OK Then Return
            cikti = kaydetPenceresi.FileName
        End Using
        Await YerelDosyayiIsle(girdi, cikti)
    End Sub

    ''' <summary>
    ''' The FFmpeg step on a file of this computer: cut, volume and the picked subtitles burnt in. A
    ''' copy of the subtitles is shifted when cutting, so that the user's own file stays as it is.
    ''' </summary>
    Private Async Function YerelDosyayiIsle(girdi As String, cikti As String) As Task
        ' When this stays "", FfmpegIleIsle gets no subtitles to burn in.
        Dim srtKopyasi As String = ""
        lblDurum.Text = "Dosya işleniyor..."
        lblDurum.ForeColor = If(chkKoyuMod.Checked, Color.LightBlue, Color.Blue)
        prgAltyazi.Visible = True
        Try
            If IO.File.Exists(yerelSrtYolu) Then
                ' A GUID name in the temp folder keeps copies from different runs apart.
                srtKopyasi = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".srt")
                IO.File.Copy(yerelSrtYolu, srtKopyasi)
                ' Subtitle times are shifted by the cut start, or by zero without a cut. Text in
                ' mskBasla that TimeSpan.Parse rejects throws, and the Catch below shows it.
                AltyaziZamanlaVeDuzelt(srtKopyasi, If(chkKes.Checked, TimeSpan.Parse(mskBasla.Text), TimeSpan.Zero))
            End If
            Await FfmpegIleIsle(girdi, srtKopyasi, cikti)
            indirilenDosyaYolu = cikti
            btnDosyaAc.Enabled = True
            lblDurum.Text = "İşlem tamamlandı: " & IO.Path.GetFileName(cikti)
            lblDurum.ForeColor = Color.Green
        Catch ex As Exception
            lblDurum.Text = "Hata: " & ex.Message
            lblDurum.ForeColor = Color.Red
        Finally
            ' Finally removes the temporary copy on success and on failure alike.
            If srtKopyasi <> "" Then IO.File.Delete(srtKopyasi)
            prgAltyazi.Visible = False
        End Try
    End Function

    Private Sub chkKoyuMod_CheckedChanged(sender As Object, e As EventArgs) Handles chkKoyuMod.CheckedChanged
        TemaUygula(Me)
    End Sub

    ' The back and fore colour each control had at start (Form1_Load), which the light theme gives back.
    Private ReadOnly ilkRenkler As New Dictionary(Of Control, Color())

    ''' <summary>
    ''' Gives a control and all it holds the dark colours while chkKoyuMod is set, else their own.
    ''' btnYaziRengi keeps its colour: it is the subtitle colour.
    ''' </summary>
    Private Sub TemaUygula(kontrol As Control)
        ' btnYaziRengi is skipped itself, but the recursion below still walks its children.
        If kontrol IsNot btnYaziRengi Then
            ' Colours are recorded only the first time, so a control met while dark never stores
            ' the dark colours as its own.
            If Not ilkRenkler.ContainsKey(kontrol) Then ilkRenkler(kontrol) = {kontrol.BackColor, kontrol.ForeColor}
            If chkKoyuMod.Checked Then
                Dim girdiMi As Boolean = TypeOf kontrol Is TextBoxBase OrElse TypeOf kontrol Is ComboBox OrElse TypeOf kontrol Is UpDownBase
                ' Input controls get a slightly lighter grey than the rest, so they stand out as
                ' fields.
                kontrol.BackColor = If(girdiMi, Color.FromArgb(45, 45, 48), Color.FromArgb(30, 30, 30))
                kontrol.ForeColor = Color.Gainsboro
            Else
                kontrol.BackColor = ilkRenkler(kontrol)(0)
                kontrol.ForeColor = ilkRenkler(kontrol)(1)
                ' Buttons draw with the system look again instead of a flat colour.
                If TypeOf kontrol Is ButtonBase Then DirectCast(kontrol, ButtonBase).UseVisualStyleBackColor = True
            End If
        End If
        For Each icerik As Control In kontrol.Controls
            TemaUygula(icerik)
        Next
    End Sub

    ''' <summary>A link newly copied to the clipboard lands in txtUrl, but not during a download.</summary>
    Private Sub tmrPano_Tick(sender As Object, e As EventArgs) Handles tmrPano.Tick
        ' The return comes before sonPanoMetni is updated, so a link copied during a download is
        ' still picked up once it ends.
        If indirmeDevamEdiyorMu OrElse Not Clipboard.ContainsText() Then Return
        Dim metin As String = Clipboard.GetText().Trim()
        If metin = sonPanoMetni Then Return
        sonPanoMetni = metin
        ' Text that is not a link is remembered but ignored. Setting txtUrl.Text raises
        ' TextChanged, which starts the load.
        If metin.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then txtUrl.Text = metin
    End Sub

    ' ================== YT-DLP VİDEO BİLGİSİ ==================
    Private Async Function YtDlpVideoBilgisiGetir(url As String) As Task
        playlistModu = False
        aktifManifest = Nothing
        aktifVideoUrl = ""
        ytDlpModu = True
        ytDlpUrl = url

        chkKes.Enabled = True
        ArayuzDurumunuGuncelle()

        ' yt-dlp.exe is looked up relative to the current working folder. Without it, the mode set
        ' above is undone.
        If Not IO.File.Exists("yt-dlp.exe") Then
            lblDurum.Text = "Bu site için gerekli bileşen eksik."
            lblDurum.ForeColor = Color.Red
            btnIndir.Enabled = False
            ytDlpModu = False
            Return
        End If

        lblDurum.Text = "Video bilgileri yükleniyor (biraz sürebilir)..."
        lblDurum.ForeColor = If(chkKoyuMod.Checked, Color.LightBlue, Color.Blue)
        btnIndir.Enabled = False
        pbResim.Image = Nothing

        Try
            Dim json As String = Await YtDlpJsonAl(url)
            ' yt-dlp's error output and exit code are not returned, so empty standard output is
            ' the only sign of failure here.
            If String.IsNullOrEmpty(json) Then
                lblDurum.Text = "Video bilgisi alınamadı. Bağlantıyı kontrol edin veya tekrar deneyin."
                lblDurum.ForeColor = Color.Red
                btnIndir.Enabled = False
                Return
            End If

            Try
                Using doc As JsonDocument = JsonDocument.Parse(json)
                    Dim kok = doc.RootElement

                    Dim baslik As String = OkuJsonString(kok, "title", "Başlıksız Video")
                    Dim kanal As String = OkuJsonString(kok, "uploader", "")
                    ' The channel name falls back from uploader to channel, then to creator, and
                    ' finally to "Bilinmeyen".
                    If String.IsNullOrEmpty(kanal) Then kanal = OkuJsonString(kok, "channel", "")
                    If String.IsNullOrEmpty(kanal) Then kanal = OkuJsonString(kok, "creator", "Bilinmeyen")

                    Dim toplamSaniye As Double = 0
                    Dim durasyonEl As JsonElement
                    ' Only a numeric duration is read. A missing or null one leaves 0, which the
                    ' label shows as unknown.
                    If kok.TryGetProperty("duration", durasyonEl) AndAlso durasyonEl.ValueKind = JsonValueKind.Number Then
                        Try
                            toplamSaniye = durasyonEl.GetDouble()
                        Catch
                            'sayıya çevrilemediyse geç
                        End Try
                    End If

                    Dim thumbUrl As String = OkuJsonString(kok, "thumbnail", "")

                    ytDlpBaslik = baslik
                    ytDlpYazar = kanal
                    ytDlpSureSn = toplamSaniye
                    ytDlpThumbUrl = thumbUrl

                    videoToplamSaniye = toplamSaniye

                    lblVideoAdi.Text = baslik
                    lblYazar.Text = "Kaynak: " & kanal

                    If toplamSaniye > 0 Then
                        Dim sure As TimeSpan = TimeSpan.FromSeconds(toplamSaniye)
                        lblSure.Text = "Süre: " & sure.ToString("hh\:mm\:ss")
                        mskBitis.Text = sure.ToString("hh\:mm\:ss")
                    Else
                        ' mskBitis keeps its earlier value when the length is unknown.
                        lblSure.Text = "Süre: bilinmiyor"
                    End If

                    lblBoyut.Text = "önceden hesaplanamıyor"
                End Using
            Catch ex As Exception
                lblDurum.Text = "Video bilgisi okunamadı: " & ex.Message
                lblDurum.ForeColor = Color.Red
                btnIndir.Enabled = False
                Return
            End Try

            Dim eskiKalite As String = If(cmbKalite.SelectedItem IsNot Nothing, cmbKalite.SelectedItem.ToString(), "")
            cmbKalite.Items.Clear()
            ' yt-dlp offers a fixed list. When the earlier choice is not in it, index 1 ("720p")
            ' is selected.
            cmbKalite.Items.Add("1080p")
            cmbKalite.Items.Add("720p")
            cmbKalite.Items.Add("480p")
            cmbKalite.Items.Add("360p")
            Dim eskiIndex As Integer = cmbKalite.Items.IndexOf(eskiKalite)
            cmbKalite.SelectedIndex = If(eskiIndex >= 0, eskiIndex, 1)

            If Not String.IsNullOrEmpty(ytDlpThumbUrl) Then
                Try
                    Await ResmiKirpVeDoldur(ytDlpThumbUrl)
                Catch
                    pbResim.Image = Nothing
                End Try
            End If

            btnIndir.Enabled = True
            If Not indirmeDevamEdiyorMu Then btnIndir.Text = "Başlat"
            lblDurum.Text = "Hazır."
            lblDurum.ForeColor = Color.Green
        Catch ex As Exception
            lblDurum.Text = "Hata: " & ex.Message
            lblDurum.ForeColor = Color.Red
            pbResim.Image = Nothing
            btnIndir.Enabled = False
            ytDlpModu = False
        End Try
    End Function

    Private Async Function YtDlpJsonAl(url As String) As Task(Of String)
        ' Task.Run keeps the blocking WaitForExit in ProcessCalistir off the UI thread.
        Return Await Task.Run(Function()
                                  ' Turning double quotes into %22 keeps a quote in the link from
                                  ' ending the quoted argument early.
                                  Dim guvenliUrl As String = If(url, "").Replace("""", "%22")
                                  ' -j makes yt-dlp print the video's details as JSON on standard
                                  ' output, which is all that is returned.
                                  Dim argumanlar As String = $"-j --no-warnings --extractor-args ""youtube:player-client=android,ios"" ""{guvenliUrl}"""
                                  Dim sonuc = ProcessCalistir("yt-dlp.exe", argumanlar, klasor:="", takip:=Nothing)
                                  Return sonuc.Item1
                              End Function)
    End Function

    ''' <summary>
    ''' Runs a program without a window in klasor (the working folder when empty). Item1 is its
    ''' standard output, Item2 its error output, Item3 its exit code. takip, when given, gets every
    ''' line of either output as it comes, so that a download can follow its progress. While a
    ''' download runs, cancelling it stops the program and throws OperationCanceledException.
    ''' </summary>
    Private Function ProcessCalistir(dosya As String, argumanlar As String, klasor As String, takip As Action(Of String)) As Tuple(Of String, String, Integer)
        ' Redirecting the outputs requires UseShellExecute False. An empty WorkingDirectory means
        ' the current folder.
        Dim bilgi As New ProcessStartInfo(dosya, argumanlar) With {
            .UseShellExecute = False, .CreateNoWindow = True, .WorkingDirectory = klasor,
            .RedirectStandardOutput = True, .RedirectStandardError = True,
            .StandardOutputEncoding = System.Text.Encoding.UTF8, .StandardErrorEncoding = System.Text.Encoding.UTF8}
        Dim cikti As New System.Text.StringBuilder(), hata As New System.Text.StringBuilder()
        ' Builds one handler per StringBuilder. Data of Nothing marks the end of a stream and is
        ' not appended. The handlers, and takip with them, run on the thread that raises the
        ' event, not the UI thread.
        Dim okuyucu = Function(hedef As System.Text.StringBuilder) New DataReceivedEventHandler(
            Sub(s, e)
                If e.Data Is Nothing Then Return
                hedef.AppendLine(e.Data)
                takip?.Invoke(e.Data)
            End Sub)
        ' The cancel token is used only while a download runs. Other calls, such as YtDlpJsonAl
        ' during a load, cannot be cancelled.
        Dim iptal = If(indirmeDevamEdiyorMu AndAlso iptalKumandasi IsNot Nothing, iptalKumandasi.Token, Threading.CancellationToken.None)
        Using islem As New Process With {.StartInfo = bilgi}
            AddHandler islem.OutputDataReceived, okuyucu(cikti)
            AddHandler islem.ErrorDataReceived, okuyucu(hata)
            islem.Start()
            islem.BeginOutputReadLine()
            islem.BeginErrorReadLine()
            ' The registration is disposed once the program has exited, so a later cancel has no
            ' process to kill.
            Using iptal.Register(Sub()
                                     If Not islem.HasExited Then islem.Kill()
                                 End Sub)
                ' WaitForExit without a timeout also waits until the asynchronous output handlers
                ' have received all data, so both builders are complete afterwards.
                islem.WaitForExit()
            End Using
            ' This throws whenever cancel was requested by now, even if the program had finished
            ' by itself.
            iptal.ThrowIfCancellationRequested()
            Return Tuple.Create(cikti.ToString(), hata.ToString(), islem.ExitCode)
        End Using
    End Function

    ''' <summary>Reads a text property of a JSON object; a missing or non-text one gives varsayilan.</summary>
    Private Function OkuJsonString(eleman As JsonElement, ad As String, varsayilan As String) As String
        Dim deger As JsonElement
        ' For example, a "title" that is null or a number also yields varsayilan.
        If eleman.TryGetProperty(ad, deger) AndAlso deger.ValueKind = JsonValueKind.String Then Return deger.GetString()
        Return varsayilan
    End Function

    ''' <summary>
    ''' Downloads the picture and crops its centre to pbResim's proportions, so that it fills the
    ''' box without bars: a 4:3 thumbnail loses its top and bottom in a wide box.
    ''' </summary>
    Private Async Function ResmiKirpVeDoldur(url As String) As Task
        Dim veri As Byte()
        Using istemci As New HttpClient()
            veri = Await istemci.GetByteArrayAsync(url)
        End Using
        Dim hedef As Size = pbResim.ClientSize
        Dim sonuc As New Bitmap(hedef.Width, hedef.Height, PixelFormat.Format32bppArgb)
        Using kaynak As System.Drawing.Image = System.Drawing.Image.FromStream(New IO.MemoryStream(veri)), cizim As Graphics = Graphics.FromImage(sonuc)
            ' The larger ratio makes the picture cover the box. For a 480x360 thumbnail in a
            ' 320x180 box, olcek = max(0.667, 0.5) = 0.667, so the source rectangle is 480x270 at
            ' y = (360 - 270) / 2 = 45, and 45 px are cut from the top and from the bottom.
            Dim olcek As Double = Math.Max(hedef.Width / kaynak.Width, hedef.Height / kaynak.Height)
            Dim genislik As Single = CSng(hedef.Width / olcek), yukseklik As Single = CSng(hedef.Height / olcek)
            cizim.InterpolationMode = InterpolationMode.HighQualityBicubic
            cizim.DrawImage(kaynak, New RectangleF(0, 0, hedef.Width, hedef.Height),
                            New RectangleF((kaynak.Width - genislik) / 2, (kaynak.Height - yukseklik) / 2, genislik, yukseklik), GraphicsUnit.Pixel)
        End Using
        pbResim.Image = sonuc
    End Function

    ''' <summary>Writes title, performer and the downloaded cover, as the front picture, into the MP3.</summary>
    Private Async Function Mp3Etiketle(dosyaYolu As String, baslik As String, sanatci As String, kapakUrl As String) As Task
        Dim kapak As Byte()
        Using istemci As New HttpClient()
            ' The cover is fetched before the file is opened, so a failed download leaves the MP3
            ' untouched.
            kapak = Await istemci.GetByteArrayAsync(kapakUrl)
        End Using
        Using mp3 = TagLib.File.Create(dosyaYolu)
            mp3.Tag.Title = baslik
            mp3.Tag.Performers = {sanatci}
            ' Replaces any pictures already in the tag with this single front cover.
            mp3.Tag.Pictures = {New Picture(New ByteVector(kapak)) With {.Type = PictureType.FrontCover}}
            mp3.Save()
        End Using
    End Function

End Class
End Namespace
