/*
 * Holds one rate between two currencies; ToString prints it as "Cur1/Cur2 = Value".
 */
namespace TradingEmulator.EmulatorApi
{
    internal sealed class CrossRates
    {
        public string Cur1;
        public string Cur2;
        public double Value;
        public bool Direct;

        public override string ToString()
        {
            return $"{Cur1}/{Cur2} = {Value}";
        }
    }
}
