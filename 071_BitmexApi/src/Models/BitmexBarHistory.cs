/*
 * Holds UDF bar history as six parallel arrays, one per field, read from single-letter keys. The
 * indexer and Length both check IsValid first and, when it fails, throw InvalidOperationException
 * through ThrowInvalidState. Callers should therefore test IsValid before reading bars.
 */
using Bitmex.Api.Extensions;
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexBarHistory
    {
        [JsonProperty("s")]
        public BitmexBarHistoryStatus Status { get; private set; }

        [JsonProperty("errmsg")]
        public string ErrorMessage { get; private set; }

        [JsonProperty("t")]
        public int[] TimeArray { get; private set; }

        /// <summary>
        /// Entries are nullable, so a bar may lack a close, open, high, low or volume value.
        /// </summary>
        [JsonProperty("c")]
        public double?[] CloseArray { get; private set; }

        [JsonProperty("o")]
        public double?[] OpenArray { get; private set; }

        [JsonProperty("h")]
        public double?[] HighArray { get; private set; }

        [JsonProperty("l")]
        public double?[] LowArray { get; private set; }

        [JsonProperty("v")]
        public double?[] VolumeArray { get; private set; }

        /// <summary>
        /// Returns one bar by reading the same position from all six arrays. An index past the
        /// arrays throws IndexOutOfRangeException.
        /// </summary>
        public (int time, double? close, double? open, double? high, double? low, double? volume) this[int index]
        {
            get
            {
                if (!this.IsValid)
                {
                    this.ThrowInvalidState();
                    // The compiler cannot see that ThrowInvalidState always throws, so this
                    // unreachable return keeps the getter compiling.
                    return default;
                }
                return (this.TimeArray[index],
                        this.CloseArray[index],
                        this.OpenArray[index],
                        this.HighArray[index],
                        this.LowArray[index],
                        this.VolumeArray[index]);
            }
        }

        public int Length
        {
            get
            {
                if (!this.IsValid)
                {
                    this.ThrowInvalidState();
                    return default;
                }
                return this.TimeArray.Length;
            }
        }

        /// <summary>
        /// Requires all six arrays to be present, then compares the sum of their lengths with six
        /// times the time array's length. For ten bars with ten entries in each array, the sum is
        /// 60 and the check is 60 equals 60.
        /// </summary>
        public bool IsValid => this.TimeArray != null &&
                               this.CloseArray != null &&
                               this.OpenArray != null &&
                               this.HighArray != null &&
                               this.LowArray != null &&
                               this.VolumeArray != null &&
                               (this.TimeArray.Length +
                                this.CloseArray.Length +
                                this.OpenArray.Length +
                                this.HighArray.Length +
                                this.LowArray.Length +
                                this.VolumeArray.Length) == this.TimeArray.Length * 6;

        private void ThrowInvalidState()
        {
            throw new InvalidOperationException("Bar history has invalid state");
        }
    }
}
