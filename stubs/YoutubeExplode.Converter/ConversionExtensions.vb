' Stand-in for the YoutubeExplode.Converter package, which NuGet does not serve here. It holds only
' what the program calls: ConversionRequestBuilder(path).Build() and the
' VideoClient.DownloadAsync(streamInfos, request, progress, cancellationToken) extension. Each stream
' is downloaded by YoutubeExplode itself; ffmpeg (Debian's, found on PATH) then muxes them into the
' requested file without re-encoding.
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports YoutubeExplode.Videos
Imports YoutubeExplode.Videos.Streams

Namespace YoutubeExplode.Converter
    Public Class ConversionRequest
        Public ReadOnly Property OutputFilePath As String

        Public Sub New(outputFilePath As String)
            Me.OutputFilePath = outputFilePath
        End Sub
    End Class

    Public Class ConversionRequestBuilder
        Private ReadOnly _outputFilePath As String

        Public Sub New(outputFilePath As String)
            _outputFilePath = outputFilePath
        End Sub

        Public Function Build() As ConversionRequest
            Return New ConversionRequest(_outputFilePath)
        End Function
    End Class

    Public Module ConversionExtensions
        ''' <summary>
        ''' Downloads every stream into a part file beside the output, then muxes the parts with
        ''' ffmpeg. Progress runs over the bytes of all streams; the part files are always removed.
        ''' </summary>
        <Extension>
        Public Async Function DownloadAsync(videoClient As VideoClient, streamInfos As IReadOnlyList(Of IStreamInfo),
                                            request As ConversionRequest, Optional progress As IProgress(Of Double) = Nothing,
                                            Optional cancellationToken As CancellationToken = Nothing) As Task
            Dim totalBytes As Double = Math.Max(1, streamInfos.Sum(Function(s) s.Size.Bytes))
            Dim doneBytes As Double = 0
            Dim parts As New List(Of String)
            Try
                For i = 0 To streamInfos.Count - 1
                    Dim info = streamInfos(i)
                    Dim part = $"{request.OutputFilePath}.part{i}.{info.Container.Name}"
                    parts.Add(part)
                    Dim before = doneBytes
                    Dim partProgress As New StreamProgress(Sub(p) progress?.Report((before + p * info.Size.Bytes) / totalBytes))
                    Await videoClient.Streams.DownloadAsync(info, part, partProgress, cancellationToken)
                    doneBytes += info.Size.Bytes
                Next

                Dim inputs = String.Join(" ", parts.Select(Function(p) $"-i ""{p}"""))
                Dim maps = String.Join(" ", parts.Select(Function(p, i) $"-map {i}"))
                Await RunFfmpegAsync($"-y -nostdin -loglevel error {inputs} {maps} -c copy ""{request.OutputFilePath}""", cancellationToken)
                progress?.Report(1)
            Finally
                For Each part In parts
                    Try
                        File.Delete(part)
                    Catch
                    End Try
                Next
            End Try
        End Function

        Private Async Function RunFfmpegAsync(arguments As String, cancellationToken As CancellationToken) As Task
            Dim startInfo As New ProcessStartInfo("ffmpeg", arguments) With {
                .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True}
            Using ffmpeg = Process.Start(startInfo)
                Dim errors = ffmpeg.StandardError.ReadToEndAsync()
                Using cancellationToken.Register(Sub()
                                                     If Not ffmpeg.HasExited Then ffmpeg.Kill()
                                                 End Sub)
                    Await Task.Run(Sub() ffmpeg.WaitForExit())
                End Using
                cancellationToken.ThrowIfCancellationRequested()
                If ffmpeg.ExitCode <> 0 Then Throw New IOException("ffmpeg: " & (Await errors).Trim())
            End Using
        End Function

        ''' <summary>Reports on the calling thread, so the parts' shares add up in order.</summary>
        Private Class StreamProgress
            Implements IProgress(Of Double)

            Private ReadOnly _report As Action(Of Double)

            Public Sub New(report As Action(Of Double))
                _report = report
            End Sub

            Public Sub Report(value As Double) Implements IProgress(Of Double).Report
                _report(value)
            End Sub
        End Class
    End Module
End Namespace
