/*
 * Produces a simulated order book around a drifting base price, plus the trades implied by how the
 * book moved since the previous call. Each GenerateDom call jitters BasePrice by up to
 * MaxPriceChange and shifts it so the outer levels fit between PriceSupremum and PriceInfinum.
 * From that single start price it builds Level2LevelsCount asks stepping up and the same number of
 * bids stepping down. Trades come from comparing the previous book with the new best prices. The
 * new book and its mid price are then stored, so every call depends on the state left by the one
 * before.
 */
namespace EmulatorVendor;

using System;
using System.Collections.Generic;
using System.Linq;

using EmulatorBasedHelper;
using TradingEmulator;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;


internal sealed class RandomQuoteGenerator : QuoteGeneratorBase
{
	#region Fields

	/// <summary>
	/// When true, every level is a random step from the one before, so gaps of varying size appear.
	/// When false, only the first level is random and the later levels are exactly MinPriceChange
	/// apart.
	/// </summary>
	public bool AllowHolesAtDOM;

	private readonly RandomGenerationSettings generatorSettings;
	private readonly Random randomGenerator;

	/// <summary>
	/// Book from the last GenerateDom call. It is null until the first call, so that first call
	/// yields no trades.
	/// </summary>
	private DomWrapper previousDOM;

	#endregion

	#region Properties

	public double BasePrice { get; set; }

	public int Level2LevelsCount { get; set; }

	#endregion

	#region Constructors

	public RandomQuoteGenerator( MessageSymbol msgSymbol, RandomGenerationSettings generatorSettings )
		: base( msgSymbol )
	{
		this.generatorSettings = generatorSettings;
		this.randomGenerator = new Random();
	}

	#endregion

	#region Methods

	/// <summary>
	/// Returns one QuotesHolder per trade first, then the new book last. Level2LevelsCount must be
	/// at least one, because with no levels firstAsk and firstBid are null and the mid price step
	/// dereferences them.
	/// </summary>
	public IEnumerable<QuotesHolder> GenerateDom()
	{
		// Generate Asks
		double prevPrice = this.BasePrice + this.randomGenerator.GetRandomNumber( -this.generatorSettings.MaxPriceChange, this.generatorSettings.MaxPriceChange );
		// Treats MaxPriceChange per level as the farthest the book can spread, and moves the start
		// so that spread stays inside the bounds.
		prevPrice = this.CorrectStartPrice( prevPrice, this.Level2LevelsCount );

		List<PriceLevelItem> asks = this.GetPricesList( prevPrice, 1, this.Level2LevelsCount );

		// Generate Bids
		List<PriceLevelItem> bids = this.GetPricesList( prevPrice, -1, this.Level2LevelsCount );

		// Asks and bids walk outward from the same start, so the first ask lies above the first
		// bid whenever MinPriceChange is positive.
		PriceLevelItem firstAsk = asks.FirstOrDefault();
		PriceLevelItem firstBid = bids.FirstOrDefault();

		// Reads the book from the previous call, before that book is replaced below.
		List<Last> gennedTrades = this.GenerateTrades( firstAsk?.Price, firstBid?.Price, this.previousDOM );

		DomWrapper generatedDom = new()
		{
			SymbolId = this.MessageSymbol.Id,
			QuoteTime = Core.Instance.TimeUtils.DateTimeUtcNow,
			Asks = asks,
			Bids = bids
		};

		// The next call jitters around the mid of this book's best ask and best bid.
		this.BasePrice = ( firstAsk.Price + firstBid.Price ) / 2;
		this.previousDOM = generatedDom;

		var quotes = gennedTrades.Select( l => new QuotesHolder() { Last = l } ).ToList();
		quotes.Add( new QuotesHolder() { Dom = generatedDom } );

		return quotes;
	}

	/// <summary>
	/// Reflects an overshoot back inside the bounds. With supremum 100, MaxPriceChange 1, five
	/// steps and start 98: the reach is 103, so start becomes 100 - 3 - 5 = 92. With infimum 10 and
	/// start 12: the lowest bid is 7, so start becomes 10 - 7 + 10 + 5 = 18. The floor is checked
	/// after the ceiling, so if both are crossed the floor wins.
	/// </summary>
	private double CorrectStartPrice( double startPrice, int stepsCount )
	{
		// expectedBestAsk and expectedBestBid are the farthest levels the walk can reach, not the
		// nearest ones.
		double expectedDOMDistance = stepsCount * this.generatorSettings.MaxPriceChange;
		double expectedBestAsk = startPrice + expectedDOMDistance;

		// Case when DOM would be above supremum
		if( !double.IsNaN( this.generatorSettings.PriceSupremum ) && expectedBestAsk > this.generatorSettings.PriceSupremum )
			startPrice = this.generatorSettings.PriceSupremum - ( expectedBestAsk - this.generatorSettings.PriceSupremum ) - expectedDOMDistance;

		double expectedBestBid = startPrice - expectedDOMDistance;

		// Case when DOM would be below infinum
		if( !double.IsNaN( this.generatorSettings.PriceInfinum ) && expectedBestBid < this.generatorSettings.PriceInfinum )
			startPrice = this.generatorSettings.PriceInfinum - expectedBestBid + this.generatorSettings.PriceInfinum + expectedDOMDistance;

		return startPrice;
	}

