// Namespaces the Market Replay panel's view-controllers import and no file fills.
namespace HistoryData
{
    internal static class HistoryDataNamespace
    {
    }
}
