/*
 * Lists five simulator states: two error kinds, waiting, ready, and running.
 */
namespace TradingSimulatorPanel.Business
{
    internal enum TradingSimulatorState
    {
        ParametersError,

        ConnectionError,

        WaitingForConnection,

        ReadyToRun,

        Running,
    }
}
