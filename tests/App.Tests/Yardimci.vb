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
