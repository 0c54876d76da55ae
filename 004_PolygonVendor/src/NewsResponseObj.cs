/*
 * One news article from the news reply, with each property bound to the JSON key of the same name.
 * The publisher is a nested Publisher object, published_utc is parsed into a DateTime, and
 * keywords and tickers arrive as string arrays.
 */
using PolygonVendor.RestApi;
using System;
using System.Runtime.Serialization;

namespace PolygonVendor
{
    [DataContract]
    internal sealed class NewsResponseObj
    {
        [DataMember(Name = "amp_url")]
        public string amp_url { get; set; }

        [DataMember(Name = "article_url")]
        public string article_url { get; set; }

        [DataMember(Name = "author")]
        public string author { get; set; }

        [DataMember(Name = "description")]
        public string description { get; set; }

        [DataMember(Name = "id")]
        public string id { get; set; }

        [DataMember(Name = "image_url")]
        public string image_url { get; set; }

        [DataMember(Name = "keywords")]
        public string[] keywords { get; set; }

        [DataMember(Name = "published_utc")]
        public DateTime published_utc { get; set; }

        [DataMember(Name = "publisher")]
        public Publisher publisher { get; set; }

        /// <summary>
        /// Several tickers can share one article, so one article may belong to more than one
        /// symbol.
        /// </summary>
        [DataMember(Name = "tickers")]
        public string[] tickers { get; set; }

        [DataMember(Name = "title")]
        public string title { get; set; }
    }
}
