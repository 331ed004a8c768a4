/*
 * Drives the two download forms end to end through their private controls: each test shows a form,
 * sets boxes and radio buttons, clicks buttons, then reads labels, panels and written files.
 * Controls are reached by reflection on field names, so a renamed control fails at lookup. The
 * Hotstar tests go through Fetch, which repeats a user's choice of site, link and fetch. Tests run
 * one at a time because they write into the working folder and the Downloads folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using VideoDownloader;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>One test a job (shared/JOBS.md: H1 to H4, O1, O2), run against the stand-in.</summary>
public class JobTests
{
    const string HotstarPage = "http://www.hotstar.com/tv/river-town/s-1/the-bridge/1000087444";
    /// <summary>
    /// The master playlist the Hotstar page leads to in H3; the online tests download from it
    /// directly.
    /// </summary>
    const string Master = "http://hotstar.akamaized.net/hls/dizi/1000087444_,180,400,800,1300,2000,.mp4.csmil/master.m3u8";

    /// <summary>
    /// Reads a private instance field of the form's own type; with an unknown name GetField returns
    /// null and GetValue then throws.
    /// </summary>
    static T Field<T>(Form form, string name)
    {
        return (T)form.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
    }

    /// <summary>
    /// A given form is reused so later fetches replace earlier results. Show comes first because
    /// PerformClick does nothing on a button that can't be selected.
    /// </summary>
    static DownloadFromHotstar Fetch(string site, string url, DownloadFromHotstar form = null)
    {
        form = form ?? new DownloadFromHotstar();
        form.Show();
        Field<RadioButton>(form, site).Checked = true;
        Field<TextBox>(form, "tbVideoUrl").Text = url;
        Field<Button>(form, "btnFetchVideoDetails").PerformClick();
        return form;
    }

    static string Text(Form form, string label)
    {
        return Field<Label>(form, label).Text;
    }

    static string[] Variants(Form form)
    {
        // Lists the panel's radio buttons in control order, marking the checked one with "* " so
        // both order and default choice are checked.
        return Field<Panel>(form, "pnlVideoResolutions").Controls.OfType<RadioButton>().Select(r => (r.Checked ? "* " : "") + r.Text).ToArray();
    }

    [Fact]
    public void H1_HotstarListsVariantsHighestFirstWith720Recommended()
    {
        using (var form = new DownloadFromHotstar())
        {
            // The Paint handler records whether the loading label was drawn at any point during
            // the fetch, since by the end it is hidden again.
            var loadingShown = false;
            Field<Label>(form, "lblLoading").Paint += (sender, e) => loadingShown = true;
            Fetch("rdbHotstar", HotstarPage, form);
            Assert.True(loadingShown);
            Assert.Equal("River Town - Episode 12", Text(form, "lblVideoContentDetails"));
            // Higher variants come first, yet only 720p is checked and tagged Recommended.
            Assert.Equal(new[] { "1080p(1920x1080)", "900p(1600x900)", "* 720p(1280x720) - Recommended", "480p(854x480)", "360p(640x360)", "234p(416x234)", "180p(320x180)" },
                Variants(form));
            Assert.False(Field<Label>(form, "lblLoading").Visible);
            // On the same form, a link on another host gives one error and an unknown content id
            // another.
            Fetch("rdbHotstar", "http://www.example.com/tv/1000087444", form);
            Assert.Equal("Invalid Hotstar Url", Text(form, "lblVideoErrorDetails"));
            Fetch("rdbHotstar", "http://www.hotstar.com/tv/river-town/s-1/lost/1000000001", form);
            Assert.Equal("No matching plugin found.", Text(form, "lblVideoErrorDetails"));
        }
    }

    [Fact]
    public void H2_VootListsTheFlavoursFirstChosen()
    {
        using (var form = Fetch("rdbVoot", "http://www.voot.com/shows/mountain-song/1/450012"))
        {
            Assert.Equal("Mountain Song", Text(form, "lblVideoContentDetails"));
            var variants = Variants(form);
            // Only the text before the first " - " is compared here; the detail fields are matched
            // by pattern below.
            Assert.Equal(new[] { "* 720p(1280x720)", "360p(640x360)", "234p(416x234)" }, variants.Select(v => v.Split(new[] { " - " }, 0)[0]));
            Assert.All(variants, v => Assert.Matches(@" - Bitrate=\d+ - FrameRate=25 - h264 ", v));
            Fetch("rdbVoot", "http://www.voot.com/shows/mountain-song/1/450099", form);
            Assert.Equal("Something went wrong in fetching video details.", Text(form, "lblVideoErrorDetails"));
        }
    }

    [Fact]
    public void H3_DownloadWritesTheLivestreamerCommandOfTheChosenVariant()
    {
        using (var form = Fetch("rdbHotstar", HotstarPage))
        {
            // File.Delete doesn't throw when the file is absent, and deleting first keeps an
            // earlier run's file from passing the test.
            File.Delete("RiverTown-Episode12-480p.bat");
            Field<Panel>(form, "pnlVideoResolutions").Controls.OfType<RadioButton>().Single(r => r.Text.StartsWith("480p")).Checked = true;
            Field<Button>(form, "btnDownloadVideo").PerformClick();
            var command = File.ReadAllText("RiverTown-Episode12-480p.bat");
            // The master link gains 3000,4500, after its last rate, so ,2000,.mp4 becomes
            // ,2000,3000,4500,.mp4, and it must carry an hdnea query.
            Assert.StartsWith("livestreamer \"hlsvariant://" + Master.Replace(",2000,", ",2000,3000,4500,") + "?hdnea=", command);
            // The output name is the title without spaces plus the chosen quality.
            Assert.EndsWith("\" 480p -o \"RiverTown-Episode12-480p.mp4\"", command);
        }
    }

    [Fact]
    public void H4_ClearGoesBackToTheStartWithHotstarSelected()
    {
        using (var form = Fetch("rdbVoot", "http://www.voot.com/shows/mountain-song/1/450012"))
        {
            // Clearing after a Voot fetch makes the reset of the site choice to Hotstar
            // observable.
            Field<Button>(form, "btnClearAll").PerformClick();
            Assert.False(Field<Panel>(form, "VideoDetailsPanel").Visible);
            Assert.Equal("", Field<TextBox>(form, "tbVideoUrl").Text);
            Assert.Equal("", Text(form, "lblVideoContentDetails"));
            Assert.True(Field<RadioButton>(form, "rdbHotstar").Checked);
        }
    }

    [Fact]
    public void O1_SavesEverySegmentOfTheLastVariant_AnEmptyNameDoesNothing()
    {
        using (var form = new DownloadOnline())
        {
            form.Show();
            var folder = Common.BaseApplicationDownloadPath + "o1";
            // Removing the folder first makes the existence checks below depend only on this run.
            if (Directory.Exists(folder)) Directory.Delete(folder, true);
            Field<TextBox>(form, "tbManifestUrl").Text = Master;
            // With the file name still empty, pressing the button must create no folder.
            Field<Button>(form, "btnCreateLiveStreamerUrl").PerformClick();
            Assert.False(Directory.Exists(folder));

            Field<TextBox>(form, "tbFileName").Text = "o1";
            Field<Button>(form, "btnCreateLiveStreamerUrl").PerformClick();
            Assert.Equal(new[] { "seg0.ts", "seg1.ts" }, Directory.GetFiles(folder).Select(Path.GetFileName).OrderBy(f => f));
            // ffprobe reads the first segment's video height, which must be 1080.
            Assert.Equal("1080", Probe(Path.Combine(folder, "seg0.ts")));
            // The name box stays locked after a download, which is why Clear is pressed before the
            // next one.
            Assert.False(Field<TextBox>(form, "tbFileName").Enabled);

            // A segment that can't be fetched is reported, not shown as done.
            using (var site = new HttpListener())
            {
                // Port 0 makes the system pick a free port; stopping at once lets HttpListener
                // take it.
                var free = new TcpListener(IPAddress.Loopback, 0);
                free.Start();
                var prefix = "http://127.0.0.1:" + ((IPEndPoint)free.LocalEndpoint).Port + "/";
                free.Stop();
                // The playlist names one variant with two segments, and b.ts has no page, so its
                // fetch gets a 404.
                var pages = new Dictionary<string, string>
                {
                    ["/master.m3u8"] = "#EXTM3U\n#EXT-X-STREAM-INF:BANDWIDTH=1,RESOLUTION=2x2\n" + prefix + "v.m3u8\n",
                    ["/v.m3u8"] = "#EXTM3U\n#EXTINF:1,\n" + prefix + "a.ts\n#EXTINF:1,\n" + prefix + "b.ts\n#EXT-X-ENDLIST\n",
                    ["/a.ts"] = "a"
                };
                site.Prefixes.Add(prefix);
                site.Start();
                // Answers each request in a loop, with 404 and an empty body for any path not in
                // the table.
                Task.Run(() =>
                {
                    while (true)
                    {
                        var context = site.GetContext();
                        var found = pages.TryGetValue(context.Request.Url.AbsolutePath, out var page);
                        context.Response.StatusCode = found ? 200 : 404;
                        var bytes = Encoding.UTF8.GetBytes(found ? page : "");
                        context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                        context.Response.Close();
                    }
                });
                Field<Button>(form, "btnClearAll").PerformClick();
                Field<TextBox>(form, "tbManifestUrl").Text = prefix + "master.m3u8";
                Field<TextBox>(form, "tbFileName").Text = "o1-part";
                Field<Button>(form, "btnCreateLiveStreamerUrl").PerformClick();
                // Only a.ts is saved, and the label names the failed segment by its 1-based
                // position, 2 for b.ts.
                Assert.Equal(new[] { "a.ts" }, Directory.GetFiles(Common.BaseApplicationDownloadPath + "o1-part").Select(Path.GetFileName));
                Assert.Equal("downloading failed for part(s) 2...", Text(form, "lblDownloadFileProgress"));
            }
        }
    }

    [Fact]
    public void O2_ClearGoesBackToTheStart()
    {
        using (var form = new DownloadOnline())
        {
            form.Show();
            Field<TextBox>(form, "tbManifestUrl").Text = Master;
            Field<TextBox>(form, "tbFileName").Text = "o2";
            Field<Button>(form, "btnCreateLiveStreamerUrl").PerformClick();
            Field<Button>(form, "btnClearAll").PerformClick();
            Assert.Equal("", Field<TextBox>(form, "tbManifestUrl").Text + Field<TextBox>(form, "tbFileName").Text + Text(form, "lblDownloadFilePart"));
            Assert.True(Field<TextBox>(form, "tbFileName").Enabled);
            Assert.False(Field<Panel>(form, "pnlDownloadProgress").Visible);
        }
    }

    /// <summary>
    /// Runs ffprobe, which must be found on the PATH, printing only the video stream's height; the
    /// first output line is returned.
    /// </summary>
    static string Probe(string file)
    {
        var info = new ProcessStartInfo("ffprobe", "-v error -select_streams v -show_entries stream=height -of csv=p=0 \"" + file + "\"")
        { UseShellExecute = false, RedirectStandardOutput = true };
        using (var ffprobe = Process.Start(info))
        {
            return ffprobe.StandardOutput.ReadToEnd().Split('\n')[0];
        }
    }
}
