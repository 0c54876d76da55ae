/*
 * Groups a profile's intersection lines into three lists, POC, VAH and VAL, which the constructor
 * creates empty. Lines walks them lazily in that fixed order. Dispose disposes every entry, then
 * empties each list and drops it.
 */
using System;
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils
{
    public class ProfileIntersectionInfo: IDisposable
    {
        public List<IntersectionInfo> POC { get; private set; }
        public List<IntersectionInfo> VAH { get; private set; }
        public List<IntersectionInfo> VAL { get; private set; }

        public ProfileIntersectionInfo()
        {
            POC = new List<IntersectionInfo>();
            VAH = new List<IntersectionInfo>();
            VAL = new List<IntersectionInfo>();
        }

        /// <summary>
        /// Changing any list while this sequence is being enumerated makes the List enumerator
        /// throw.
        /// </summary>
        public IEnumerable<IntersectionInfo> Lines
        {
            get
            {
                foreach (var info in POC)
                    yield return info;

                foreach (var info in VAH)
                    yield return info;

                foreach (var info in VAL)
                    yield return info;
            }
        }

        /// <summary>
        /// After this all three lists are null, so reading Lines or calling Dispose again would
        /// throw.
        /// </summary>
        public void Dispose()
        {
            foreach (var v in POC)
                v.Dispose();
            POC.Clear();
            POC = null;

            foreach (var v in VAH)
                v.Dispose();
            VAH.Clear();
            VAH = null;

            foreach (var v in VAL)
                v.Dispose();
            VAL.Clear();
            VAL = null;
        }
    }
}
