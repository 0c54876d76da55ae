/*
 * Hands each quote that reaches the BufferedProcessor base over to the IQuoteProcessor given at
 * construction. Buffering and draining are left to the base, so order and timing follow it.
 */
using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingEmulator.TradingSimulationWithExternalSorce
{
	/// <summary>
	/// Emulates processing of new quotes in separate thread
	/// </summary>
	internal sealed class QuoteProcessor : BufferedProcessor<TradingPlatform.BusinessLayer.MessageQuote>
	{
		private readonly IQuoteProcessor _calculatorManager;

		public QuoteProcessor(IQuoteProcessor calculatorManager)
		{
			_calculatorManager = calculatorManager;
		}

		protected override void Process(TradingPlatform.BusinessLayer.MessageQuote depthOfMarket)
		{
			_calculatorManager.Process(depthOfMarket);
		}
	}
}
