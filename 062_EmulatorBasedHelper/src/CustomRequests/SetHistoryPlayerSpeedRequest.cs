/*
 * ExecuteCustom request carrying a player speed, a delay and a delay frequency, with a copy
 * constructor.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace EmulatorBasedHelper.CustomRequests;

public class SetHistoryPlayerSpeedRequest : RequestParameters
{
    public override RequestType Type => RequestType.ExecuteCustom;
    public HistoryPlayerSpeed HistoryPlayerSpeed { get; set; }
    public int DelayFrequency { get; set; }
    public TimeSpan Delay { get; set; }

    public SetHistoryPlayerSpeedRequest()
    {
        // Defaults the frequency to 1 rather than 0; the copy constructor does not run this and
        // takes the source's value instead.
        this.DelayFrequency = 1;
    }

    public SetHistoryPlayerSpeedRequest(SetHistoryPlayerSpeedRequest speedRequest)
    {
        this.HistoryPlayerSpeed = speedRequest.HistoryPlayerSpeed;
        this.Delay = speedRequest.Delay;
        this.DelayFrequency = speedRequest.DelayFrequency;
    }
}
