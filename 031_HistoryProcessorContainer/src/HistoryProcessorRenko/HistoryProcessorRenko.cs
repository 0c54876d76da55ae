/*
 * Turns the history of a base aggregation into Renko bricks. Initialize checks licence rules,
 * builds a RenkoBuilder from the request, then creates a base processor for the underlying
 * aggregation and subscribes to its events. Bulk history flows from the base processor's
 * AggregateHistory into the builder's ProcessHistory. Live items reach OnNewHistoryItem and
 * OnHistoryItemUpdated, which turn base items into brick events raised through the base class.
 * Initialize must run before the other members, because they use the builder and base processor it
 * creates.
 */
using HistoryProcessorRenko.Extensions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Extensions;

namespace HistoryProcessorRenko;

// ReSharper disable once IdentifierTypo
public class HistoryProcessorRenko : HistoryProcessor
{
	private IHistoryProcessor _baseProcessor;
	private 냭.RenkoBuilder _renkoBuilder;

	/// <summary>
	/// Default aggregation for this processor: a one-minute base built from Last prices, using the
	/// low-to-high style.
	/// </summary>
	public static HistoryAggregation GetInfo()
	{
		return new HistoryAggregationRenko(Period.MIN1, HistoryType.Last, 10, RenkoStyle.LowToHigh, 100, 100, false, true);
	}
	
	/// <summary>
	/// Runs once before the type is first used. Each check ends the process if the platform
	/// assembly or this assembly fails the signature check, or if their product names or versions
	/// differ.
	/// </summary>
	static HistoryProcessorRenko()
	{
		냭.SignatureValidator.EnsureSigned(typeof(Core).Assembly.Location);
		냭.SignatureValidator.EnsureSigned(typeof(HistoryProcessorRenko).Assembly.Location);
		냭.AssemblyIdentityValidator.EnsureSameIdentity(typeof(Core).Assembly, typeof(HistoryProcessorRenko).Assembly);
	}
	
	public override SubscribeQuoteType? GetSubscribeQuoteType => _baseProcessor.GetSubscribeQuoteType;

	public HistoryProcessorRenko()
	{
		IsResetOnDayOpeningAllowed = true;
	}
	
