/*
 * Base for topics tied to one symbol. The constructor starts a task that looks up the symbol by
 * name and connection. If found, the task subscribes through the subclass and sends the first
 * value; if not found, it sends the not-found text as a string update. Until that task assigns
 * symbol, the field stays null.
 */
using System;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

/// <summary>
/// Base class of all columns' data providers
/// </summary>
internal abstract class SymbolDataTopic<T> : DataTopic
{
	protected Symbol symbol;

	protected abstract void Subscribe();

	protected abstract void Unsubscribe();

	protected abstract T GetValue();

	public SymbolDataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, string connectionName)
		: base(topicId, messageSender)
	{
		InitializeSymbol(symbolName, connectionName);
	}

	public override void Dispose()
	{
		// Subscribe ran only if a symbol was found, so otherwise there is nothing to detach.
		if (symbol != null)
		{
			Unsubscribe();
		}
		base.Dispose();
	}

	/// <summary>
	/// GetValue is read at send time, so each event sends the symbol's current value rather than
	/// data carried by the event.
	/// </summary>
	protected void SendUpdate()
	{
		if (messageSender != null)
		{
			messageSender(new RtdMessageDataUpdate<T>
			{
				TopicId = topicId,
				Data = GetValue()
			});
		}
	}

	private void InitializeSymbol(string symbolName, string connectionName)
	{
		Task.Factory.StartNew(delegate
		{
			try
			{
				symbol = DataTopic.FindSymbol(symbolName, connectionName);
				if (symbol == null)
				{
					throw new ArgumentException(RtdStrings.SymbolNotFoundPrefix() + symbolName + RtdStrings.SymbolNotFoundSuffix());
				}
				if (symbol != null)
				{
					Subscribe();
					SendUpdate();
				}
			}
			catch (ArgumentException ex)
			{
				if (messageSender != null)
				{
					RtdMessageDataUpdate<string> rtdMessageDataUpdate = new RtdMessageDataUpdate<string>();
					rtdMessageDataUpdate.TopicId = topicId;
					rtdMessageDataUpdate.Data = ex.Message;
					messageSender(rtdMessageDataUpdate);
				}
			}
			catch (Exception ex2)
			{
				Core.Instance.Loggers.Log(ex2);
			}
		}, cancellationToken);
	}
}
