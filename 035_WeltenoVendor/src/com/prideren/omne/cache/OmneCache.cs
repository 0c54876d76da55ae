using System;
using System.Collections;
using com.prideren.omne.om;
using System.Text;
using bformat = com.prideren.omne.om.OMMisc;

namespace com.prideren.omne.cache
{
    #region Pages Definition

    /// <summary>
    /// Cache changed.
    /// </summary>
    /// <remarks>
    /// This page clears the changed list, but keeps the
    /// complete contents in the cache object.
    /// </remarks>
    class clear_cache_changed : OMPage
    {
        public clear_cache_changed()
        {
            PRO_sCategory = "OmneCache";
        }

        public override void OMrunPage(OMNEVerse oVerse,
                                       string sDeviceName,
                                       OMNM oReadNM,
                                       OMMessage oWriteMsg,
                                       string sLang)
        {
            string sName = getParam(oReadNM, 23002);
            object oRetObj = oVerse.OMfetchObject(sName + ":OmneCache");
            if (oRetObj == null)
            {
                throw OMErrors.OMcreate(7,
                                        this, "clear_cache_changed");
            }
            OmneCache oCache = null;
            try
            {
                oCache = (OmneCache) oRetObj;
            }
            catch(InvalidCastException)
            {
                throw OMErrors.OMcreate(6,
                                        this, "clear_cache_changed");
            }
            oCache.clearChanged();
        }
    }

    /// <summary>
    /// Display cache contents that have changed.
    /// </summary>
    /// <remarks>
    /// These are all the cache contents that have changed
    /// since the last time the cache was cleared.
    /// </remarks>
    class display_cache_changed : OMPage
    {
        public display_cache_changed()
        {
            PRO_sCategory = "OmneCache";
        }

        public override void OMrunPage(OMNEVerse oVerse,
                                       string sDeviceName,
                                       OMNM oReadNM,
                                       OMMessage oWriteMsg,
                                       string sLang)
        {
            string sName = getParam(oReadNM, 23002);
            object oRetObj = oVerse.OMfetchObject(sName + ":OmneCache");
            OMNM oDstNM = new OMNM();
            StringBuilder oBuf = new StringBuilder();
            if (oRetObj == null)
            {
                throw OMErrors.OMcreate(7,
                                        this, "display_cache_info");
            }
            OmneCache oCache = null;
            try
            {
                oCache = (OmneCache) oRetObj;
            }
            catch(InvalidCastException)
            {
                throw OMErrors.OMcreate(6,
                                        this, "display_cache_info");
            }
            IList oRetChanged = oCache.getChanged();
            for (int i = 0; i < oRetChanged.Count; i++)
            {
                ((OMNM) oRetChanged[i]).OMdump(oBuf);
            }
            oDstNM.OMaddData(20008, oBuf.ToString());
            oWriteMsg.OMappendMsg(oDstNM.OMwriteMsg());
        }
    }

    /// <summary>
    /// Cache information.
    /// </summary>
    /// <remarks>
    /// This displays, in detail, all of the cache contents.
    /// </remarks>
    class display_cache_info : OMPage
    {
        public display_cache_info()
        {
            PRO_sCategory = "OmneCache";
        }

        public override void OMrunPage(OMNEVerse oVerse,
                                       string sDeviceName,
                                       OMNM oReadNM,
                                       OMMessage oWriteMsg,
                                       string sLang)
        {
            string sName = getParam(oReadNM, 23002);
            object oRetObj = oVerse.OMfetchObject(sName + ":OmneCache");
            OMNM oDstNM = new OMNM();
            StringBuilder oBuf = new StringBuilder();
            if (oRetObj == null)
            {
                throw OMErrors.OMcreate(7,
                                        this, "display_cache_info");
            }
            OmneCache oCache = null;
            try
            {
                oCache = (OmneCache) oRetObj;
            }
            catch(InvalidCastException)
            {
                throw OMErrors.OMcreate(6,
                                        this, "display_cache_info");
            }
            oCache.dump(oBuf);
            oDstNM.OMaddData(20008, oBuf.ToString());
            oWriteMsg.OMappendMsg(oDstNM.OMwriteMsg());
        }
    }

    #endregion /* Pages */

