/*
 * Three trend directions, with Unknown as the default zero value.
 */
namespace HistoryProcessorRenko
{
    public enum Trend
    {
        Unknown,
        Up,
        Down,
    }
}
