Imports System.Net
Imports System.Text.Json
Imports VideoDownloader

''' <summary>The rules that Form1's own helpers hold, called on Form1 as the program makes it.</summary>
Public Class Form1Kurallari
    <Fact>
    Public Sub AltyaziZamanlaVeDuzelt_KaydirirSifirdanOnceBitenleriAtarVeYenidenNumaralar()
        ' AltyaziZamanlaVeDuzelt rewrites the .srt in place after shifting every cue back by the
        ' given time. The input uses CRLF line ends and has a cue with two lines of text.
        Dim form = YeniForm()
        Dim srt = Path.Combine(GeciciKlasor(), "a.srt")
        File.WriteAllText(srt, "1" & vbCrLf & "00:00:00,000 --> 00:00:01,500" & vbCrLf & "bir" & vbCrLf & vbCrLf &
                               "2" & vbCrLf & "00:00:01,000 --> 00:00:03,250" & vbCrLf & "iki" & vbCrLf & "satır" & vbCrLf & vbCrLf &
                               "3" & vbCrLf & "00:01:04,000 --> 00:01:05,000" & vbCrLf & "üç" & vbCrLf)
        Cagir(form, "AltyaziZamanlaVeDuzelt", srt, TimeSpan.FromSeconds(2))
        ' Shifting back 2 s: cue 1 (0.000–1.500) would end at −0.5 s and is dropped. Cue 2
        ' (1.000–3.250) starts at −1.0, is clamped to zero and ends at 1.250. Cue 3 (1:04–1:05)
        ' becomes 1:02–1:03. The kept cues are renumbered 1 and 2 and written with
        ' Environment.NewLine, each followed by a blank line.
        Dim beklenen = String.Join(Environment.NewLine, "1", "00:00:00,000 --> 00:00:01,250", "iki", "satır", "",
                                   "2", "00:01:02,000 --> 00:01:03,000", "üç", "", "")
        Assert.Equal(beklenen, File.ReadAllText(srt))
        form.Close()
    End Sub

    ''' <summary>
    ''' With cutting set from 1 to 3 s and sound off, a 4 s clip must come out about 2 s long with a
    ''' video stream only.
    ''' </summary>
    <Fact>
    Public Sub FfmpegIleIsle_KeserVeSesiKapatir()
        Dim form = YeniForm()
        Dim klasor = GeciciKlasor()
        Dim klip = KlipYap(klasor, 4)
        Dim cikti = Path.Combine(klasor, "kesik.mp4")
        form.chkKes.Checked = True
        form.mskBasla.Text = "00:00:01"
        form.mskBitis.Text = "00:00:03"
        form.chkSessiz.Checked = True
        Cagir(form, "FfmpegIleIsle", klip, "", cikti)
        Assert.InRange(Sure(cikti), 1.8, 2.2)
        ' ffprobe prints one codec_type per stream, so the single word video means the audio
        ' stream was dropped.
        Assert.Equal("video", Calistir("ffprobe", $"-v error -show_entries stream=codec_type -of csv=p=0 ""{cikti}""").Trim())
        form.Close()
    End Sub

    <Fact>
    Public Sub FfmpegIleIsle_SesSeviyesiYuzdeyleDegisir()
        Dim form = YeniForm()
        Dim klasor = GeciciKlasor()
        Dim klip = KlipYap(klasor, 2)
        Dim cikti = Path.Combine(klasor, "yarim.mp4")
        form.numSesSeviyesi.Value = 50
        ' An empty second argument gives no subtitle file, so only the volume setting changes the
        ' output.
        Cagir(form, "FfmpegIleIsle", klip, "", cikti)
        ' Half the amplitude is about 6 dB less.
        Assert.InRange(OrtalamaSes(klip) - OrtalamaSes(cikti), 5.0, 7.0)
        form.Close()
    End Sub

    ''' <summary>
    ''' The same clip and subtitle are processed twice: once with the subtitle boxes unticked, then
    ''' with burning-in and a black background. The grey frame at 0.5 s falls inside the 0–2 s cue
    ''' and must differ.
    ''' </summary>
    <Fact>
    Public Sub FfmpegIleIsle_AltyaziGomulunceKarelerDegisir()
        Dim form = YeniForm()
        Dim klasor = GeciciKlasor()
        Dim klip = KlipYap(klasor, 2)
        Dim srt = Path.Combine(klasor, "klip.srt")
        File.WriteAllText(srt, "1" & vbLf & "00:00:00,000 --> 00:00:02,000" & vbLf & "ALTYAZI" & vbLf)
        Dim duz = Path.Combine(klasor, "duz.mp4"), gomulu = Path.Combine(klasor, "gomulu.mp4")
        Cagir(form, "FfmpegIleIsle", klip, srt, duz)
        form.chkAltyazi.Checked = True
        form.chkAltyaziGom.Checked = True
        form.chkSiyahArkaPlan.Checked = True
        Cagir(form, "FfmpegIleIsle", klip, srt, gomulu)
        Assert.NotEqual(Kare(duz), Kare(gomulu))
        form.Close()
    End Sub

    <Fact>
    Public Sub FfmpegIleIsle_BasarisizCalismaFfmpeginMesajiylaAtar()
        Dim form = YeniForm()
        Dim klasor = GeciciKlasor()
        ' The input does not exist, so ffmpeg fails, and the exception Cagir rethrows from the
        ' finished Task must carry ffmpeg's own error text.
        Dim hata = Assert.Throws(Of Exception)(Sub() Cagir(form, "FfmpegIleIsle", Path.Combine(klasor, "yok.mp4"), "", Path.Combine(klasor, "c.mp4")))
        Assert.Contains("No such file or directory", hata.Message)
        form.Close()
    End Sub

    <Fact>
    Public Sub Mp3Etiketle_BaslikSanatciVeKapakGeriOkunur()
        Dim form = YeniForm()
        Dim klasor = GeciciKlasor()
        Dim mp3 = Path.Combine(klasor, "sarki.mp3")
        Calistir("ffmpeg", $"-y -v error -f lavfi -i sine=duration=1 ""{mp3}""")
        Dim kapak = Path.Combine(klasor, "kapak.jpg")
        Calistir("ffmpeg", $"-y -v error -f lavfi -i testsrc2=size=64x64 -frames:v 1 ""{kapak}""")
        ' A loopback HTTP server serves the cover. BeginGetContext answers only the first request
        ' with the JPEG bytes, so Mp3Etiketle gets one chance to fetch it.
        Using sunucu As New HttpListener()
            Dim adres = $"http://127.0.0.1:{BosPort()}/"
            sunucu.Prefixes.Add(adres)
            sunucu.Start()
            sunucu.BeginGetContext(Sub(sonuc)
                                       Dim baglam = sunucu.EndGetContext(sonuc)
                                       Dim veri = File.ReadAllBytes(kapak)
                                       baglam.Response.OutputStream.Write(veri, 0, veri.Length)
                                       baglam.Response.Close()
                                   End Sub, Nothing)
            ' Cagir pumps messages until the method ends; leaving the Using block then stops the
            ' server.
            Cagir(form, "Mp3Etiketle", mp3, "Başlık", "Sanatçı", adres & "kapak.jpg")
        End Using
        Using etiket = TagLib.File.Create(mp3)
            Assert.Equal("Başlık", etiket.Tag.Title)
            Assert.Equal("Sanatçı", etiket.Tag.FirstPerformer)
            Assert.Equal(TagLib.PictureType.FrontCover, etiket.Tag.Pictures(0).Type)
            Assert.Equal(File.ReadAllBytes(kapak), etiket.Tag.Pictures(0).Data.Data)
        End Using
        form.Close()
    End Sub

    <Fact>
    Public Sub ProcessCalistir_CiktiHataVeCikisKodunuAyirir()
        Dim form = YeniForm()
        Dim satirlar As New List(Of String)
        ' The shell writes a non-ASCII line to stdout and one to stderr, then exits with 3. The
        ' result is a Tuple of stdout, stderr and exit code, and stdout lines also reach the
        ' callback.
        Dim sonuc = CType(Cagir(form, "ProcessCalistir", "sh", "-c ""echo çıktı; echo hata >&2; exit 3""", "", New Action(Of String)(AddressOf satirlar.Add)), Tuple(Of String, String, Integer))
        Assert.Equal("çıktı", sonuc.Item1.Trim())
        Assert.Equal("hata", sonuc.Item2.Trim())
        Assert.Equal(3, sonuc.Item3)
        Assert.Contains("çıktı", satirlar)
        form.Close()
    End Sub

    <Fact>
    Public Sub OkuJsonString_EksikVeMetinOlmayanDegerVarsayilaniVerir()
        Dim form = YeniForm()
        ' OkuJsonString gives text only for a JSON string; a number, null or a missing key each
        ' return the supplied default.
        Using belge = JsonDocument.Parse("{""title"":""Klip"",""duration"":5,""uploader"":null}")
            Assert.Equal("Klip", Cagir(form, "OkuJsonString", belge.RootElement, "title", "x"))
            Assert.Equal("x", Cagir(form, "OkuJsonString", belge.RootElement, "duration", "x"))
            Assert.Equal("x", Cagir(form, "OkuJsonString", belge.RootElement, "uploader", "x"))
            Assert.Equal("x", Cagir(form, "OkuJsonString", belge.RootElement, "channel", "x"))
        End Using
        form.Close()
    End Sub

    Private Shared Function OrtalamaSes(dosya As String) As Double
        ' volumedetect reports on stderr, which Calistir appends to stdout. The value follows the
        ' first colon, e.g. "mean_volume: -20.5 dB" gives -20.5, parsed with the invariant
        ' culture.
        Dim satir = Calistir("ffmpeg", $"-i ""{dosya}"" -af volumedetect -f null -").Split({vbLf}, StringSplitOptions.None).First(Function(s) s.Contains("mean_volume"))
        Return Double.Parse(satir.Split(":"c)(1).Replace("dB", "").Trim(), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function BosPort() As Integer
        ' Port 0 lets the system choose a free port. The listener is stopped so HttpListener can
        ' bind that port.
        Dim dinleyici As New Sockets.TcpListener(IPAddress.Loopback, 0)
        dinleyici.Start()
        Dim port = CType(dinleyici.LocalEndpoint, IPEndPoint).Port
        dinleyici.Stop()
        Return port
    End Function
End Class
