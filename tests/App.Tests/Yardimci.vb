Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports VideoDownloader

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives Form1 as the program makes it, pumping its messages while its work runs.</summary>
Module Yardimci
    Public Function YeniForm() As Form1
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim form As New Form1()
        form.Show()
        Return form
    End Function

    Public Sub Bekle(kosul As Func(Of Boolean), Optional saniye As Integer = 120)
        Dim sinir = DateTime.Now.AddSeconds(saniye)
        While Not kosul()
            If DateTime.Now > sinir Then Throw New TimeoutException()
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Calls one of Form1's own members; an Async one is waited for.</summary>
    Public Function Cagir(form As Form1, ad As String, ParamArray argumanlar As Object()) As Object
        Dim sonuc = GetType(Form1).GetMethod(ad, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, argumanlar)
        Dim gorev = TryCast(sonuc, Task)
        If gorev Is Nothing Then Return sonuc
        Bekle(Function() gorev.IsCompleted)
        gorev.GetAwaiter().GetResult()
        Return Nothing
    End Function

    Public Function Calistir(dosya As String, argumanlar As String) As String
        Dim bilgi As New ProcessStartInfo(dosya, argumanlar) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using islem = Process.Start(bilgi)
            Dim cikti = islem.StandardOutput.ReadToEndAsync()
            Dim hata = islem.StandardError.ReadToEnd()
            islem.WaitForExit()
            Return cikti.Result & hata
        End Using
    End Function

    Public Function Sure(dosya As String) As Double
        Return Double.Parse(Calistir("ffprobe", $"-v error -show_entries format=duration -of csv=p=0 ""{dosya}""").Trim(), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A fingerprint of the frame half a second in.</summary>
    Public Function Kare(dosya As String) As String
        Return Calistir("sh", $"-c ""ffmpeg -v error -ss 0.5 -i '{dosya}' -frames:v 1 -f rawvideo -pix_fmt gray - | md5sum""")
    End Function

    Public Function GeciciKlasor() As String
        Dim klasor = Path.Combine(Path.GetTempPath(), "app-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(klasor)
        Return klasor
    End Function

    ''' <summary>A clip made with ffmpeg: colour bars and a tone.</summary>
    Public Function KlipYap(klasor As String, saniye As Integer) As String
        Dim yol = Path.Combine(klasor, "klip.mp4")
        Calistir("ffmpeg", $"-y -v error -f lavfi -i testsrc2=size=320x240:rate=25:duration={saniye} -f lavfi -i sine=frequency=440:duration={saniye} -c:v libx264 -pix_fmt yuv420p -c:a aac -shortest ""{yol}""")
        Return yol
    End Function
End Module

''' <summary>What the job tests share: the stand-in's address, a fresh Desktop, loading and downloading.</summary>
Module IsYardimcisi
    ''' <summary>The stand-in's own site, on the port that run.sh gives it (the proxy's).</summary>
    Public ReadOnly Site As String = "http://127.0.0.1:" & New Uri(Environment.GetEnvironmentVariable("http_proxy")).Port & "/site/yerel"

    ''' <summary>A new, empty Desktop, where chkOtoKayit saves.</summary>
    Public Function YeniMasaustu(form As Form1) As String
        Dim klasor = GeciciKlasor()
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", klasor)
        form.chkOtoKayit.Checked = True
        Return klasor
    End Function

    ''' <summary>Pastes a link and waits until it has loaded (green) or failed (red).</summary>
    Public Sub Yukle(form As Form1, url As String)
        form.lblDurum.ForeColor = Drawing.Color.Black
        form.txtUrl.Text = url
        Bekle(Function() form.lblDurum.ForeColor = Drawing.Color.Green OrElse form.lblDurum.ForeColor = Drawing.Color.Red)
    End Sub

    Public Sub Indir(form As Form1)
        form.btnIndir.PerformClick()
        Bekle(Function() Not CBool(Alan(form, "indirmeDevamEdiyorMu")))
    End Sub

    Public Function Alan(form As Form1, ad As String) As Object
        Return GetType(Form1).GetField(ad, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(form)
    End Function

    Public Sub AlanAta(form As Form1, ad As String, deger As Object)
        GetType(Form1).GetField(ad, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(form, deger)
    End Sub

    Public Function Yukseklik(dosya As String) As String
        Return Calistir("ffprobe", $"-v error -select_streams v -show_entries stream=height -of csv=p=0 ""{dosya}""").Trim()
    End Function

    ''' <summary>What a Windows-program stand-in of stubs/bin recorded; it must be the one on PATH.</summary>
    Public Function Kayit(program As String) As String
        Dim klasor = Environment.GetEnvironmentVariable("PATH").Split(":"c).First(Function(k) File.Exists(Path.Combine(k, program)))
        Assert.True(File.Exists(Path.Combine(klasor, "explorer.exe")), "the stand-ins of stubs/bin must come first on PATH")
        Dim yol = Path.Combine(klasor, program.Replace(".exe", "") & ".log")
        Return If(File.Exists(yol), File.ReadAllText(yol), "")
    End Function
End Module
