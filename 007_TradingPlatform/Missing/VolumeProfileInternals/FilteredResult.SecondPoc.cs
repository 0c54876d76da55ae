// Chart centre: the profile's second point of control (the "auction" POC) the renderer asks a filtered
// profile for: the level with the largest value after the POC, compared as the POC was (by absolute value where the
// POC's value was taken so). Found once per filtered profile and kept with it.
using System;
using System.Runtime.CompilerServices;

namespace VolumeProfileInternals
{
    internal static class FilteredResultSecondPoc
    {
        private static readonly ConditionalWeakTable<FilteredResult, Tuple<int, double>> Found = new();

        extension(FilteredResult result)
        {
            /// <summary>Index of the second POC level in the levels (-1: none).</summary>
            public int MaxItemIndex2 => Get(result).Item1;

            /// <summary>Value of the second POC level (compared as the POC).</summary>
            public double MaxItem2 => Get(result).Item2;
        }

        private static Tuple<int, double> Get(FilteredResult result) => Found.GetValue(result, Find);

        private static Tuple<int, double> Find(FilteredResult result)
        {
            var items = result.DataItems;
            if (items.Count < 2 || result.MaxItemIndex < 0 || result.MaxItemIndex >= items.Count)
                return Tuple.Create(-1, 0d);
            bool absolute = result.MaxItem != items[result.MaxItemIndex].Item.GetValue(result.Field);
            int index = -1;
            double max = double.MinValue;
            for (int i = 0; i < items.Count; i++)
            {
                if (i == result.MaxItemIndex)
                    continue;
                double value = items[i].Item.GetValue(result.Field);
                double compared = absolute ? Math.Abs(value) : value;
                if (compared > max)
                {
                    max = compared;
                    index = i;
                }
            }
            return index < 0 ? Tuple.Create(-1, 0d) : Tuple.Create(index, max);
        }
    }
}
