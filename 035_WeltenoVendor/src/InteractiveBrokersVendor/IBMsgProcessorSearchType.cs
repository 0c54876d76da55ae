/*
 * Two lookup keys, Symbol and LocalSymbol, with implicit values 0 and 1.
 */
namespace InteractiveBrokersVendor
{
    internal enum IBMsgProcessorSearchType
    {
        Symbol,
        LocalSymbol
    }
}
