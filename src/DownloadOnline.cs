using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows.Forms;

namespace VideoDownloader
{
    public partial class DownloadOnline : Form
    {
        public DownloadOnline()
        {
            InitializeComponent();
            ClearAllControlsAndResetToDefaultView();
        }

        private void btnCreateLiveStreamerUrl_Click(object sender, EventArgs e)
        {
            var manifestUrl = tbManifestUrl.Text.Trim();
            var fileName = tbFileName.Text.Trim();

            if (string.IsNullOrEmpty(manifestUrl) || string.IsNullOrEmpty(fileName)) return;

            var highestFileResolutionUrl = GetHdResolutionOptionsInUrl(manifestUrl);

            var urlResponse = FetchUrlResponseWithCookies(highestFileResolutionUrl);

            // FetchUrlResponseWithCookies returns either an empty list (request failed) or exactly
            // two entries: the body, then the Set-Cookie header. So any non-empty result can be
            // indexed at 0 and 1.
            if (urlResponse == null || urlResponse.Count <= 0) return;
            var responseStr = urlResponse[0];
            var cookie = urlResponse[1];

            // An empty body means the variant-augmented address gave nothing, so the address the
            // user typed is requested instead.
            if (string.IsNullOrEmpty(responseStr))
            {
                urlResponse = FetchUrlResponseWithCookies(manifestUrl);
                responseStr = urlResponse[0];
                cookie = urlResponse[1];
            }

            CookieContainer cookies = null;
            // Only these two cookies are carried into the later playlist and segment requests.
            if (!string.IsNullOrEmpty(cookie)) cookies = GetRequiredCookies(cookie, new List<string> { "hdntl", "_alid_" });


            // The file name is locked here because ProcessVideos later reads it again to name the
            // download folder.
            tbFileName.Enabled = false;

            if (string.IsNullOrEmpty(responseStr))
            {
                tbFileName.Enabled = true;
                return;
            }

            // Both CRLF and LF line endings are accepted. Blank lines are kept here and removed by
            // the parser.
            var videoResolutionsDetails = responseStr.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None).ToList();

            var videos = FetchVideoResolutionDetailsFromManifest(videoResolutionsDetails);
            ProcessVideos(videos, cookies);
        }

        private void btnClearAll_Click(object sender, EventArgs e)
        {
            ClearAllControlsAndResetToDefaultView();
        }

        private List<string> FetchUrlResponseWithCookies(string url, CookieContainer cookies = null)
        {
            var returnStr = new List<string>();
            try
            {

                var req = (HttpWebRequest)WebRequest.Create(url);
                // Gzip-encoded responses are decompressed before they are read.
                req.AutomaticDecompression = DecompressionMethods.GZip;
                if (cookies != null) req.CookieContainer = cookies;

                using (var res = (HttpWebResponse)req.GetResponse())
                {
                    using (var stream = res.GetResponseStream())
                    {
                        using (var sr = new StreamReader(stream))
                        {
                            returnStr.Add(sr.ReadToEnd());
                            returnStr.Add(string.IsNullOrEmpty(res.Headers["Set-Cookie"]) ? string.Empty : res.Headers["Set-Cookie"]);
                        }
                    }
                }

                return returnStr;
            }
            catch (Exception ex)
            {
                return new List<string>();
            }
        }