    /// <summary>
    /// Holds cache of data.
    /// </summary>
    /// <remarks>
    /// This object contains a mapping from one or more keys to
    /// OMNMs. It is used to update future OMNMs with past data.
    /// For example, if you only receive the bid price on a particular
    /// security, but you don't receive its security description (i.e.
    /// the complete descriptive name of the security), you can retrieve
    /// it by caching all incoming OMNMs of security description packets
    /// with OmneCaches, and then fetching the cached OMNM which contains
    /// the security description. You can also use this object to detect
    /// differences between the current OMNM and the in-memory, stored
    /// copy of the last OMNM. This object maintains a list of keys that
    /// identify the modified OMNMs.
    /// </remarks>
    class OmneCache : OMPrimal
    {
        #region Member Data

        private const int MAP_SIZE = 1001;
        /* Hash table of OMNM data. */
        private System.Collections.IDictionary PRI_oEntries;
        /* Keys we are using. */
        private int[] PRI_aiKeys;
        /* Key strings we are using. */
        private string[] PRI_asKeys;
        /* List of modified CacheEntry objects. */
        private System.Collections.IList PRI_oChanged;
        /* List of modified CacheEntry[0].oData's */
        private System.Collections.IList PRI_oRetChanged;
        /* Total number of changes. */
        private long PRI_lPermUpdates;
        /* Number of changes since last 'reset'. */
        private long PRI_lCurUpdates;
        private string PRI_sName;
        /* Size of cache. */
        private int PRI_iSize;
        private OMNEVerse PRI_oVerse;
        /* Last update time. */
        private DateTime PRI_oLastUpdate;
        /* Updated yet? */
        private bool PRI_bUpdated;
        #endregion /* Member Data */

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <remarks>
        /// Uses default map size.
        /// </remarks>
        /// <param name="aiKeys">
        /// The keys that uniquely identify an entry in the  cache.
        /// NOTE: The are all constrained to be integral.
        /// </param>
        public OmneCache(int[] aiKeys) : this(MAP_SIZE, aiKeys)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="iSize">
        /// The key(s) size (most have at least one key).
        /// </param>
        /// <param name="aiKeys">
        /// The keys that uniquely identify an entry in the  cache.
        /// NOTE: The are all constrained to be integral.
        /// </param>
        public OmneCache(int iSize, int[] aiKeys)
        {
            /* Some error checks. */
            if (iSize <= 0)
            {
                throw OMErrors.OMcreate(6,
                                        this, "OmneCache");
            }
            if (aiKeys == null)
            {
                throw OMErrors.OMcreate(11,
                                        this, "OmneCache");
            }
            for (int i = 0; i < aiKeys.Length; i++)
            {
                if (aiKeys[i] < 0 || aiKeys[i] > 65535)
                {
                    throw OMErrors.OMcreate(6,
                                            this, "OmneCache");
                }
            }

            /* Copy the translation keys. */
            PRI_aiKeys = new int[aiKeys.Length];
            PRI_asKeys = new string[aiKeys.Length];
            for (int i = 0; i < aiKeys.Length; i++)
            {
                PRI_aiKeys[i] = aiKeys[i];
            }

            /* Initialize class data. */
            PRI_iSize = iSize;
            PRI_oEntries = new System.Collections.Hashtable(PRI_iSize);
            PRI_oChanged = new ArrayList();
            PRI_oRetChanged = new ArrayList();
        }

        /// <summary>
        /// Register a cache.
        /// </summary>
        /// <remarks>
        /// For all cache's that should be viewable by the HTTP server
        /// this method should be invoked. It will create a namable instance
        /// of this cache that will be stored in the OmneVerse object.
        /// It will also generate generic HTML pages for viewing the contents
        /// of the cache.
        /// </remarks>
        /// <param name="oVerse">
        /// The OmneVerse object.
        /// </param>
        /// <param name="sName">
        /// The unique name of the cache per session, so that it can
        /// be retrieved from the OmneVerse object.
        /// </param>
        public void register(OMNEVerse oVerse, string sName)
        {
            OMPageEnc oPageEnc = oVerse.OMgetPageEnc("pages_encyclopaedia");
            addPage(oPageEnc, "display_cache_info");
            addPage(oPageEnc, "display_cache_changed");
            addPage(oPageEnc, "clear_cache_changed");
            oPageEnc.OMaddPackage("com.prideren.omne.cache");
            oVerse.OMstoreObject(sName + ":OmneCache", this);
            PRI_oVerse = oVerse;
            PRI_sName = sName;
        }

