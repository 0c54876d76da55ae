// An option's computed values for a ticker, as the wrapper's tickOptionComputation passes them.
namespace InteractiveBrokersVendor;

internal sealed class IBMessageTickOptionComputation : IBMessageRequestEnd
{
    public readonly int Field;
    public readonly int TickAttrib;
    public readonly double ImpliedVolatility;
    public readonly double Delta;
    public readonly double OptPrice;
    public readonly double PvDividend;
    public readonly double Gamma;
    public readonly double Vega;
    public readonly double Theta;
    public readonly double UndPrice;

    public IBMessageTickOptionComputation(int tickerId, int field, int tickAttrib, double impliedVolatility, double delta, double optPrice,
        double pvDividend, double gamma, double vega, double theta, double undPrice) : base(tickerId)
    {
        Field = field;
        TickAttrib = tickAttrib;
        ImpliedVolatility = impliedVolatility;
        Delta = delta;
        OptPrice = optPrice;
        PvDividend = pvDividend;
        Gamma = gamma;
        Vega = vega;
        Theta = theta;
        UndPrice = undPrice;
    }
}
