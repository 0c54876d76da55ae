/*
 * An indexable set of double vectors with a length and an AccessSync object for synchronising
 * access.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IDoubleMatrix
    {
        IDoubleVector this[int index]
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