        /// <summary>
        /// Update the cache from an OMNM.
        /// </summary>
        /// <remarks>
        /// Only specified keys from the OMNM are used to add it to the cache.
        /// Changes to existing OMNM entries are merged with the current entry.
        /// </remarks>
        /// <param name="oNm">
        /// OMNM fetched from OMAPI connection.
        /// </param>
        /// <returns>
        /// true if updated, false otherwise.
        /// </returns>
        public bool update(OMNM oNm)
        {
            string sKey;
            // Entries missing any configured key field cannot be placed in the cache, so they are
            // rejected and no counters move.
            if ((sKey = getKey(oNm)) == null)
            {
                return false;
            }
            CacheEntry oEntry = (CacheEntry) PRI_oEntries[sKey];
            if (oEntry == null)
            {
                // PRI_asKeys holds the key values just parsed by getKey, so this must run after
                // getKey and before any other key lookup overwrites that shared array.
                oEntry = new CacheEntry(PRI_asKeys);
                PRI_oEntries[sKey] = oEntry;
            }
            // An entry is added to the changed list only on its first change since the last clear,
            // so the list never holds the same entry twice.
            if (oEntry.update(oNm))
            {
                /* Changed, so add to modified list. */
                PRI_oChanged.Add(oEntry);
            }
            // Counters and the timestamp advance for every accepted message, even when no field
            // value differed.
            PRI_oLastUpdate = System.DateTime.Now;
            PRI_bUpdated = true;
            PRI_lPermUpdates += 1;
            PRI_lCurUpdates += 1;
            return true;
        }

        /// <summary>
        /// Determine number of cached objects that have changed.
        /// </summary>
        /// <returns>
        /// Number of changed entries.
        /// </returns>
        public int changedCount()
        {
            return PRI_oChanged.Count;
        }

        /// <summary>
        /// Retrieve changed cache entries, but do not clear.
        /// </summary>
        /// <remarks>
        /// The user must invoke clearChanged() to clear the cache
        /// of entries. You can use the OMNM returned externally,
        /// but please make a copy of it if you need it past all of these
        /// function calls.
        /// </remarks>
        /// <returns>
        /// List of modified OMNMs in the cache (OMNMs).
        /// NOTE: If no entries are modified, an empty list is returned.
        /// </returns>
        public IList getChanged()
        {
            // The same list instance is reused and refilled on each call, so a list returned
            // earlier changes under the caller after the next call.
            PRI_oRetChanged.Clear();
            for (int i = 0,
                     iMax = PRI_oChanged.Count;
                 i < iMax;
                 i++)
            {
                CacheEntry oEntry = (CacheEntry) PRI_oChanged[i];
                // These are the delta OMNMs; clearChanged replaces them with fresh objects, so
                // references taken here stop tracking the entry after a clear.
                PRI_oRetChanged.Add(oEntry.oCurData);
            }
            return PRI_oRetChanged;
        }

        /// <summary>
        /// Retrieve cached OMNM based on key values.
        /// </summary>
        /// <remarks>
        /// You can use the OMNM returned externally,
        /// but please make a copy of it if you need it past all of these
        /// function calls.
        /// </remarks>
        /// <returns>
        /// Cached OMNMs matching the keys that have changed.
        /// NOTE: null is returned if key not found.
        /// </returns>
        public OMNM getChanged(string[] asKeys)
        {
            string sKey;
            // A key array whose length differs from the configured key count yields null here, so
            // the lookup returns null.
            if ((sKey = getKey(asKeys)) == null)
            {
                return null;
            }
            CacheEntry oEntry;
            if ((oEntry = (CacheEntry) PRI_oEntries[sKey]) == null)
            {
                return null;
            }
            // Returns the delta for any cached entry, even one not in the changed list, where it
            // holds only the key fields.
            return oEntry.oCurData;
        }

