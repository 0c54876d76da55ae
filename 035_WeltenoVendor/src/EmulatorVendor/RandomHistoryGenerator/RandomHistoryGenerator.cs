using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;

namespace EmulatorVendor.RandomHistoryGenerator;

/// <summary>
/// Generates a random price path from StartPoint to EndPoint within the price limits.
/// </summary>
internal class RandomHistoryGenerator
{
	#region Constants

	/// <summary>
	/// The gathered pull is applied about once per toStartIteration / 100 steps.
	/// </summary>
	private const int DEBT_MAX_COUNT_KOEF = 100;

	#endregion

	#region Fields

	private readonly RandomGenerationSettings GeneratorSettings;

	#endregion

	#region Properties

	private Random RandomGenerator { get; set; }

	internal List<PointDouble> Points { get; private set; }

	internal PointDouble StartPoint { get; set; }

	internal PointDouble EndPoint { get; set; }

	internal double MinXStep { get; set; }

	internal double MaxXStep { get; set; }
	#endregion

	#region Constructor

	public RandomHistoryGenerator( RandomGenerationSettings generatorSettings )
	{
		this.MinXStep = double.NaN;
		this.MaxXStep = double.NaN;

		this.GeneratorSettings = generatorSettings;
		this.RandomGenerator = new Random();
	}

	#endregion

	#region Methods

	// Calclutes all points from StartPoint to EndPoint: calculates x coords generates point by walking fron one x coord to another
	// DownSampling factor is min and max x steps shows how many points we need
	private List<double> CalculateXCoords( CancellationToken cancelationToken )
	{
		List<double> xs = new();
		if( double.IsNaN( this.MaxXStep ) && double.IsNaN( this.MinXStep ) )
			return xs;

		// The count uses MaxXStep, so with random steps the loop may end before reaching endX;
		// EndPoint.X is appended anyway.
		double countOfXs = ( this.EndPoint.X - this.StartPoint.X ) / this.MaxXStep;
		// A negative span walks x downward.
		int xStepSign = Math.Sign( countOfXs );
		countOfXs *= xStepSign;

		double currX = this.StartPoint.X;
		double endX = this.EndPoint.X;
		double xStep = this.MinXStep;
		bool isDynamicXStep = this.MinXStep != this.MaxXStep;

		for( int i = 0; i < countOfXs; i++ )
		{
			if( cancelationToken.IsCancellationRequested )
				return xs;

			xs.Add( currX );

			if( isDynamicXStep )
				xStep = this.RandomGenerator.GetRandomNumber( this.MinXStep, this.MaxXStep );

			currX += xStepSign * xStep;

			if( ( xStepSign > 0 && currX > endX ) || ( xStepSign < 0 && currX < endX ) ) //if out of border finish current itteration
				break;
		}

		// EndPoint.X is always last, even right after a step past the border.
		xs.Add( this.EndPoint.X );

		return xs;
	}

	// Random values move the first half of the points from StartPoint and the second half - to EndPoint.
	// We move base price and calculate Y correction.
	public void GeneratePoints( CancellationToken cancelationToken )
	{
		this.Points = new List<PointDouble>();

		List<double> xs = this.CalculateXCoords( cancelationToken );
		if( cancelationToken.IsCancellationRequested )
			return;

		double basePriceFromStart = this.StartPoint.Y;

		// With one x coordinate this is zero, so basePriceHalfStep divides by zero; NaN then skips
		// the pull, while an infinite result is not skipped.
		int toStartIteration = xs.Count / 2;
		//Move from start until xs.Count / 2. We move base value only by random value.
		for( int i = 0; i < toStartIteration; i++ )
		{
			if( cancelationToken.IsCancellationRequested )
				return;

			double x = xs[i];

			basePriceFromStart += this.RandomGenerator.GetRandomNumber( -this.GeneratorSettings.MaxPriceChange, this.GeneratorSettings.MaxPriceChange );
			basePriceFromStart = this.CorrectBasePriceBySupInf( basePriceFromStart );

			this.Points.Add( new PointDouble( x, basePriceFromStart ) );
		}
		//Move from xs.Count / 2 to the end. We move base value by same y random step like first loop with adding displacement of Y to move the result towards the end point.
		double basePriceHalfStep = ( this.EndPoint.Y - basePriceFromStart ) / toStartIteration;

		double currYDebt = 0.0;
		int currIteration = 0;
		// Below 200 first-half points this is one, so the pull is applied on every other step.
		int maxDebtCount = Math.Max( 1, toStartIteration / DEBT_MAX_COUNT_KOEF );

		for( int j = toStartIteration; j < xs.Count; j++ )
		{
			if( cancelationToken.IsCancellationRequested )
				return;
			double x = xs[j];
			double randomValue = this.RandomGenerator.GetRandomNumber( -this.GeneratorSettings.MaxPriceChange, this.GeneratorSettings.MaxPriceChange );

			basePriceFromStart += randomValue;
			if( !double.IsNaN( basePriceHalfStep ) )
			{
				if( currIteration < maxDebtCount )
				{
					// Collects the gap between the needed step and the random one; adding it
					// later pulls the path toward EndPoint.Y.
					currYDebt += basePriceHalfStep - randomValue;
					currIteration++;
				}
				else
				{
					// The step that applies the pull keeps to the needed step as well, so every
					// step of the second half moves the path toward EndPoint.Y.
					basePriceFromStart += currYDebt + basePriceHalfStep - randomValue;
					currYDebt = 0;
					currIteration = 0;
				}
			}

			basePriceFromStart = this.CorrectBasePriceBySupInf( basePriceFromStart );

			this.Points.Add( new PointDouble( x, basePriceFromStart ) );
		}
	}

