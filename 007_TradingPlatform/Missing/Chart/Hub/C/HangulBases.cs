// Chart centre (h/chartC): names the chart files take from the obfuscated generation that no repository file holds,
// written from their callers.

// The drawing tool views import it; nothing they use stands in it (declared so the import resolves).
namespace 낼 { }

namespace 난
{
    /// <summary>A value area of a volume profile: the indexes of its bottom and top price levels (-1: none).</summary>
    internal sealed class 난낵
    {
        public int BottomPriceIndex { get; }
        public int TopPriceIndex { get; }

        public 난낵(int bottomPriceIndex, int topPriceIndex)
        {
            this.BottomPriceIndex = bottomPriceIndex;
            this.TopPriceIndex = topPriceIndex;
        }
    }
}