        /// <summary>
        /// Clears contents of the changed list.
        /// </summary>
        public void clearChanged()
        {
            for (int i = 0,
                     iMax = PRI_oChanged.Count;
                 i < iMax;
                 i++)
            {
                CacheEntry oEntry = (CacheEntry) PRI_oChanged[i];
                // Each delta is reset to just the key fields, so a later getChanged still shows
                // which entry the changes belong to.
                oEntry.lCurUpdates = 0;
                oEntry.bChanged = false;
                oEntry.oCurData = new OMNM();
                for (int j = 0; j < PRI_aiKeys.Length; j++)
                {
                    oEntry.oCurData.OMaddData(PRI_aiKeys[j], oEntry.asKeys[j]);
                }
            }
            // The list is cleared after the loop, since the loop reads it by index.
            PRI_oChanged.Clear();
            PRI_lCurUpdates = 0;
        }

        /// <summary>
        /// Clears contents of the changed list.
        /// </summary>
        public bool clearChanged(string[] asKeys)
        {
            string sKey;
            if ((sKey = getKey(asKeys)) == null)
            {
                return false;
            }

            CacheEntry oEntry;
            if ((oEntry = (CacheEntry) PRI_oEntries[sKey]) == null)
            {
                return false;
            }
            // The entry is taken out of PRI_oChanged, so changedCount and getChanged no longer
            // include it until it changes again.
            PRI_oChanged.Remove(oEntry);
            oEntry.lCurUpdates = 0;
            oEntry.bChanged = false;
            oEntry.oCurData = new OMNM();
            for (int i = 0; i < PRI_aiKeys.Length; i++)
            {
                oEntry.oCurData.OMaddData(PRI_aiKeys[i], oEntry.asKeys[i]);
            }
            return true;
        }

        /// <summary>
        /// Dump.
        /// </summary>
        /// <remarks>
        /// Returns a string of important object state information.
        /// </remarks>
        /// <returns>
        /// String value.
        /// </returns>
        public override string ToString()
        {
            StringBuilder oBuf = new StringBuilder();

            oBuf.Append("OmneCache[");
            for (int i = 0; i < PRI_aiKeys.Length; i++)
            {
                oBuf.Append(PRI_aiKeys[i]);
                if (i < PRI_aiKeys.Length - 1)
                {
                    oBuf.Append(", ");
                }
            }
            oBuf.Append("] (");
            oBuf.Append(PRI_oEntries.Count.ToString() + " keys, ");
            oBuf.Append(PRI_oChanged.Count.ToString() + " modified");
            oBuf.Append(")");

            return oBuf.ToString();
        }

        /// <summary>
        /// Lots of information.
        /// </summary>
        /// <remarks>
        /// This dumps the entire cache to the specified StringBuilder.
        /// Beware: The resulting string can be quite large as we are
        /// storing all of the incoming packets as Strings within OMNMs.
        /// </remarks>
        /// <param name="oBuf">
        /// StringBuilder to store state attributes on.
        /// </param>
        public void dump(StringBuilder oBuf)
        {
            oBuf.Append(
"\n" +
"                          <OmneCache>\n");

            oBuf.Append("\n");
            oBuf.Append("                  Key fields : ");
            for (int i = 0; i < PRI_aiKeys.Length; i++)
            {
                oBuf.Append(PRI_aiKeys[i].ToString() + " ");
            }
            oBuf.Append("\n");
            oBuf.Append("                  Total keys : " +
                        PRI_oEntries.Count.ToString());
            oBuf.Append("\n");
            oBuf.Append("               Modified keys : " +
                        PRI_oChanged.Count.ToString());
            oBuf.Append("\n");
            oBuf.Append("              Global updates : " +
                        PRI_lPermUpdates.ToString());
            oBuf.Append("\n");
            oBuf.Append("                    Map size : " +
                        PRI_iSize.ToString());
            oBuf.Append("\n");
            oBuf.Append("Updates since last retrieval : " +
                        PRI_lCurUpdates.ToString());
            oBuf.Append("\n");
            oBuf.Append("            Last update time : ");
            if (PRI_bUpdated)
            {
                // The time is left blank until the first accepted update, because PRI_oLastUpdate
                // holds the DateTime default until then.
                oBuf.Append(bformat.OMgetFmtTime(PRI_oLastUpdate, 9));
            }
            oBuf.Append("\n");
            oBuf.Append("\n");

            if (PRI_oChanged.Count > 0)
            {
                oBuf.Append(
"             <Keys modified since list retrieval>");
                oBuf.Append("\n");
                oBuf.Append("\n");
            }
            for (int i = 0,
                     iModi = PRI_oChanged.Count;
                 i < iModi;
                 i++)
            {
                for (int j = 0; j < PRI_aiKeys.Length; j++)
                {
                    oBuf.Append(
                        ((CacheEntry) PRI_oChanged[i]).asKeys[j] + " ");
                }
                oBuf.Append("\n");
            }
            oBuf.Append("\n");
            if (PRI_oEntries.Count > 0)
            {
                oBuf.Append(
"                        <Cache contents>");
                oBuf.Append("\n");
                oBuf.Append("\n");
            }

            foreach (DictionaryEntry oEntry in PRI_oEntries)
            {
                // Each value is a CacheEntry, appended through its ToString.
                oBuf.Append(oEntry.Value);                
            }
        }

