/*
 * Holds one turning point of a price series: its bar index, price, time, direction flag and an
 * optional Fibonacci coefficient. Every constructor sets DistanseToPreviousExtremum to true.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class Extremum
    {
        public int IndexBar { get; set; }
        public double Price { get; set; }
        public double Time { get; set; }
        public bool Direction { get; set; }
        public bool DistanseToPreviousExtremum { get; set; }

        public double FibonacciCoef { get; set; }

        public Extremum()
        {
            this.DistanseToPreviousExtremum = true;
        }

        /// <summary>
        /// Chains to the full constructor with a coefficient of 0.
        /// </summary>
        public Extremum(int indexBar, double price, double time, bool direction) : this(indexBar, price, time, direction, 0)
        { }

        public Extremum(int indexBar, double price, double time, bool direction, double fibonacciCoef)
        {
            this.IndexBar = indexBar;
            this.Price = price;
            this.Time = time;
            this.Direction = direction;
            this.FibonacciCoef = fibonacciCoef;
            this.DistanseToPreviousExtremum = true;
        }

        /// <summary>
        /// DistanseToPreviousExtremum is not copied; the new object gets true from the constructor.
        /// </summary>
        public Extremum CopyExtremum()
        {
            return new Extremum(this.IndexBar, this.Price, this.Time, this.Direction, this.FibonacciCoef);
        }
    }
}
