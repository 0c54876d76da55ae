/*
 * Defines the named value sets used by the range breakout code: product codes, yes/no dialog
 * answers, stop behaviour, order entry types, entry point areas and the stages of the strategy
 * state. Description attributes attach display text to some of the members.
 */
using System.ComponentModel;

namespace RangeBreakoutStrategy
{
    public enum ProductCode
    {
        [Description("MIS")]
        MIS,
        [Description("CNC")]
        CNC,
        [Description("NRNL")]
        NRML
    }

    public enum DialogType
    {
        Yes,
        No,
    }

    public enum StopBehaviour
    {
        CloseAll,
        Pause,
    }

    /// <summary>
    /// Each stage has an explicit number from 0 to 8, so its integer value stays fixed even if
    /// members are reordered, and each Description gives readable status text.
    /// </summary>
    public enum RangeBreakoutState
    {
        [Description("Strategy is ready")]
        Ready = 0,
        [Description("Waiting for indicator calculation finished")]
        WaitIndicatorRangeEndTime = 1,
        [Description("Waiting for strategy start time")]
        WaitStrategyStartTime = 2,
        [Description("Find entry point")]
        FindEntryPoint = 3,
        [Description("Waiting for the position to be placed")]
        WaitPositionAdded = 4,
        [Description("Control position. Check SL/TP/TS")]
        ControlOpenPosition = 5,
        [Description("Waiting for the position to be partially closed")]
        WaitPositionPartiallyClosed = 6,
        [Description("Waiting for the position to be fully closed")]
        WaitPositionClosed = 7,
        [Description("Stop trading")]
        Complete = 8,
    }

    public enum InputOrderType
    {
        Market,
        Limit
    }

    public enum EntryPointArea
    {
        Undefined,
        High,
        Middle,
        Low
    }
}