        /// <summary>
        /// Builds a key string by prefixing each value with its length, so values ("1","23") and
        /// ("12","3") give "1123" and "2121" rather than colliding.
        /// </summary>
        private string getKey(OMNM oNm)
        {
            StringBuilder oBuf = new StringBuilder(256);
            for (int i = 0; i < PRI_aiKeys.Length; i++)
            {
                // Only the first occurrence of each key field is used. This overwrites the shared
                // PRI_asKeys array, so it is not safe for concurrent use.
                if (oNm.OMgetFieldCount(PRI_aiKeys[i]) == 0)
                {
                    return null;
                }
                PRI_asKeys[i] = oNm.OMgetDataString(PRI_aiKeys[i], 0);
                int iSiz = PRI_asKeys[i].Length;
                oBuf.Append(Convert.ToString(iSiz));
                oBuf.Append(PRI_asKeys[i]);
            }

            return oBuf.ToString();
        }

        private string getKey(string[] asKeys)
        {
            StringBuilder oBuf = new StringBuilder(256);
            if (asKeys.Length != PRI_aiKeys.Length)
            {
                return null;
            }
            for (int i = 0; i < PRI_aiKeys.Length; i++)
            {
                // Throws if an element of asKeys is null, because its Length is read.
                PRI_asKeys[i] = asKeys[i];
                int iSiz = PRI_asKeys[i].Length;
                oBuf.Append(Convert.ToString(iSiz));
                oBuf.Append(PRI_asKeys[i]);
            }

            return oBuf.ToString();
        }

        /// <summary>
        /// Finalizer for OmneCache.
        /// </summary>
        /// <remarks>
        /// Removes from OMNEVerse space when it is unregistered i.e.
        /// no longer being referenced by the active {@link OMPackage}
        /// (e.g. WebPackage)
        /// </remarks>
        protected internal virtual void Finalizer()
        {
            // PRI_sName is set only by register, so an unregistered cache never touches PRI_oVerse
            // here.
            if (PRI_sName != null)
            {
                PRI_oVerse.OMremoveObject(PRI_sName + ":OmneCache");
            }
        }

        private void addPage(OMPageEnc oEnc, string sPage)
        {
            try
            {
                oEnc.OMaddPageRef(sPage);
            }
            catch(OMException oExcept)
            {
                // Error 8 is tolerated so that registering a second cache does not fail on pages
                // already added; any other error propagates.
                if (oExcept.OMgetLastError() != 8)
                {
                    throw oExcept;
                }
            }
        }
    }

    /// <summary>
    /// Represents a single entry in a cache.
    /// </summary>
    class CacheEntry
    {
        internal string[] asKeys;
        /* Contains "total" data (all fields, all values) */
        internal OMNM oPermData;

        /* Contains "delta" data (only changes). */
        internal OMNM oCurData;

        /* Total number of updates since creation of object. */
        internal long lPermUpdates;
        /* Updates since last retrieval. */
        internal long lCurUpdates;

        /* Indicates whether or not last update modified oData. */
        internal bool bChanged;

        /* Last update time. */
        internal DateTime oLastUpdate;

        internal CacheEntry(string[] asKeysIn)
        {
            asKeys = new string[asKeysIn.Length];
            for (int i = 0,
                     iMax = asKeys.Length;
                 i < iMax;
                 i++)
            {
                asKeys[i] = asKeysIn[i];
            }
            oPermData = new OMNM();
            oCurData = new OMNM();
        }