	/// <summary>
	/// Walks from startPrice in the direction of sign (1 for asks, -1 for bids), adding one level
	/// per step with a random size. Id holds the step index. The running price stays unrounded, and
	/// only the stored copy is rounded to MinPriceChange, so rounding errors don't build up along
	/// the walk.
	/// </summary>
	private List<PriceLevelItem> GetPricesList( double startPrice, int sign, int stepsCount )
	{
		List<PriceLevelItem> levelList = new( );
		double price = startPrice;

		for( int j = 0; j < stepsCount; j++ )
		{
			// The first step is always random, so the best ask and best bid never sit exactly on
			// the start price.
			if( this.AllowHolesAtDOM || j == 0 )
				price += sign * this.randomGenerator.GetRandomNumber( this.generatorSettings.MinPriceChange, this.generatorSettings.MaxPriceChange );
			else
				price += sign * this.generatorSettings.MinPriceChange;

			double randomVol = this.randomGenerator.GetRandomNumber( this.generatorSettings.MinVolume, this.generatorSettings.MaxVolume );

			var newLevel = new PriceLevelItem
			{
				Id = j.ToString( ),
				Price = price.RoundTo( this.generatorSettings.MinPriceChange ),
				Size = randomVol.RoundTo( this.generatorSettings.MinVolume )
			};

			levelList.Add( newLevel );
		}

		return levelList;
	}

	/// <summary>
	/// An old ask priced below the new best ask becomes a buy, and an old bid priced above the new
	/// best bid becomes a sell. Each such level becomes one trade at its own price and size.
	/// GenerateDom passes the field itself, so the parameter and this.previousDOM are the same
	/// book.
	/// </summary>
	private List<Last> GenerateTrades( double? bestAskPrice, double? bestBidPrice, DomWrapper previousDOM )
	{
		List<Last> gennedTrades = new( );
		if( this.previousDOM is null )
			return gennedTrades;

		// The best prices are null only when the new ask or bid list is empty.
		if( !( bestBidPrice.HasValue && bestAskPrice.HasValue ) )
			return gennedTrades;

		// Each trade is stamped one tick after the one before, starting one tick after now.
		// Timestamps therefore rise strictly, with buys before sells.
		DateTime prevTimestamp = Core.Instance.TimeUtils.DateTimeUtcNow;
		// Trades are generated accorded to previous DOMs
		foreach( PriceLevelItem ask in previousDOM.Asks )
		{
			// If previous DOM ask is below new DOM's bestAsk OR previous DOM bid is above new DOM's bestBid -> the round lot is eaten/bid
			if( ask.Price >= bestAskPrice )
				continue;

			double price = ask.Price.RoundTo( this.generatorSettings.MinPriceChange );
			double size = ask.Size.RoundTo( this.generatorSettings.MinVolume );
			prevTimestamp = prevTimestamp.AddTicks( 1 );

			Last lastMsg = new( this.MessageSymbol.Id, price, size, prevTimestamp )
			{
				AggressorFlag = AggressorFlag.Buy,
			};

			gennedTrades.Add( lastMsg );
		}
		foreach( PriceLevelItem bid in previousDOM.Bids )
		{
			// If previous DOM ask is below new DOM's bestAsk OR previous DOM bid is above new DOM's bestBid -> the round lot is eaten/bid
			if( bid.Price <= bestBidPrice )
				continue;

			double price = bid.Price.RoundTo( this.generatorSettings.MinPriceChange );
			double size = bid.Size.RoundTo( this.generatorSettings.MinVolume );
			prevTimestamp = prevTimestamp.AddTicks( 1 );
			Last lastMsg = new( this.MessageSymbol.Id, price, size, prevTimestamp )
			{
				AggressorFlag = AggressorFlag.Sell
			};

			gennedTrades.Add( lastMsg );
		}

		return gennedTrades;
	}

	#endregion
}