        /// <summary>
        /// Returns the full response body in memory, or null if any step throws.
        /// </summary>
        private byte[] FetchFileBytesWithCookies(string url, CookieContainer cookies = null)
        {
            var returnStr = new List<string>();
            try
            {

                var req = (HttpWebRequest)WebRequest.Create(url);
                req.AutomaticDecompression = DecompressionMethods.GZip;
                if (cookies != null) req.CookieContainer = cookies;
                var ms = new MemoryStream(16384 * 4);
                using (var res = (HttpWebResponse)req.GetResponse())
                {
                    using (var stream = res.GetResponseStream())
                    {
                        using (var sr = new StreamReader(stream))
                        {
                            var buffer = new byte[4096];
                            int bytesRead;

                            while ((bytesRead = stream.Read(buffer, 0, buffer.Length)) > 0)
                            {
                                ms.Write(buffer, 0, bytesRead);
                            }
                            return ms.ToArray();
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                return null;
            }
        }

        private void DownloadVideos(string downloadLocation, List<VideoDetails> lstVideoSegments, CookieContainer cookies)
        {
            // The segment folder is prepared before any file is written into it.
            Common.CheckDirectoryExistence(downloadLocation);
            int totalParts = lstVideoSegments.Count;
            if (totalParts > 0) pnlDownloadProgress.Visible = true;

            lstVideoSegments.ForEach(video =>
            {
                // These labels are updated on the UI thread while downloads run synchronously, so
                // they may not repaint until the loop ends.
                lblDownloadFilePart.Text = "Downloading part " + video.ID + " of " + totalParts;
                lblDownloadFileProgress.Text = "fetching details online....";

                var uri = new Uri(video.URL);
                // Each segment is saved under the last part of its URL path, so two segments with
                // the same file name would overwrite each other.
                var filename = Path.GetFileName(uri.LocalPath);
                var bytes = FetchFileBytesWithCookies(video.URL, cookies);
                lblDownloadFileProgress.Text = "fetched details online. now downloading...";

                Common.CreateFile(downloadLocation + "//" + filename, bytes);
                lblDownloadFileProgress.Text = "downloading complete...";

            });
        }

        private void DownloadFile(string url, string downloadLocation)
        {
            var uri = new Uri(url);
            var filename = Path.GetFileName(uri.LocalPath);

            var webClient = new WebClient();
            downloadLocation = Path.GetFullPath(downloadLocation) + filename;

            webClient.DownloadFileCompleted += new AsyncCompletedEventHandler(Completed);
            webClient.DownloadProgressChanged += new DownloadProgressChangedEventHandler(ProgressChanged);
            webClient.DownloadFileAsync(uri, downloadLocation);
            lblDownloadFileProgress.Text = "starting...";

        }

        private void ProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            lblDownloadFileProgress.Text = e.ProgressPercentage + "% completed...";
        }
        private void Completed(object sender, AsyncCompletedEventArgs e)
        {
            lblDownloadFileProgress.Text = "Downloaded successfully...";
        }

        private List<VideoDetails> FetchVideoSegmentDetails(List<string> videoResolutionsDetails)
        {
            try
            {
                videoResolutionsDetails = videoResolutionsDetails.Where(s => !string.IsNullOrEmpty(s)).ToList();

                // Only a complete playlist is accepted. It must open with #EXTM3U and close with
                // #EXT-X-ENDLIST, otherwise null is returned and nothing downloads.
                if (videoResolutionsDetails == null || !videoResolutionsDetails.Any() ||
                !videoResolutionsDetails.First().StartsWith("#EXTM3U") ||
                !videoResolutionsDetails.Last().StartsWith("#EXT-X-ENDLIST")) return null;


                // First throws when no line starts with "http". The catch below turns that into
                // null.
                var firstContantSegmentsNode = videoResolutionsDetails.Select((v, i) => new { str = v, index = i })
                    .First(s => s.str.StartsWith("http")).index;

                // A URL on the first line has no tag line before it, so the pairing below can't
                // apply.
                if (firstContantSegmentsNode < 1) return null;
                var lstVideoContentSegments = new List<VideoDetails>();
                var id = 0;
                // The loop walks tag/URL pairs, starting at the tag just before the first URL and
                // taking the line after each tag. For example, with lines [#EXTM3U,
                // #EXT-X-TARGETDURATION, #EXTINF, http1, #EXTINF, http2, #EXT-X-ENDLIST]: the
                // first URL is at index 3, i runs 2 and 4 picking indexes 3 and 5, and the loop
                // stops at i = 6 because Count - 1 = 6.
                for (int i = firstContantSegmentsNode - 1; i < videoResolutionsDetails.Count - 1; i += 2)
                {
                    var video = new VideoDetails();
                    video.ID = ++id;
                    video.URL = videoResolutionsDetails[i + 1];

                    lstVideoContentSegments.Add(video);
                }
                return lstVideoContentSegments;
            }
            catch (Exception ex)
            {
                return null;
            }
        }
        private List<VideoDetails> FetchVideoResolutionDetailsFromManifest(List<string> videoResolutionsDetails)
        {
            if (videoResolutionsDetails == null || !videoResolutionsDetails.Any()) return null;

            videoResolutionsDetails = videoResolutionsDetails.Where(s => !string.IsNullOrEmpty(s)).ToList();

            // The first non-empty line is the playlist header. After it, lines are read as pairs:
            // a tag line with attributes, then the variant URL on the next line.
            videoResolutionsDetails = videoResolutionsDetails.Skip(1).ToList();
            var lstVideoResolutionsDetails = new List<VideoDetails>();
            for (int i = 0; i < videoResolutionsDetails.Count; i += 2)
            {
                var videoDetailStr = videoResolutionsDetails[i];
                var nextLineAfterVideoDetailStr = videoResolutionsDetails[i + 1];

                var videoDetailStrValues = videoDetailStr.Split(':').ToList();

                // A line without a colon has no attribute list, so that pair is skipped. Its ID
                // number is still used up, because ID is derived from i.
                if (videoDetailStrValues.Count <= 1) continue;

                // A comma followed by a space is masked as "- " so it isn't treated as a field
                // separator. The CODECS case turns it back into ", ".
                var actualVideoDetailStr = videoDetailStrValues[1].Replace(", ", "- ");

                var splitFieldValues = SplitFields(actualVideoDetailStr).ToList();

                // ID is the 1-based pair number. For example, i = 4 gives ID 3.
                var video = new VideoDetails
                {
                    ID = i / 2 + 1,
                    URL = nextLineAfterVideoDetailStr
                };

                splitFieldValues.ForEach(fieldStr =>
                {
                    if (fieldStr.Contains("="))
                    {
                        var values = fieldStr.Split('=').ToList();
                        var key = values[0];
                        var value = values[1];

                        switch (key.ToUpper())
                        {
                            case "PROGRAM-ID":
                                break;
                            case "BANDWIDTH":
                                video.BANDWIDTH = value;
                                break;
                            case "RESOLUTION":
                                video.RESOLUTION = value;
                                break;
                            case "CODECS":
                                video.CODECS = value.Replace("- ", ", ");
                                break;
                            case "CLOSED-CAPTIONS":
                                break;
                        }
                    }
                });
                lstVideoResolutionsDetails.Add(video);
            }

            return lstVideoResolutionsDetails;
        }

        /// <summary>
        /// Only the named cookies are picked out of a raw Set-Cookie header. When several cookies
        /// share one header they are comma-joined, which is why a leading comma is stripped. The
        /// path and domain are expected in the two ';' parts right after the name=value part. If
        /// those parts are missing, domain stays empty.
        /// </summary>
        private CookieContainer GetRequiredCookies(string cookie, List<string> destCookieNames)
        {
            CookieContainer cookies = new CookieContainer();
            var splitCookieValues = cookie.Split(';').ToList();
            destCookieNames.ForEach(destCookie =>
            {
                var sourceCookie = splitCookieValues
                    .FirstOrDefault(cookieValue => cookieValue.Contains(destCookie));
                var idx = splitCookieValues.IndexOf(sourceCookie);

                var path = string.Empty;
                var domain = string.Empty;
                if (idx >= 0)
                {
                    try
                    {
                        path = splitCookieValues[idx + 1].Replace("path=", string.Empty).Trim();
                        domain = splitCookieValues[idx + 2].Replace("domain=", string.Empty).Trim();
                    }
                    catch (Exception ex)
                    {
                    }
                }

                if (!string.IsNullOrEmpty(sourceCookie))
                {
                    if (sourceCookie.StartsWith(",")) sourceCookie = sourceCookie.Remove(0, 1);
                    var val = sourceCookie.Replace($"{destCookie}=", string.Empty);
                    if (!string.IsNullOrEmpty(val))
                    {
                        // The cookie path is always set to "/". The parsed path value isn't used.
                        cookies.Add(new Cookie(destCookie, val, "/", domain));
                    }
                }
            });

            return cookies;
        }

        private void ProcessVideos(List<VideoDetails> videos, CookieContainer cookies)
        {
            if (videos == null || !videos.Any()) return;

            // Segments are read from the last variant listed in the master playlist.
            var lastvideo = videos.LastOrDefault();
            var urlResponse = FetchUrlResponseWithCookies(lastvideo.URL, cookies);

            if (urlResponse == null || urlResponse.Count <= 0) return;
            var responseStr = urlResponse[0];
            var cookie = urlResponse[1];


            var responses = responseStr.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None).ToList();

            var videoSegments = FetchVideoSegmentDetails(responses);
            if (videoSegments == null) return;
            DownloadVideos(Common.BaseApplicationDownloadPath + tbFileName.Text.Trim(), videoSegments, cookies);
        }

        private string[] SplitFields(string csvValue)
        {
            // Without any quotes a plain comma split is enough. Quoted values such as CODECS="a,b"
            // go through TextFieldParser so the commas inside them stay in one field.
            if (!csvValue.Contains('"') && !csvValue.Contains('\''))
            {
                return csvValue.Trim(',').Split(',');
            }

            using (var parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(new StringReader(csvValue.Trim(','))))
            {
                parser.Delimiters = new[] { "," };
                parser.HasFieldsEnclosedInQuotes = true;
                return parser.ReadFields();
            }
        }

        private string GetHdResolutionOptionsInUrl(string manifestUrl)
        {
            var modifiedUrl = manifestUrl;
            var httpsProtocolNeedToBeAdded = false;
            if (modifiedUrl.StartsWith("https://"))
            {
                httpsProtocolNeedToBeAdded = true;
                modifiedUrl = modifiedUrl.Replace("https://", string.Empty);
            }

            var actualValues = modifiedUrl.Split('/').ToList();

            var actualValueIndex = actualValues.FindIndex(part => part.StartsWith("master.m3u8"));

            var maybeNeedModificationValuetIndex = actualValueIndex - 1;
            if (maybeNeedModificationValuetIndex >= 0)
            {
                var maybeNeedModificationValue = actualValues[maybeNeedModificationValuetIndex];
                var indexOfCommaInMaybeNeedModificationValue = maybeNeedModificationValue.LastIndexOf(",");
                if (indexOfCommaInMaybeNeedModificationValue >= 0)
                {
                    if (!maybeNeedModificationValue.Contains("3000,4500,"))
                        maybeNeedModificationValue = maybeNeedModificationValue.Insert(indexOfCommaInMaybeNeedModificationValue + 1, "3000,4500,");
                }
                actualValues[maybeNeedModificationValuetIndex] = maybeNeedModificationValue;
            }

            var highestFileResolutionUrl = (httpsProtocolNeedToBeAdded ? "https://" : string.Empty) + string.Join("/", actualValues);

            return highestFileResolutionUrl;
        }

        /// <summary>
        /// Puts the form back to its start state: progress hidden, inputs emptied, and the file
        /// name editable again.
        /// </summary>
        private void ClearAllControlsAndResetToDefaultView()
        {
            pnlDownloadProgress.Visible = false;
            lblDownloadFilePart.Text = string.Empty;
            lblDownloadFileProgress.Text = string.Empty;
            tbFileName.Enabled = true;
            tbFileName.Text = string.Empty;
            tbManifestUrl.Text = string.Empty;
        }
    }
}
