/*
 * An indexable array of doubles with a length and an AccessSync object for synchronising access.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IDoubleVector
    {
        double this[int index]
        {
            set;
            get;
        }

        int Length
        {
            get;
        }

        object AccessSync { get; }
    }
}
