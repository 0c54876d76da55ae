/*
 * Adapts BufferedProcessor to a delegate: each processed message goes to the action given at
 * construction, and a null action makes processing a no-op.
 */
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

/// <summary>
/// Buffer of RTD messages
/// </summary>
internal sealed class RtdMessageBuffer : BufferedProcessor<RtdMessageBase>
{

	private readonly Action<RtdMessageBase> processAction;

	public RtdMessageBuffer(Action<RtdMessageBase> processAction)
	{
		this.processAction = processAction;
	}

	protected override void Process(RtdMessageBase subject)
	{
		processAction?.Invoke(subject);
	}

}