        internal bool update(OMNM oNm)
        {
            bool bRetVal = false;
            // The merge always runs so the totals stay current, but the return value reports only
            // the first change since the last clear.
            bool bChangedMrg = merge(oNm, oPermData, oCurData);
            lPermUpdates += 1;
            lCurUpdates += 1;
            if (!bChanged)
            {
                if (bChangedMrg)
                {
                    bChanged = true;
                    bRetVal = true;
                }
            }
            oLastUpdate = System.DateTime.Now;
            return bRetVal;
        }

        /* NOTE: In the event of new datum added, we only add it to the
         * global data copy if it is not already there (i.e. don't add it
         * twice to the "diff" copy).*/
        internal bool merge(OMNM oNewNm, OMNM oCacheNm, OMNM oDiffNm)
        {
            IList oFldIds = oNewNm.OMgetFieldList();
            int iFldCount = oFldIds.Count;
            bool bRetVal = false;

            for (int i = 0; i < iFldCount; i++)
            {
                int iFld = Convert.ToInt32(oFldIds[i]);
                int iCacheCnt = oCacheNm.OMgetFieldCount(iFld);
                int iNewCnt = oNewNm.OMgetFieldCount(iFld);
                int iDiffCnt = oDiffNm.OMgetFieldCount(iFld);
                int iWriteCnt;
                // Positions present in both messages are compared and overwritten; positions only
                // in the new message are appended. Values the cache holds beyond the new count are
                // kept. For example, with 3 cached and 2 new, 2 are compared and none are added.
                if (iNewCnt < iCacheCnt)
                {
                    iWriteCnt = iNewCnt;
                }
                else
                {
                    iWriteCnt = iCacheCnt;
                }
                int iAddCnt = iNewCnt - iWriteCnt;

                /* Do the overwrites. */
                int j;
                OMField oDatum;
                for (j = 0; j < iWriteCnt; j++)
                {
                    oDatum = oNewNm.OMgetData(iFld, j);
                    if (!oCacheNm.OMgetData(iFld, j).Equals(oDatum))
                    {
                        oCacheNm.OMreplaceData(iFld, j, oDatum);
                        // The delta may hold fewer values of this field than the cache, for
                        // example after a clear, so the value is replaced only where the delta
                        // already has that position; otherwise it is appended.
                        if (iDiffCnt >= j + 1)
                        {
                            oDiffNm.OMreplaceData(iFld, j, oDatum);
                        }
                        else
                        {
                            // The append goes to the end of the delta, so its positions can differ
                            // from the cache's positions for the same field.
                            oDiffNm.OMaddData(oDatum);
                        }
                        bRetVal = true;
                    }
                }

                /* Do the additions. */
                for (j = 0; j < iAddCnt; j++)
                {
                    bRetVal = true;
                    oDatum = oNewNm.OMgetData(iFld, j + iWriteCnt);
                    oCacheNm.OMaddData(oDatum);
                    oDiffNm.OMaddData(oDatum);
                }
            }
            return bRetVal;
        }

        /// <summary>
        /// Dump.
        /// </summary>
        /// <remarks>
        /// Returns a string of important object state information.
        /// </remarks>
        /// <returns>
        /// String value.
        /// </returns>
        public override string ToString()
        {
            StringBuilder oBuf = new StringBuilder();
            oBuf.Append("\n");
            oBuf.Append("                         Keys : ");
            for (int i = 0,
                     iSiz = asKeys.Length;
                 i < iSiz;
                 i++)
            {
                oBuf.Append(asKeys[i]);
                oBuf.Append(" ");
            }
            oBuf.Append("\n");

            oBuf.Append(
                "               Global updates : " +
                    lPermUpdates.ToString() +
                    "\n");
            oBuf.Append(
                " Updates since last retrieval : " +
                    lCurUpdates.ToString() +
                    "\n");
            oBuf.Append(
                "Modified since last retrieval : " +
                    bChanged.ToString() +
                    "\n");
            oBuf.Append(
                "             Last update time : " +
                    bformat.OMgetFmtTime(oLastUpdate, 9) +
                    "\n");

            try
            {
                oBuf.Append("                 Global data : ");
                oPermData.OMdump(oBuf);
                oBuf.Append("   Data since last retrieval : ");
                oCurData.OMdump(oBuf);
            }
            catch(OMException oExcept)
            {
                oBuf.Append(oExcept);
            }
            return oBuf.ToString();
        }
    }
}
