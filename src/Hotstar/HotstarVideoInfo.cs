/*
 * Plain data classes that mirror the keys of a streaming service's replies, with lowercase and
 * snake-case property names kept as they appear in the reply. HotstarVideoM3U8UrlJson is the outer
 * envelope: status text sits beside resultObj, which holds either the stream address or a list of
 * content records. Each content record nests scene keywords, category entries and child entries.
 * The classes hold no logic, so any checking of codes, flags or dates happens elsewhere.
 */
using System.Collections.Generic;

namespace VideoDownloader
{
    /// <summary>
    /// resultCode, message and errorDescription are kept as raw strings; nothing here decides
    /// whether a reply succeeded.
    /// </summary>
    public class HotstarVideoM3U8UrlJson
    {
        public string errorDescription { get; set; }
        public string message { get; set; }
        public string resultCode { get; set; }
        public HotstarVideoM3U8UrlObjectJson resultObj { get; set; }
        public string systemTime { get; set; }
        public string totalResult { get; set; }
    }

    /// <summary>
    /// The payload shared by both replies: the playback address reply fills src, the details reply
    /// fills contentInfo.
    /// </summary>
    public class HotstarVideoM3U8UrlObjectJson
    {
        public string src { get; set; }
        public List<HotstarVideoContentInfo> contentInfo { get; set; }
    }

    /// <summary>
    /// Nearly every field is kept as a string, even numeric or flag-like ones such as duration,
    /// year, encrypted and isNew. episodeNumber is the only integer, so its reply value has to
    /// parse as a whole number.
    /// </summary>
    public class HotstarVideoContentInfo
    {
        public string actors { get; set; }
        public HotstarVideoAdditionalData additionalData { get; set; }
        public string advTags { get; set; }
        public string anchors { get; set; }
        public string availableAlso { get; set; }
        public string broadcastChannelName { get; set; }
        public string broadcastDate { get; set; }
        public string categoryId { get; set; }
        public List<HotstarVideoCategoryList> categoryList { get; set; }
        /// <summary>
        /// HotstarVideoChildList declares no properties, so each entry in this list carries no
        /// data.
        /// </summary>
        public List<HotstarVideoChildList> childList { get; set; }
        public string contentSubTitle { get; set; }
        public string contentTitle { get; set; }
        public string country { get; set; }
        public string description { get; set; }
        public string directors { get; set; }
        public string duration { get; set; }
        public string encrypted { get; set; }
        public int episodeNumber { get; set; }
        public string episodeTitle { get; set; }
        public string expirationDate { get; set; }
        public string externalContentId { get; set; }
        public string filter { get; set; }
        public string genre { get; set; }
        public string isLastDays { get; set; }
        public string isNew { get; set; }
        public string isParent { get; set; }
        public string isUpcomingContents { get; set; }
        public string language { get; set; }
        public string latest { get; set; }
        public string objectSubtype { get; set; }
        public string objectType { get; set; }
        public string onAir { get; set; }
        public string originalAirDate { get; set; }
        public string pcExtendedRatings { get; set; }
        public string pcLevelVod { get; set; }
        public string popularEpisode { get; set; }
        public string searchKeywords { get; set; }
        public string season { get; set; }
        public string series { get; set; }
        public string startDate { get; set; }
        public string titleBrief { get; set; }
        public string year { get; set; }
    }

    public class HotstarVideoAdditionalData
    {
        public List<string> sceneKeywords { get; set; }
    }

    /// <summary>
    /// isPrimary is a string rather than a bool, matching the other flag fields.
    /// </summary>
    public class HotstarVideoCategoryList
    {
        public string categoryId { get; set; }
        public string categoryName { get; set; }
        public string isPrimary { get; set; }
    }

    public class HotstarVideoChildList
    {
    }

    /// <summary>
    /// Groups a title's audio and subtitle language lists with its download limits, which are all
    /// held as strings.
    /// </summary>
    public class HotstarVideoVariant
    {
        public List<HotstarVideoAudioLanguage> audioLangList { get; set; }
        public string contentType { get; set; }
        public string cp_id { get; set; }
        public string dwnMaxDays { get; set; }
        public string dwnNumber { get; set; }
        public string dwnNumberHours { get; set; }
        /// <summary>
        /// hasTrailer is the one flag here typed as bool; the other flags in these classes are
        /// strings.
        /// </summary>
        public bool hasTrailer { get; set; }
        public List<HotstarVideoSubtitlesLanguage> subtitlesLangList { get; set; }
        public string urlPictures { get; set; }
        public string videoType { get; set; }
    }

    public class HotstarVideoSubtitlesLanguage
    {
    }

    /// <summary>
    /// isPreferred is kept as text, so callers compare its string value rather than testing a bool.
    /// </summary>
    public class HotstarVideoAudioLanguage
    {
        public string audioId { get; set; }
        public string audioLangName { get; set; }
        public string isPreferred { get; set; }
    }
}
