/*
 * Describes one price bar read from JSON, with single-letter keys mapped to time, open, high, low,
 * close and volume.
 */
using System;
using System.Reflection;
using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Models
{
    [Obfuscation(Exclude = true)]
    class ProjectXBar
    {
        /// <summary>
        /// Newtonsoft's date handling parses this into a DateTime, and its Kind depends on the JSON
        /// text and the serializer settings.
        /// </summary>
        [JsonProperty("t")]
        public DateTime Time
        {
            get;
            set;
        }

        /// <summary>
        /// Prices are float, so they keep about seven significant digits, fewer than the double
        /// prices in the order and position models.
        /// </summary>
        [JsonProperty("o")]
        public float Open
        {
            get;
            set;
        }

        [JsonProperty("h")]
        public float High
        {
            get;
            set;
        }

        [JsonProperty("l")]
        public float Low
        {
            get;
            set;
        }

        [JsonProperty("c")]
        public float Close
        {
            get;
            set;
        }

        [JsonProperty("v")]
        public int Volume
        {
            get;
            set;
        }
    }
}
