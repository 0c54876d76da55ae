/*
 * Groups a name with two string lists, copying both sequences into arrays at construction so later
 * changes to the sources don't show through.
 */
namespace IQFeedClient
{
    using System.Collections.Generic;
    using System.Linq;

    internal sealed class NamedItemSets
    {
        public readonly string Name;
        public readonly string[] FirstItems;
        public readonly string[] SecondItems;

        public NamedItemSets(string n, IEnumerable<string> o, IEnumerable<string> p)
        {
            Name = n;
            FirstItems = o.ToArray();
            SecondItems = p.ToArray();
        }
    }
}
