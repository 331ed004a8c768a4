/*
 * Downloads a video stream as separate segment files into a folder named after the file name the
 * user enters. The create button fetches the manifest, first through a URL derived by
 * Common.GetHdResolutionOptionsInUrl and then through the URL as entered if that body is empty. It
 * keeps two named cookies and lets Common parse the variant entries. ProcessVideos then fetches
 * the last variant's playlist, FetchVideoSegmentDetails turns it into numbered segments, and
 * DownloadVideos saves each segment while writing status into the progress labels. The Clear
 * button and the constructor share one reset routine for the text boxes and the progress panel.
 */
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
            // Hides the progress panel and empties both labels and both text boxes, so the form
            // opens in the same state Clear leaves it in.
            ClearAllControlsAndResetToDefaultView();
        }

        private void btnCreateLiveStreamerUrl_Click(object sender, EventArgs e)
        {
            var manifestUrl = tbManifestUrl.Text.Trim();
            var fileName = tbFileName.Text.Trim();

            // Both fields are required, and input that is only whitespace trims to empty, so
            // nothing happens.
            if (string.IsNullOrEmpty(manifestUrl) || string.IsNullOrEmpty(fileName)) return;

            var highestFileResolutionUrl = Common.GetHdResolutionOptionsInUrl(manifestUrl);

            var urlResponse = Common.FetchUrlResponseWithCookies(highestFileResolutionUrl);

            if (urlResponse == null || urlResponse.Count <= 0) return;
            // Element 0 of the returned list is read as the response body and element 1 as the
            // cookie header text.
            var responseStr = urlResponse[0];
            var cookie = urlResponse[1];

            // If the derived URL yields an empty body, the request is retried with the manifest
            // URL exactly as entered.
            if (string.IsNullOrEmpty(responseStr))
            {
                urlResponse = Common.FetchUrlResponseWithCookies(manifestUrl);
                if (urlResponse.Count <= 0) return;
                responseStr = urlResponse[0];
                cookie = urlResponse[1];
            }

            CookieContainer cookies = null;
            // Only the hdntl and _alid_ cookies are passed on to later requests. With no cookie
            // text, cookies stays null and those requests go out without a container.
            if (!string.IsNullOrEmpty(cookie)) cookies = Common.GetRequiredCookies(cookie, new List<string> { "hdntl", "_alid_" });


            // The name box stays locked because its text later picks the download folder. It is
            // re-enabled here only on an empty body, or later by Clear.
            tbFileName.Enabled = false;

            if (string.IsNullOrEmpty(responseStr))
            {
                tbFileName.Enabled = true;
                return;
            }

            // Splitting on both CRLF and LF gives one list entry per manifest line whichever line
            // ending the server uses.
            var videoResolutionsDetails = responseStr.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None).ToList();

            var videos = Common.FetchVideoResolutionDetailsFromManifest(videoResolutionsDetails);
            ProcessVideos(videos, cookies);
        }

        private void btnClearAll_Click(object sender, EventArgs e)
        {
            ClearAllControlsAndResetToDefaultView();
        }

        private byte[] FetchFileBytesWithCookies(string url, CookieContainer cookies = null)
        {
            try
            {

                var req = (HttpWebRequest)WebRequest.Create(url);
                req.AutomaticDecompression = DecompressionMethods.GZip;
                if (cookies != null) req.CookieContainer = cookies;
                // 16384 * 4 = 65536 bytes is only the starting capacity, and the stream grows for
                // larger files.
                var ms = new MemoryStream(16384 * 4);
                using (var res = (HttpWebResponse)req.GetResponse())
                {
                    using (var stream = res.GetResponseStream())
                    {
                        using (var sr = new StreamReader(stream))
                        {
                            var buffer = new byte[4096];
                            int bytesRead;

                            // The body is copied in 4096-byte chunks until Read returns 0 at the
                            // end of the response.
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
                // Any failure, including an error status thrown by GetResponse, comes back as
                // null, which DownloadVideos records as a failed part.
                return null;
            }
        }

        private void DownloadVideos(string downloadLocation, List<VideoDetails> lstVideoSegments, CookieContainer cookies)
        {
            Common.CheckDirectoryExistence(downloadLocation);
            int totalParts = lstVideoSegments.Count;
            if (totalParts > 0) pnlDownloadProgress.Visible = true;
            var failedParts = new List<int>();

            lstVideoSegments.ForEach(video =>
            {
                // IDs start at 1, so with 10 segments the label reads "Downloading part 3 of 10"
                // for the third.
                lblDownloadFilePart.Text = "Downloading part " + video.ID + " of " + totalParts;
                lblDownloadFileProgress.Text = "fetching details online....";

                var uri = new Uri(video.URL);
                // Only the last path segment is used, without the query string: .../seg_5.ts?t=1
                // gives seg_5.ts.
                var filename = Path.GetFileName(uri.LocalPath);
                var bytes = FetchFileBytesWithCookies(video.URL, cookies);
                if (bytes == null) failedParts.Add(video.ID);
                lblDownloadFileProgress.Text = "fetched details online. now downloading...";

                Common.CreateFile(downloadLocation + "//" + filename, bytes);
                lblDownloadFileProgress.Text = "downloading complete...";

            });
            // The failure list replaces the last status text, e.g. "downloading failed for part(s)
            // 2, 7...".
            if (failedParts.Any()) lblDownloadFileProgress.Text = "downloading failed for part(s) " + string.Join(", ", failedParts) + "...";
        }

        /// <summary>
        /// Starts a WebClient download in the background, and ProgressChanged and Completed report
        /// its percentage and end in the progress label.
        /// </summary>
        private void DownloadFile(string url, string downloadLocation)
        {
            var uri = new Uri(url);
            var filename = Path.GetFileName(uri.LocalPath);

            var webClient = new WebClient();
            // The file name is appended with no separator, so downloadLocation must end with one:
            // "C:\dl\" plus "a.mp4" gives "C:\dl\a.mp4".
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
                // Blank lines are removed first, so trailing newlines do not hide the closing tag.
                videoResolutionsDetails = videoResolutionsDetails.Where(s => !string.IsNullOrEmpty(s)).ToList();

                // The playlist must open with #EXTM3U and end with #EXT-X-ENDLIST, which means a
                // complete list and not a live one. Otherwise the result is null.
                if (videoResolutionsDetails == null || !videoResolutionsDetails.Any() ||
                !videoResolutionsDetails.First().StartsWith("#EXTM3U") ||
                !videoResolutionsDetails.Last().StartsWith("#EXT-X-ENDLIST")) return null;


                // First throws when no line starts with http, and the catch turns that into null.
                var firstContentSegmentsNode = videoResolutionsDetails.Select((v, i) => new { str = v, index = i })
                    .First(s => s.str.StartsWith("http")).index;

                // The first segment URL needs at least one line before it, its tag line.
                if (firstContentSegmentsNode < 1) return null;
                var lstVideoContentSegments = new List<VideoDetails>();
                var id = 0;
                // Tag lines and URL lines are read as alternating pairs. For [#EXTM3U,
                // #EXT-X-VERSION, #EXTINF, u1, #EXTINF, u2, #EXT-X-ENDLIST], the URL index is 3,
                // so i=2 takes u1 and i=4 takes u2. At i=6 the loop stops because 6 < 6 fails.
                for (int i = firstContentSegmentsNode - 1; i < videoResolutionsDetails.Count - 1; i += 2)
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
        private void ProcessVideos(List<VideoDetails> videos, CookieContainer cookies)
        {
            if (videos == null || !videos.Any()) return;

            // The last variant is chosen, so Common's ordering of the list decides which
            // resolution is downloaded.
            var lastvideo = videos.LastOrDefault();
            var urlResponse = Common.FetchUrlResponseWithCookies(lastvideo.URL, cookies);

            if (urlResponse == null || urlResponse.Count <= 0) return;
            var responseStr = urlResponse[0];
            var cookie = urlResponse[1];


            var responses = responseStr.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None).ToList();

            var videoSegments = FetchVideoSegmentDetails(responses);
            if (videoSegments == null) return;
            // The folder is the base download path plus the trimmed name text. The manifest
            // cookies are reused for every segment request.
            DownloadVideos(Common.BaseApplicationDownloadPath + tbFileName.Text.Trim(), videoSegments, cookies);
        }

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