	//We don't give generator to degage or to fly up
	private double CorrectBasePriceBySupInf( double basePrice )
	{
		if( !double.IsNaN( this.GeneratorSettings.PriceInfinum ) && basePrice < this.GeneratorSettings.PriceInfinum )
			basePrice = this.GeneratorSettings.PriceInfinum - basePrice + this.GeneratorSettings.PriceInfinum;

		if( !double.IsNaN( this.GeneratorSettings.PriceSupremum ) && basePrice > this.GeneratorSettings.PriceSupremum )
			basePrice = this.GeneratorSettings.PriceSupremum - ( basePrice - this.GeneratorSettings.PriceSupremum );

		return basePrice;
	}

	/// <summary>
	/// One trade per point; x becomes the time ticks and y the rounded price.
	/// </summary>
	internal IList< IHistoryItem > GetLasts( CancellationToken token )
	{
		var source = new List<IHistoryItem>();

		for( int j = 0; j < this.Points.Count; j++ )
		{
			if( token.IsCancellationRequested )
				break;

			PointDouble point = this.Points[j];

			//Take randoms values from setings. Round it to borders
			double randomVolume = this.RandomGenerator.GetRandomNumber( this.GeneratorSettings.MinVolume, this.GeneratorSettings.MaxVolume );

			source.Add( new HistoryItemLast
			{
				TicksLeft = ( long )point.X,
				Price = point.Y.RoundTo( this.GeneratorSettings.MinPriceChange ),
				Volume = randomVolume.RoundTo( this.GeneratorSettings.MinVolume ),
			} );
		}

		return source;
	}

	/// <summary>
	/// Ask lies above and bid below the point by MinPriceChange to MaxPriceChange, so the bid stays
	/// under the ask before rounding.
	/// </summary>
	internal IList< IHistoryItem > GetTick( CancellationToken token )
	{
		var source = new List<IHistoryItem>();

		for( int j = 0; j < this.Points.Count; j++ )
		{
			if( token.IsCancellationRequested )
				break;

			PointDouble point = this.Points[j];

			//Take randoms values from setings. Round it to borders
			double askPrice = point.Y + this.RandomGenerator.GetRandomNumber( this.GeneratorSettings.MinPriceChange, this.GeneratorSettings.MaxPriceChange );
			double bidPrice = point.Y - this.RandomGenerator.GetRandomNumber( this.GeneratorSettings.MinPriceChange, this.GeneratorSettings.MaxPriceChange );
			double randomValueVolumeAsk = this.RandomGenerator.GetRandomNumber( this.GeneratorSettings.MinVolume, this.GeneratorSettings.MaxVolume );
			double randomValueVolumeBid = this.RandomGenerator.GetRandomNumber( this.GeneratorSettings.MinVolume, this.GeneratorSettings.MaxVolume );

			source.Add( new HistoryItemTick
			{
				TicksLeft  = ( long )point.X,
				Ask        = askPrice.RoundTo( this.GeneratorSettings.MinPriceChange ),
				Bid        = bidPrice.RoundTo( this.GeneratorSettings.MinPriceChange ),
				AskSize    = randomValueVolumeAsk.RoundTo( this.GeneratorSettings.MinVolume ),
				BidSize    = randomValueVolumeBid.RoundTo( this.GeneratorSettings.MinVolume )
			} );
		}

		return source;
	}

	/// <summary>
	/// Each bar opens at the previous close so bars join; high and low are widened to cover open
	/// and close.
	/// </summary>
	internal IList< IHistoryItem > GetBar( CancellationToken token )
	{
		var source = new List<IHistoryItem>();

		for( int j = 0; j < this.Points.Count; j++ )
		{
			if( token.IsCancellationRequested )
				break;

			PointDouble point = this.Points[j];
			double close = point.Y;
			//Random values for bar imporatant to smoth/jump to previus bar price
			double open;
			if( j == 0 )
				open = point.Y + this.RandomGenerator.GetRandomNumber( -this.GeneratorSettings.MaxPriceChange, this.GeneratorSettings.MaxPriceChange );
			else
				open = this.Points[j - 1].Y;

			double high = point.Y + this.RandomGenerator.GetRandomNumber( -this.GeneratorSettings.MaxPriceChange, this.GeneratorSettings.MaxPriceChange );
			high = Math.Max( high, Math.Max( open, close ) );

			double low = point.Y + this.RandomGenerator.GetRandomNumber( -this.GeneratorSettings.MaxPriceChange, this.GeneratorSettings.MaxPriceChange );
			low = Math.Min( low, Math.Min( open, close ) );

			double ticks = this.RandomGenerator.GetRandomNumber( this.GeneratorSettings.MinTicks, this.GeneratorSettings.MaxTicks );
			double randomVolume = this.RandomGenerator.GetRandomNumber( this.GeneratorSettings.MinVolume, this.GeneratorSettings.MaxVolume );


			source.Add( new HistoryItemBar
			{
				TicksLeft = ( long )point.X,

				Open = open.RoundTo( this.GeneratorSettings.MinPriceChange ),
				Close = close.RoundTo( this.GeneratorSettings.MinPriceChange ),
				High = high.RoundTo( this.GeneratorSettings.MinPriceChange ),
				Low = low.RoundTo( this.GeneratorSettings.MinPriceChange ),

				Ticks = ( long )(int)ticks,
				Volume = randomVolume.RoundTo( this.GeneratorSettings.MinVolume ),
			} );
		}

		return source;
	}

	#endregion
}
