/*
 * Remembers, per column id, the widest width requested so far, so a column keeps its widest seen
 * width until Init clears every entry.
 */
using System;
using System.Collections.Generic;

namespace ChartInfo.Common
{
    internal class HorizontalMemoryAllocator
    {
        private Dictionary<string, int> keyValues;

        public HorizontalMemoryAllocator()
        {
            keyValues = new Dictionary<string, int>();
        }

        public int Allocate(string id, int width)
        {
            if (IsIdRegistered(id))
                return UpdateWidth(id, width);

            Create(id, width);
            return width;
        }

        public void Init()
        {
            keyValues.Clear();
        }

        private bool IsIdRegistered(String id)
        {
            return keyValues.ContainsKey(id);
        }

        private void Create(String id, int width)
        {
            keyValues.Add(id, width);
        }

        private int UpdateWidth(String id, int width)
        {
            // Example: with 60 stored, a request of 45 returns 60, and a request of 80 stores and
            // returns 80.
            var absWidth = Math.Max(width, keyValues[id]);
            keyValues[id] = absWidth;
            return absWidth;
        }
    }
}
