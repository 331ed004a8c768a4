/*
 * Checks Common's playlist parsing, URL rewriting, cookie picking, id extraction and JSON lookup
 * directly on fixed inputs.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net;
using Newtonsoft.Json.Linq;
using VideoDownloader;
using Xunit;

/// <summary>The rules that Common holds for both screens.</summary>
public class CommonTests
{
    [Fact]
    public void ManifestParser_KeepsCommasInsideQuotedCodecs()
    {
        // The trailing empty line is filtered out before pairing; without that, i = 4 would read
        // past the end. The second CODECS holds a comma and space, which is masked and then
        // restored.
        var lines = new List<string>
        {
            "#EXTM3U",
            "#EXT-X-STREAM-INF:PROGRAM-ID=1,BANDWIDTH=800000,CODECS=\"avc1.66.30,mp4a.40.2\",RESOLUTION=640x360",
            "http://a/1.m3u8",
            "#EXT-X-STREAM-INF:PROGRAM-ID=1,BANDWIDTH=2000000,RESOLUTION=1280x720,CODECS=\"avc1.66.30, mp4a.40.2\"",
            "http://a/2.m3u8",
            ""
        };
        var videos = Common.FetchVideoResolutionDetailsFromManifest(lines);
        Assert.Equal(new[] { "1|640x360|800000|avc1.66.30,mp4a.40.2|http://a/1.m3u8", "2|1280x720|2000000|avc1.66.30, mp4a.40.2|http://a/2.m3u8" },
            videos.Select(v => v.ID + "|" + v.RESOLUTION + "|" + v.BANDWIDTH + "|" + v.CODECS + "|" + v.URL));
    }

    [Fact]
    public void GetHdResolutionOptionsInUrl_InsertsTheRatesOnceAndOnlyIntoACommaList()
    {
        // In the segment before master.m3u8 the last comma follows 400, so 3000,4500, is inserted
        // there, and the https prefix is put back.
        var withRates = Common.GetHdResolutionOptionsInUrl("https://h.net/hls/7/x_,180,400,.mp4.csmil/master.m3u8?hdnea=1");
        Assert.Equal("https://h.net/hls/7/x_,180,400,3000,4500,.mp4.csmil/master.m3u8?hdnea=1", withRates);
        // A second pass changes nothing because the segment already holds 3000,4500,.
        Assert.Equal(withRates, Common.GetHdResolutionOptionsInUrl(withRates));
        // Here the segment before master.m3u8 is 7, which has no comma, so nothing changes.
        Assert.Equal("http://h.net/hls/7/master.m3u8", Common.GetHdResolutionOptionsInUrl("http://h.net/hls/7/master.m3u8"));
    }

    [Fact]
    public void GetRequiredCookies_ReadsBothCookiesOfACommaJoinedHeader()
    {
        // Split at ';' and ',', each cookie yields name=value, path and domain parts; only the
        // leading hdntl= is removed, so its value keeps its own '=' signs, and other is never
        // asked for.
        var header = "hdntl=exp=9~hmac=ab; path=/; domain=h.net,_alid_=xyz; path=/; domain=h.net,other=1; path=/; domain=h.net";
        var cookies = Common.GetRequiredCookies(header, new List<string> { "hdntl", "_alid_" }).GetCookies(new System.Uri("http://h.net/"));
        Assert.Equal(new[] { "hdntl=exp=9~hmac=ab", "_alid_=xyz" }, cookies.Cast<Cookie>().Select(c => c.Name + "=" + c.Value).OrderByDescending(s => s));
    }

    [Fact]
    public void GetHotStarVootVideoIdFromUrl_TakesTheLastPathSegment()
    {
        // The trailing slash is trimmed and the query is not part of the path, so the id is the
        // last segment.
        Assert.Equal("1000087444", Common.GetHotStarVootVideoIdFromUrl("http://www.hotstar.com/tv/show/s-1/episode-3/1000087444/?utm=x"));
    }

    [Fact]
    public void GetKeyValueFromObject_FindsNestedKeysOwnFirstAndGivesArraysAsJson()
    {
        var reply = JObject.Parse("{\"assets\":{\"MediaName\":\"Ad\",\"id\":\"inner\",\"flavorAssets\":[{\"width\":640}]},\"id\":\"outer\"}");
        Assert.Equal("Ad", Common.GetKeyValueFromObject(reply, "MediaName"));
        // id is both top-level and nested under assets; the object's own property wins.
        Assert.Equal("outer", Common.GetKeyValueFromObject(reply, "id"));
        // The array comes back as JSON text that parses again, and the number 640 comes back as
        // the text 640.
        Assert.Equal("640", Common.GetKeyValueFromObject((JObject)JArray.Parse(Common.GetKeyValueFromObject(reply, "flavorAssets"))[0], "width"));
        Assert.Equal("", Common.GetKeyValueFromObject(reply, "EntryId"));
    }
}
