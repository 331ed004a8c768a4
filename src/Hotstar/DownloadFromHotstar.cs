/*
 * A window that takes a pasted video page link and turns it into a download at the resolution the
 * user picks. The user chooses a site radio button and clicks fetch. FetchVideoDetails then passes
 * the normalized link to that site's fetcher, which calls Common helpers to find the stream
 * playlist and title and fills pnlVideoResolutions with one radio button per resolution. The
 * playlist address is held in the invisible lblHiddenVideoM3U8Url, so a download needs an earlier
 * successful fetch. The download click builds a batch file from the checked resolution button and
 * the current site choice, then starts it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Web;
using System.Windows.Forms;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace VideoDownloader
{
    public class DownloadFromHotstar : Form
    {
        private Button btnClearAll;
        private TextBox tbVideoUrl;
        private Label lblVideoUrl;
        private Button btnFetchVideoDetails;
        private Label lblVideoSuccessDetails;
        private Panel VideoDetailsPanel;
        private Label lblVideoErrorDetails;
        private Label lblHiddenVideoM3U8Url;
        /// <summary>
        /// Emptied and refilled with generated radio buttons on each successful fetch. The download
        /// handler acts on whichever of them is checked.
        /// </summary>
        private Panel pnlVideoResolutions;
        private Label lblVideoContentDetails;
        private Button btnDownloadVideo;
        private Label lblLoading;
        /// <summary>
        /// The Text of its checked radio button, lowercased and trimmed, picks the branch in both
        /// FetchVideoDetails and CreateAndGetBatchFileToDownload, so editing a button's Text
        /// changes routing.
        /// </summary>
        private Panel pnlSiteSelection;
        private Label lblSiteSelection;
        private RadioButton rdbYoutube;
        private RadioButton rdbStarSports;
        private RadioButton rdbVoot;
        private RadioButton rdbHotstar;
        private IContainer components = null;

        /// <summary>
        /// ResetToDefaultControls must follow InitializeComponent because it writes to the controls
        /// created there. The lines after it leave only the hotstar and voot choices visible.
        /// </summary>
        public DownloadFromHotstar()
        {
            InitializeComponent();
            ResetToDefaultControls();
            this.lblLoading.Visible = false;
            rdbStarSports.Enabled = false;
            rdbStarSports.Visible = false;
            rdbYoutube.Visible = false;
        }

        /// <summary>
        /// Returns the form to its state before any fetch. The resolution buttons stay inside
        /// pnlVideoResolutions, but they are hidden along with VideoDetailsPanel, which contains
        /// them.
        /// </summary>
        private void ResetToDefaultControls()
        {
            VideoDetailsPanel.Visible = false;
            tbVideoUrl.Text = String.Empty;
            lblHiddenVideoM3U8Url.Text = String.Empty;
            lblVideoContentDetails.Text = String.Empty;
            lblVideoSuccessDetails.Text = String.Empty;
            ClearVideoErrorDetails();
        }

        private void ClearVideoErrorDetails()
        {
            lblVideoErrorDetails.Text = String.Empty;
            // Resetting the colour here means every message later written to lblVideoErrorDetails
            // shows in red.
            lblVideoErrorDetails.ForeColor = Color.Red;
        }

        private string CorrectUrl(string url)
        {
            if (String.IsNullOrEmpty(url))
                return url;
            if (!(url.StartsWith("http://") || url.StartsWith("https://")))
                return "http://" + url;
            return url;
        }

        private void btnFetchVideoDetails_Click(object sender, EventArgs e)
        {
            FetchVideoDetails();
        }

        /// <summary>
        /// Does nothing when no site button is checked. A domain mismatch only writes an error and
        /// leaves any earlier results on screen; the starsports branch does nothing at all.
        /// </summary>
        private void FetchVideoDetails()
        {
            var pnlSiteSelectionRadioButton = pnlSiteSelection.Controls.OfType<RadioButton>().FirstOrDefault(r => r.Checked);
            if (pnlSiteSelectionRadioButton == null)
                return;

            var selectedSite = pnlSiteSelectionRadioButton.Text;
            var url = CorrectUrl(tbVideoUrl.Text);
            switch (selectedSite.ToLower().Trim())
            {
                case "hotstar":
                    if (CheckValidSiteUrl(url, "hotstar.com"))
                        FetchVideoDetailsFromHotstar(url);
                    else
                        lblVideoErrorDetails.Text = "Invalid Hotstar Url";
                    break;

                case "voot":
                    if (CheckValidSiteUrl(url, "voot.com"))
                        FetchVideoDetailsFromVoot(url);
                    else
                        lblVideoErrorDetails.Text = "Invalid Voot Url";
                    break;

                case "starsports":
                    break;

                case "youtube":
                    if (CheckValidSiteUrl(url, "youtube.com") || CheckValidSiteUrl(url, "youtu.be"))
                        FetchVideoDetailsFromYoutube(url);
                    else
                        lblVideoErrorDetails.Text = "Invalid Youtube Url";
                    break;

            }
        }

        private void FetchVideoDetailsFromYoutube(string videoPageUrl)
        {
            var videoId = string.Empty;
            // A short-link host is requested once, and the response's ResponseUri, the address
            // after any redirects, replaces it so the v query parameter can be read from the full
            // page address.
            if (videoPageUrl.IndexOf("youtu.be") >= 0)
            {
                var responseObj = Common.FetchUrlResponseObject(videoPageUrl);
                videoPageUrl = responseObj.ResponseUri.AbsoluteUri;
            }
            if (videoPageUrl.IndexOf("youtube.com") >= 0)
            {
                videoId = Common.GetValueFromQueryString(videoPageUrl, "v");
            }
        }

        /// <summary>
        /// A plain, case-sensitive substring test anywhere in the URL, so the domain text inside a
        /// path or query string also passes.
        /// </summary>
        private bool CheckValidSiteUrl(string url, string domain)
        {
            return url.IndexOf(domain) >= 0;
        }
        /// <summary>
        /// Makes two independent requests keyed by one video id: one for the stream source and one
        /// for title details. A failed title request only leaves the title blank. A missing source
        /// stops with an error while the details panel stays hidden.
        /// </summary>
        private void FetchVideoDetailsFromHotstar(string videoPageUrl)
        {
            try
            {
                lblLoading.Visible = true;
                // The fetch below holds the window, so the label is painted now.
                lblLoading.Refresh();
                // The reset empties tbVideoUrl, so the normalized URL is written back after it.
                // Swapping these two lines would leave the box blank.
                ResetToDefaultControls();
                tbVideoUrl.Text = videoPageUrl;
                var isValidUrl = Common.IsValidUrl(videoPageUrl);
                if (String.IsNullOrEmpty(videoPageUrl) || !isValidUrl)
                {
                    lblVideoErrorDetails.Text = "Enter valid URL.";
                    return;
                }
                string hotStarVideoId = Common.GetHotStarVootVideoIdFromUrl(videoPageUrl);
                var videoM3U8urlFetchUrl = Common.GetHotStarCdnUrl(hotStarVideoId);
                var videoM3U8urlFetchResponseString = Common.FetchUrlResponse(videoM3U8urlFetchUrl);
                var videoM3U8Url = string.Empty;
                HotstarVideoM3U8UrlJson videoM3U8urlFetchResponseJsonObject = null;
                if (!string.IsNullOrEmpty(videoM3U8urlFetchResponseString))
                {
                    try
                    {
                        videoM3U8urlFetchResponseJsonObject = JsonConvert.DeserializeObject<HotstarVideoM3U8UrlJson>(videoM3U8urlFetchResponseString);
                        // The source is accepted only when errorDescription is exactly the text
                        // 200 and resultObj.src is non-empty. Any other body leaves videoM3U8Url
                        // empty, which becomes the No matching plugin error further down.
                        if (!string.IsNullOrEmpty(videoM3U8urlFetchResponseJsonObject.errorDescription) && videoM3U8urlFetchResponseJsonObject.errorDescription == "200"
                            && videoM3U8urlFetchResponseJsonObject.resultObj != null && !string.IsNullOrEmpty(videoM3U8urlFetchResponseJsonObject.resultObj.src))
                        {
                            videoM3U8Url = videoM3U8urlFetchResponseJsonObject.resultObj.src;
                        }
                    }
                    catch (Exception exception)
                    {
                        // A body that fails to deserialize is treated like an empty one, and the
                        // flow continues to the details request.
                        videoM3U8urlFetchResponseJsonObject = null;
                    }
                }

                var videoDetailsFetchUrl = Common.GetHotStarVideoDetailsUrl(hotStarVideoId);
                var videoDetailsFetchResponseString = Common.FetchUrlResponse(videoDetailsFetchUrl);
                HotstarVideoM3U8UrlJson videoDetailsFetchResponseJsonObject = null;
                if (!string.IsNullOrEmpty(videoDetailsFetchResponseString))
                {
                    try
                    {
                        videoDetailsFetchResponseJsonObject = JsonConvert.DeserializeObject<HotstarVideoM3U8UrlJson>(videoDetailsFetchResponseString);
                        // Details need only a non-empty resultCode and a contentInfo list. The
                        // first entry of that list supplies the title.
                        if (!string.IsNullOrEmpty(videoDetailsFetchResponseJsonObject.resultCode)
                            && videoDetailsFetchResponseJsonObject.resultObj != null && videoDetailsFetchResponseJsonObject.resultObj.contentInfo != null)
                        {
                            ShowVideoDetailsForHotstar(videoDetailsFetchResponseJsonObject.resultObj.contentInfo);                            
                        }
                    }
                    catch (Exception exception)
                    {
                        videoDetailsFetchResponseJsonObject = null;
                    }
                }

                if (String.IsNullOrEmpty(videoM3U8Url))
                {
                    lblVideoErrorDetails.Text = "No matching plugin found.";
                    return;
                }
                // A valid alternate playlist address derived by Common replaces the source. When
                // none is found, the source from the first request is kept.
                var optionsUrl = Common.GetHdResolutionOptionsInUrl(videoM3U8Url);
                if (!String.IsNullOrEmpty(optionsUrl) && Common.IsValidUrl(optionsUrl))
                    videoM3U8Url = optionsUrl;
                var resolutions = FetchVideoResolutions(videoM3U8Url);
                if (resolutions == null || resolutions.Count <= 0)
                {
                    lblVideoErrorDetails.Text = "No video resolution found.";
                    return;
                }
                // Stored only after resolutions were found. On every earlier exit it remains empty
                // from the reset, so a download cannot pick up a stale address.
                lblHiddenVideoM3U8Url.Text = videoM3U8Url;
                ShowVideoResolutionSelectionsForHotstar(resolutions);
            }
            catch (Exception exception)
            {
                // Any exception from the network or parsing steps ends here with a generic
                // message. The finally block hides the loading label on every path, including the
                // early returns inside the try.
                lblVideoErrorDetails.Text = "Oops! Something went wrong.";
            }
            finally
            {
                lblLoading.Visible = false;
            }
        }

        /// <summary>
        /// Details come from a POST with a JSON body and a gzip-decompressed reply. The EntryId
        /// from that reply then keys a GET that lists the available encodings.
        /// </summary>
        private void FetchVideoDetailsFromVoot(string videoPageUrl)
        {
            try
            {
                lblLoading.Visible = true;
                // The fetch below holds the window, so the label is painted now.
                lblLoading.Refresh();
                ResetToDefaultControls();
                tbVideoUrl.Text = videoPageUrl;
                var isValidUrl = Common.IsValidUrl(videoPageUrl);
                if (String.IsNullOrEmpty(videoPageUrl) || !isValidUrl)
                {
                    lblVideoErrorDetails.Text = "Enter valid URL.";
                    return;
                }
                string hotStarVootVideoId = Common.GetHotStarVootVideoIdFromUrl(videoPageUrl);
                var videoDetailsFetchUrl = Common.GetVootVideoDetailsUrl();
                var videoDetailsFetchJson = Common.GetJsonForVootVideoDetails(hotStarVootVideoId);
                var videoDetailsFetchResponseString= Common.FetchPostUrlResponse(videoDetailsFetchUrl, videoDetailsFetchJson, DecompressionMethods.GZip);
                var videoDetailsFetchResponseJsonObject = JsonConvert.DeserializeObject<JObject>(videoDetailsFetchResponseString);
                if (String.IsNullOrEmpty(videoDetailsFetchResponseString) || videoDetailsFetchResponseJsonObject == null)
                {
                    lblVideoErrorDetails.Text = "Something went wrong in fetching video details.";
                    return;
                }
                // MediaName becomes the displayed title, and EntryId is needed for the resolution
                // request.
                var mediaName = Common.GetKeyValueFromObject(videoDetailsFetchResponseJsonObject, "MediaName");
                var entryId = Common.GetKeyValueFromObject(videoDetailsFetchResponseJsonObject, "EntryId");
                var videoResolutionFetchUrl = Common.GetVootVideoResolutionUrl(entryId);
                var videoResolutionFetchResponseString = Common.FetchUrlResponse(videoResolutionFetchUrl);
                var videoResolutionFetchResponseJsonObjects = JsonConvert.DeserializeObject<JArray>(videoResolutionFetchResponseString);
                if (String.IsNullOrEmpty(videoResolutionFetchResponseString) || videoResolutionFetchResponseJsonObjects == null)
                {
                    lblVideoErrorDetails.Text = "Something went wrong in fetching video resolution details.";
                    return;
                }
                JArray flavorAssets = null;
                // The resolution reply is an array whose second element carries flavorAssets. A
                // reply with fewer than two elements ends as No video resolution found.
                if (videoResolutionFetchResponseJsonObjects.Count > 1)
                {
                    flavorAssets = JsonConvert.DeserializeObject<JArray>(Common.GetKeyValueFromObject((JObject)videoResolutionFetchResponseJsonObjects[1], "flavorAssets"));
                }
                if (flavorAssets == null || flavorAssets.Count <= 0)
                {
                    lblVideoErrorDetails.Text = "No video resolution found.";
                    return;
                }
                ShowVideoDetailsForVoot(mediaName);
                ShowVideoResolutionSelectionsForVoot(flavorAssets);
                // A template rather than a usable address: the download handler replaces @entryId
                // and @flavorId with the values packed into the chosen button's Name.
                lblHiddenVideoM3U8Url.Text = "http://vootvideo.akamaized.net/enc/fhls/p/1982551/sp/198255100/serveFlavor/entryId/@entryId/v/2/pv/1/flavorId/@flavorId/name/a.mp4/index.m3u8";
            }
            catch (Exception exception)
            {
                lblVideoErrorDetails.Text = "Oops! Something went wrong.";
            }
            finally
            {
                lblLoading.Visible = false;
            }
        }

        /// <summary>
        /// Only the first content entry is used. A positive episode number is appended, so title
        /// Show with episode 12 shows Show - Episode 12. An empty list or a blank title leaves the
        /// label as reset.
        /// </summary>
        private void ShowVideoDetailsForHotstar(List<HotstarVideoContentInfo> contentInfos)
        {
            var firstContent = contentInfos.FirstOrDefault();
            if (firstContent != null && !String.IsNullOrEmpty(firstContent.contentTitle))
            {
                var title = firstContent.contentTitle;
                if (firstContent.episodeNumber > 0)
                {
                    title += " - Episode " + firstContent.episodeNumber;
                }
                lblVideoContentDetails.Text = title;
                lblVideoContentDetails.Font = new Font(lblVideoContentDetails.Font, FontStyle.Bold);
            }
        }

        private void ShowVideoDetailsForVoot(string mediaName)
        {
            if (!String.IsNullOrEmpty(mediaName))
            {
                lblVideoContentDetails.Text = mediaName;
                lblVideoContentDetails.Font = new Font(lblVideoContentDetails.Font, FontStyle.Bold);
            }
        }
        private void ShowVideoResolutionSelectionsForHotstar(List<VideoDetails> videos)
        {
            VideoDetailsPanel.Visible = true;
            pnlVideoResolutions.Controls.Clear();
            var rdbuttons = new List<RadioButton>();
            // List.Reverse reorders the caller's list in place, so the last manifest entry is
            // listed first.
            videos.Reverse();
            videos.Select((v, i) => new { index = i, videoDetail = v }).ToList().ForEach(v =>
            {
                var videoDetail = v.videoDetail;
                var resolution = videoDetail.RESOLUTION;
                var height = videoDetail.HEIGHT;
                var text = height + "p";
                // An entry without HEIGHT is labelled with the fixed value, so resolution 256x144
                // with no height shows 15k(256x144) and is named rdbResolution15.
                if (String.IsNullOrEmpty(height))
                {
                    height = "15";
                    text = height + "k";
                }
                if (!String.IsNullOrEmpty(resolution))
                    text += "(" + resolution + ")";

                var button = new RadioButton();
                // Only a height of exactly 720 starts checked. When no entry has it, nothing is
                // checked and the download click does nothing until the user picks a resolution.
                if (height == "720")
                {
                    // The download handler strips exactly this suffix and cuts at the first
                    // parenthesis to recover the quality, so 720p(1280x720) - Recommended yields
                    // 720p. Changing this label format breaks the file name.
                    text = text + " - Recommended";
                    button.Checked = true;
                }
                button.Text = text;
                button.Name = "rdbResolution" + height;
                // Buttons are stacked 26 pixels apart by their index, so the third one sits at y
                // 52.
                button.Location = new Point(button.Location.X, 26 * v.index);
                button.Visible = true;
                button.AutoSize = true;
                rdbuttons.Add(button);
            });
            lblVideoSuccessDetails.Text = "Found " + rdbuttons.Count + " resolutions listed below. Please select one and click download.\nNOTE: Do not close this window until all the videos are downloaded completely.";
            pnlVideoResolutions.Controls.AddRange(rdbuttons.ToArray());
            pnlVideoResolutions.AutoSize = true;
        }

        private void ShowVideoResolutionSelectionsForVoot(JArray videos)
        {
            VideoDetailsPanel.Visible = true;
            pnlVideoResolutions.Controls.Clear();
            var rdbuttons = new List<RadioButton>();
            // LINQ Reverse produces a new sequence, and a fresh JArray is built from it, so the
            // caller's array keeps its order.
            videos = new JArray(videos.Reverse());
            videos.Select((v, i) => new { index = i, videoDetail = v }).ToList().ForEach(v =>
            {
                var videoDetail = (JObject)v.videoDetail;
                var width = Common.GetKeyValueFromObject(videoDetail, "width");
                var height = Common.GetKeyValueFromObject(videoDetail, "height");
                var bitrate = Common.GetKeyValueFromObject(videoDetail, "bitrate");
                var frameRate = Common.GetKeyValueFromObject(videoDetail, "frameRate");
                var flavorId = Common.GetKeyValueFromObject(videoDetail, "id");
                var entryId = Common.GetKeyValueFromObject(videoDetail, "entryId");
                var description = Common.GetKeyValueFromObject(videoDetail, "description");
                var resolution = width + "x" + height;
                var text = height + "p";
                // Name packs the quality, entryId and flavorId joined by a bar, e.g. 480p|E|F. The
                // download handler splits on the bar and reads the parts by position, so none of
                // these values may contain a bar.
                var value = text + "|" + entryId + "|" + flavorId;
                text = text + "(" + resolution + ")";

                var button = new RadioButton();
                if (!String.IsNullOrEmpty(bitrate))
                {
                    text = text + " - Bitrate=" + bitrate;
                }
                if (!String.IsNullOrEmpty(frameRate))
                {
                    text = text + " - FrameRate=" + frameRate;
                }
                if (!String.IsNullOrEmpty(description))
                {
                    text = text + " - " + description;
                }
                button.Text = text;
                button.Name = value;
                button.Location = new Point(button.Location.X, 26 * v.index);
                button.Visible = true;
                button.AutoSize = true;
                rdbuttons.Add(button);
            });
            // The first button listed, which is the last flavor in the reply, starts checked so a
            // download works without an explicit choice.
            if (rdbuttons.Count > 0)
                rdbuttons.FirstOrDefault().Checked = true;
            lblVideoSuccessDetails.Text = "Found " + rdbuttons.Count + " resolutions listed below. Please select one and click download.\nNOTE: Do not close this window until all the videos are downloaded completely.";
            pnlVideoResolutions.Controls.AddRange(rdbuttons.ToArray());
            pnlVideoResolutions.AutoSize = true;
        }

        /// <summary>
        /// Returns null when the playlist cannot be read. Element 0 of Common's result is the body
        /// and element 1 the cookie text, and an empty body gets exactly one retry before giving
        /// up.
        /// </summary>
        private List<VideoDetails> FetchVideoResolutions(string m3u8Url)
        {
            var contentWithCookies = Common.FetchUrlResponseWithCookies(m3u8Url);
            if (contentWithCookies == null || contentWithCookies.Count <= 0)
                return null;
            var responseContent = contentWithCookies[0];
            var responseCookieString = contentWithCookies[1];
            if (String.IsNullOrEmpty(responseContent))
            {
                contentWithCookies = Common.FetchUrlResponseWithCookies(m3u8Url);
                if (contentWithCookies.Count <= 0)
                    return null;
                responseContent = contentWithCookies[0];
                responseCookieString = contentWithCookies[1];
            }
            CookieContainer responseCookieContainer = null;
            if (!String.IsNullOrEmpty(responseCookieString))
                responseCookieContainer = Common.GetRequiredCookies(responseCookieString, new List<string> { "hdntl", "_alid_" });
            if (String.IsNullOrEmpty(responseContent))
                return null;
            // Splitting on both CRLF and LF handles either line ending, and empty lines are kept
            // for the manifest parser.
            var lines = responseContent.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None).ToList();
            var videos = Common.FetchVideoResolutionDetailsFromManifest(lines);
            return videos;
        }

        private void btnClearAll_Click(object sender, EventArgs e)
        {
            ResetToDefaultControls();
            // Besides the field reset, Clear also puts the site choice back to hotstar, the same
            // default InitializeComponent sets.
            this.rdbHotstar.Checked = true;
        }

        private void btnDownloadVideo_Click(object sender, EventArgs e)
        {
            try
            {
                // With no resolution checked, nothing happens and no message is shown.
                var selectedResolutionRadioButton = pnlVideoResolutions.Controls.OfType<RadioButton>().FirstOrDefault(r => r.Checked);
                if (selectedResolutionRadioButton == null)
                    return;
                var batchFilePath = CreateAndGetBatchFileToDownload(selectedResolutionRadioButton);
                // Disposing the Process after Start releases only its handle. The started batch
                // keeps running, and its exit is not waited for.
                using (Process myProcess = new Process())
                {
                    myProcess.StartInfo.FileName = batchFilePath;
                    myProcess.StartInfo.WorkingDirectory = "";
                    myProcess.Start();
                }
            }
            catch (Exception exception)
            {
                lblVideoErrorDetails.Text = "Something went wrong in starting the video download.";
            }
        }

        /// <summary>
        /// The file name is built from the displayed title and the chosen quality. Common supplies
        /// the command text that is written into a .bat file of that name.
        /// </summary>
        private string CreateAndGetBatchFileToDownload(RadioButton selectedResolution)
        {
            var quality = String.Empty;
            var name = String.Empty;            
            var liveStreamerUrlValue = String.Empty;
            var m3u8Url = lblHiddenVideoM3U8Url.Text;
            var entryId = String.Empty;
            var flavorId = String.Empty;
            var pnlSiteSelectionRadioButton = pnlSiteSelection.Controls.OfType<RadioButton>().FirstOrDefault(r => r.Checked);
            if (pnlSiteSelectionRadioButton == null)
                return string.Empty;

            var selectedSite = pnlSiteSelectionRadioButton.Text;
            switch (selectedSite.ToLower().Trim())
            {
                case "hotstar":
                    // The quality is the button text with the Recommended suffix removed, cut
                    // before the first parenthesis.
                    quality = selectedResolution.Text.Replace(" - Recommended", String.Empty).Split('(')[0];
                    // Spaces are removed from the title, so My Show - Episode 3 at 720p gives
                    // MyShow-Episode3-720p.
                    name = lblVideoContentDetails.Text.Trim().Replace(" ", String.Empty) + "-" + quality;
                    liveStreamerUrlValue = Common.GetLiveStreamerUrlForHotstar(m3u8Url, name + Common.mp4, quality);
                    break;

                case "voot":
                    // The three bar-separated parts written into Name by
                    // ShowVideoResolutionSelectionsForVoot are read back here by position.
                    var nameValues = selectedResolution.Name.Split(new char[] { '|' });
                    quality = nameValues[0];
                    entryId = nameValues[1];
                    flavorId = nameValues[2];
                    // Fills the template stored by the voot fetch, so the address is only complete
                    // once a resolution is chosen.
                    m3u8Url = m3u8Url.Replace("@entryId", entryId).Replace("@flavorId", flavorId);
                    name = lblVideoContentDetails.Text.Trim().Replace(" ", String.Empty) + "-" + quality;
                    liveStreamerUrlValue = Common.GetLiveStreamerUrlForVoot(m3u8Url, name + Common.mp4);
                    break;

                case "starsports":
                    break;

                case "youtube":
                    break;

            }

            // Characters that Path.GetInvalidFileNameChars reports, such as ? or :, are dropped
            // before the .bat suffix is added, so a title containing them still yields a writable
            // name.
            name = GetSafeFilename(name);
            var fileName = name + Common.bat;
            Common.CreateBatFile(fileName, liveStreamerUrlValue);
            return fileName;
        }

        private void myProcess_Exited(object sender, System.EventArgs e)
        {
            var width = String.Empty;
        }

        private string GetSafeFilename(string fileName)
        {
            char[] invalidChars = Path.GetInvalidFileNameChars();
            return new string(fileName.Where(x => !invalidChars.Contains(x)).ToArray());
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Besides layout, this is where the three buttons are wired to their click handlers and
        /// where rdbHotstar is checked, making hotstar the starting site.
        /// </summary>
        private void InitializeComponent()
        {
            this.btnClearAll = new Button();
            this.tbVideoUrl = new TextBox();
            this.lblVideoUrl = new Label();
            this.btnFetchVideoDetails = new Button();
            this.lblVideoSuccessDetails = new Label();
            this.VideoDetailsPanel = new Panel();
            this.btnDownloadVideo = new Button();
            this.lblVideoContentDetails = new Label();
            this.pnlVideoResolutions = new Panel();
            this.lblVideoErrorDetails = new Label();
            this.lblHiddenVideoM3U8Url = new Label();
            this.lblLoading = new Label();
            this.pnlSiteSelection = new Panel();
            this.rdbYoutube = new RadioButton();
            this.rdbStarSports = new RadioButton();
            this.rdbVoot = new RadioButton();
            this.rdbHotstar = new RadioButton();
            this.lblSiteSelection = new Label();
            this.VideoDetailsPanel.SuspendLayout();
            this.pnlSiteSelection.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnClearAll
            // 
            this.btnClearAll.Location = new Point(881, 87);
            this.btnClearAll.Name = "btnClearAll";
            this.btnClearAll.RightToLeft = RightToLeft.Yes;
            this.btnClearAll.Size = new Size(111, 38);
            this.btnClearAll.TabIndex = 8;
            this.btnClearAll.Text = "Clear";
            this.btnClearAll.UseVisualStyleBackColor = true;
            this.btnClearAll.Click += new EventHandler(this.btnClearAll_Click);
            // 
            // tbVideoUrl
            // 
            this.tbVideoUrl.Location = new Point(248, 93);
            this.tbVideoUrl.Name = "tbVideoUrl";
            this.tbVideoUrl.Size = new Size(473, 22);
            this.tbVideoUrl.TabIndex = 0;
            // 
            // lblVideoUrl
            // 
            this.lblVideoUrl.AutoSize = true;
            this.lblVideoUrl.Location = new Point(57, 98);
            this.lblVideoUrl.Name = "lblVideoUrl";
            this.lblVideoUrl.Size = new Size(114, 17);
            this.lblVideoUrl.TabIndex = 1;
            this.lblVideoUrl.Text = "Enter Video URL";
            // 
            // btnFetchVideoDetails
            // 
            this.btnFetchVideoDetails.Location = new Point(727, 87);
            this.btnFetchVideoDetails.Name = "btnFetchVideoDetails";
            this.btnFetchVideoDetails.RightToLeft = RightToLeft.Yes;
            this.btnFetchVideoDetails.Size = new Size(148, 38);
            this.btnFetchVideoDetails.TabIndex = 9;
            this.btnFetchVideoDetails.Text = "Fetch Video Details";
            this.btnFetchVideoDetails.UseVisualStyleBackColor = true;
            this.btnFetchVideoDetails.Click += new EventHandler(this.btnFetchVideoDetails_Click);
            // 
            // lblVideoSuccessDetails
            // 
            this.lblVideoSuccessDetails.AutoSize = true;
            this.lblVideoSuccessDetails.Location = new Point(33, 49);
            this.lblVideoSuccessDetails.Name = "lblVideoSuccessDetails";
            this.lblVideoSuccessDetails.Size = new Size(137, 17);
            this.lblVideoSuccessDetails.TabIndex = 10;
            this.lblVideoSuccessDetails.Text = "Download Video Info";
            // 
            // VideoDetailsPanel
            // 
            this.VideoDetailsPanel.Controls.Add(this.btnDownloadVideo);
            this.VideoDetailsPanel.Controls.Add(this.lblVideoContentDetails);
            this.VideoDetailsPanel.Controls.Add(this.pnlVideoResolutions);
            this.VideoDetailsPanel.Controls.Add(this.lblVideoSuccessDetails);
            this.VideoDetailsPanel.Location = new Point(60, 195);
            this.VideoDetailsPanel.Name = "VideoDetailsPanel";
            this.VideoDetailsPanel.Size = new Size(932, 497);
            this.VideoDetailsPanel.TabIndex = 11;
            // 
            // btnDownloadVideo
            // 
            this.btnDownloadVideo.Location = new Point(699, 218);
            this.btnDownloadVideo.Name = "btnDownloadVideo";
            this.btnDownloadVideo.RightToLeft = RightToLeft.Yes;
            this.btnDownloadVideo.Size = new Size(208, 38);
            this.btnDownloadVideo.TabIndex = 14;
            this.btnDownloadVideo.Text = "Download Video";
            this.btnDownloadVideo.UseVisualStyleBackColor = true;
            this.btnDownloadVideo.Click += new EventHandler(this.btnDownloadVideo_Click);
            // 
            // lblVideoContentDetails
            // 
            this.lblVideoContentDetails.AutoSize = true;
            this.lblVideoContentDetails.Location = new Point(33, 11);
            this.lblVideoContentDetails.Name = "lblVideoContentDetails";
            this.lblVideoContentDetails.Size = new Size(144, 17);
            this.lblVideoContentDetails.TabIndex = 13;
            this.lblVideoContentDetails.Text = "Video Content Details";
            // 
            // pnlVideoResolutions
            // 
            this.pnlVideoResolutions.Location = new Point(13, 105);
            this.pnlVideoResolutions.Name = "pnlVideoResolutions";
            this.pnlVideoResolutions.Size = new Size(274, 385);
            this.pnlVideoResolutions.TabIndex = 12;
            // 
            // lblVideoErrorDetails
            // 
            this.lblVideoErrorDetails.AutoSize = true;
            this.lblVideoErrorDetails.Location = new Point(245, 170);
            this.lblVideoErrorDetails.Name = "lblVideoErrorDetails";
            this.lblVideoErrorDetails.Size = new Size(127, 17);
            this.lblVideoErrorDetails.TabIndex = 12;
            this.lblVideoErrorDetails.Text = "Video Error Details";
            // 
            // lblHiddenVideoM3U8Url
            // 
            this.lblHiddenVideoM3U8Url.AutoSize = true;
            this.lblHiddenVideoM3U8Url.Location = new Point(455, 170);
            this.lblHiddenVideoM3U8Url.Name = "lblHiddenVideoM3U8Url";
            this.lblHiddenVideoM3U8Url.Size = new Size(115, 17);
            this.lblHiddenVideoM3U8Url.TabIndex = 13;
            this.lblHiddenVideoM3U8Url.Text = "HIdden Video Url";
            this.lblHiddenVideoM3U8Url.Visible = false;
            // 
            // lblLoading
            // 
            this.lblLoading.AutoSize = true;
            this.lblLoading.Location = new Point(257, 127);
            this.lblLoading.Name = "lblLoading";
            this.lblLoading.Size = new Size(248, 17);
            this.lblLoading.TabIndex = 14;
            this.lblLoading.Text = "Fetching video details... Please wait....";
            this.lblLoading.Visible = false;
            // 
            // pnlSiteSelection
            // 
            this.pnlSiteSelection.Controls.Add(this.rdbYoutube);
            this.pnlSiteSelection.Controls.Add(this.rdbStarSports);
            this.pnlSiteSelection.Controls.Add(this.rdbVoot);
            this.pnlSiteSelection.Controls.Add(this.rdbHotstar);
            this.pnlSiteSelection.Controls.Add(this.lblSiteSelection);
            this.pnlSiteSelection.Location = new Point(60, 24);
            this.pnlSiteSelection.Name = "pnlSiteSelection";
            this.pnlSiteSelection.Size = new Size(932, 39);
            this.pnlSiteSelection.TabIndex = 15;
            // 
            // rdbYoutube
            // 
            this.rdbYoutube.AutoSize = true;
            this.rdbYoutube.Location = new Point(489, 8);
            this.rdbYoutube.Name = "rdbYoutube";
            this.rdbYoutube.Size = new Size(82, 21);
            this.rdbYoutube.TabIndex = 4;
            this.rdbYoutube.Text = "Youtube";
            this.rdbYoutube.UseVisualStyleBackColor = true;
            // 
            // rdbStarSports
            // 
            this.rdbStarSports.AutoSize = true;
            this.rdbStarSports.Location = new Point(339, 10);
            this.rdbStarSports.Name = "rdbStarSports";
            this.rdbStarSports.Size = new Size(100, 21);
            this.rdbStarSports.TabIndex = 3;
            this.rdbStarSports.Text = "Star Sports";
            this.rdbStarSports.UseVisualStyleBackColor = true;
            // 
            // rdbVoot
            // 
            this.rdbVoot.AutoSize = true;
            this.rdbVoot.Location = new Point(233, 10);
            this.rdbVoot.Name = "rdbVoot";
            this.rdbVoot.Size = new Size(58, 21);
            this.rdbVoot.TabIndex = 2;
            this.rdbVoot.Text = "Voot";
            this.rdbVoot.UseVisualStyleBackColor = true;
            // 
            // rdbHotstar
            // 
            this.rdbHotstar.AutoSize = true;
            this.rdbHotstar.Checked = true;
            this.rdbHotstar.Location = new Point(127, 10);
            this.rdbHotstar.Name = "rdbHotstar";
            this.rdbHotstar.Size = new Size(75, 21);
            this.rdbHotstar.TabIndex = 1;
            this.rdbHotstar.TabStop = true;
            this.rdbHotstar.Text = "Hotstar";
            this.rdbHotstar.UseVisualStyleBackColor = true;
            // 
            // lblSiteSelection
            // 
            this.lblSiteSelection.AutoSize = true;
            this.lblSiteSelection.Location = new Point(13, 10);
            this.lblSiteSelection.Name = "lblSiteSelection";
            this.lblSiteSelection.Size = new Size(79, 17);
            this.lblSiteSelection.TabIndex = 0;
            this.lblSiteSelection.Text = "Select Site:";
            // 
            // DownloadFromHotstar
            // 
            this.AutoScaleDimensions = new SizeF(8F, 16F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(1063, 746);
            this.Controls.Add(this.pnlSiteSelection);
            this.Controls.Add(this.lblLoading);
            this.Controls.Add(this.lblHiddenVideoM3U8Url);
            this.Controls.Add(this.lblVideoErrorDetails);
            this.Controls.Add(this.VideoDetailsPanel);
            this.Controls.Add(this.btnFetchVideoDetails);
            this.Controls.Add(this.btnClearAll);
            this.Controls.Add(this.lblVideoUrl);
            this.Controls.Add(this.tbVideoUrl);
            this.Name = "DownloadFromHotstar";
            this.Text = "Video Downloader";
            this.VideoDetailsPanel.ResumeLayout(false);
            this.VideoDetailsPanel.PerformLayout();
            this.pnlSiteSelection.ResumeLayout(false);
            this.pnlSiteSelection.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
