/*
 * Holds one stream variant's attributes, and derives its width and height from RESOLUTION.
 */
using System.Linq;

namespace VideoDownloader
{
    public class VideoDetails
    {
        public int ID { get; set; }
        public string BANDWIDTH { get; set; }
        public string RESOLUTION { get; set; }
        public string CODECS { get; set; }
        public string URL { get; set; }

        /// <summary>
        /// For "1280x720", WIDTH is "1280" and HEIGHT "720"; null, empty, or "720" gives empty
        /// strings.
        /// </summary>
        public string WIDTH => string.IsNullOrEmpty(RESOLUTION) || RESOLUTION.Split('x').Count() <= 1 ? string.Empty : RESOLUTION.Split('x')[0];
        public string HEIGHT => string.IsNullOrEmpty(RESOLUTION) || RESOLUTION.Split('x').Count() <= 1 ? string.Empty : RESOLUTION.Split('x')[1];
    }
}