	public override void Initialize(HistoryRequestParameters historyRequestParameters)
	{
		// The first licence rule found in this order is used. Only when none exists is the
		// symbol-level rule check below consulted.
		var licenceRule = Core.Instance.Licences.GetLicenceRuleItem("CalroliaDeveloperToolsCertifiedApp")
		                  ?? Core.Instance.Licences.GetLicenceRuleItem("CalroliaDeveloperToolsDeveloper")
		                  ?? Core.Instance.Licences.GetLicenceRuleItem("CalroliaDeveloperToolsPublicApp")
		                  ?? Core.Instance.Licences.GetLicenceRuleItem("CalroliaDeveloperToolsAll");
		
		if (licenceRule is null)
		{
			// Both symbol rules must be missing before the error is reported and Initialize is
			// aborted.
			if (!Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, "CalroliaDeveloperToolsAll") && 
			    !Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, "CalroliaDeveloperToolsCertifiedApp"))
			{
				Core.Instance.Licences.OnLicenceCheckError("License check failed for " + historyRequestParameters.Aggregation.Name + ". Please contact us at support@vendor.example.", string.Empty);

				throw new ArgumentException("Licence error");
			}
		}
		
		// Base initialization runs before the aggregation type is checked, so it also runs for a
		// request that is rejected just after.
		base.Initialize(historyRequestParameters);

		if (historyRequestParameters.Aggregation is not HistoryAggregationRenko aggregation)
		{
			throw new InvalidOperationException("Wrong history aggregation provided to HistoryProcessorRenko: " + historyRequestParameters.Aggregation.Name);
		}
		
		_renkoBuilder = 냭.RenkoBuilder.Create(historyRequestParameters);

		// The builder calls IsResetRequired with the current brick's left ticks and the last
		// item's left ticks. It starts a fresh brick when that call returns true.
		_renkoBuilder.IsSessionStartedFunc = IsResetRequired;
		
		// The request is copied, so the caller's parameters keep the Renko aggregation while the
		// base processor receives the underlying one.
		var parameters = historyRequestParameters.Copy;
		parameters.Aggregation = aggregation.GetBaseAggregation();
		_baseProcessor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(parameters);
		if (_baseProcessor is null)
		{
			throw new InvalidOperationException("Aggregation not found: " + aggregation.Period);
		}
		
		// These handlers are removed again in Dispose.
		_baseProcessor.NewHistoryItem += OnNewHistoryItem;
		_baseProcessor.HistoryItemUpdated += OnHistoryItemUpdated;
	}
	
	public override void CorrectHistoryRequestBorders(HistoryRequestParameters historyRequestParameters)
	{
		_baseProcessor.CorrectHistoryRequestBorders(historyRequestParameters);
	}

	public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
	{
		if (historyHolder == null)
		{
			throw new ArgumentNullException(nameof(historyHolder));
		}

		if (historyHolder.History == null)
		{
			throw new ArgumentNullException(nameof(historyHolder.History));
		}

		// Raw history is first aggregated into base bars, and only those bars are turned into
		// bricks.
		var history = _baseProcessor.AggregateHistory(historyHolder);

		return _renkoBuilder.ProcessHistory(history, historyHolder.ProgressPercent);
	}
	
	public override void ProcessQuote(MessageQuote messageQuote)
	{
		// Quotes go to the base processor. Any resulting bars come back through the subscribed
		// events.
		_baseProcessor?.ProcessQuote(messageQuote);
	}

	public override void Dispose()
	{
		// Unsubscribing before disposing keeps late base events from reaching the builder.
		if (_baseProcessor != null)
		{
			_baseProcessor.NewHistoryItem -= OnNewHistoryItem;
			_baseProcessor.HistoryItemUpdated -= OnHistoryItemUpdated;

			_baseProcessor.Dispose();
			_baseProcessor = null;
		}

		_renkoBuilder?.Dispose();
		
		base.Dispose();
	}

	private void OnNewHistoryItem(object sender, HistoryEventArgs args)
	{
		// True when no brick has been started yet, for example on the very first item or after
		// Dispose.
		var ishold = _renkoBuilder?.CurrentRenkoBar == null;

		var newHistory = _renkoBuilder?.ProcessHistory(args);

		if (newHistory == null)
		{
			return;
		}

		// On one-tick periods a tick that closes no brick is forwarded as an update, so the shown
		// current brick follows the tick.
		if (_renkoBuilder.Period == Period.TICK1 && _renkoBuilder.BuildCurrentBar && newHistory.Count == 0)
		{
			OnHistoryItemUpdated(sender, args);
			return;
		}

		// The first returned item is the brick that was already shown as in progress. It is sent
		// as an update with its temporary flag cleared, then removed so it is not added a second
		// time.
		if (!ishold && _renkoBuilder.BuildCurrentBar && newHistory.Count > 0)
		{
			var currentRenkoBar = newHistory.First();
			currentRenkoBar.SetIsTemporaryBar(false);
			OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = currentRenkoBar, ResetVolumeAnalysisRequired = true });

			newHistory.RemoveAt(0);
		}

		// The remaining items, meaning the new bricks and the new in-progress brick, are raised as
		// new items.
		foreach (var item in newHistory)
		{
			OnNewHistoryItem(new HistoryEventArgs { HistoryItem = item });
		}
	}

	private void OnHistoryItemUpdated(object sender, HistoryEventArgs args)
	{
		// Updates are only forwarded when an in-progress brick is shown.
		if (!_renkoBuilder.BuildCurrentBar)
		{
			return;
		}

		// The builder returns the bar to refresh, or null when nothing changed.
		var newHistory = _renkoBuilder?.HandleUpdatedHistoryItem(args.HistoryItem);
		if (newHistory != null)
		{
			OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = newHistory });
		}
	}
}
