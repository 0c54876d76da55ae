/*
 * Turns a broker fee setting into a calculator that prices each trade and describes the fee for
 * display. Create picks the class from the measurement and the accrual type. Point calculators
 * charge a flat FeeValue, lot-size ones charge FeeValue per unit of quantity, and percent ones
 * charge FeeValue percent of quantity times price. Turnover classes derive from their volume
 * counterparts and charge nothing on closing trades. Fees are returned as negative numbers.
 */
using EmulatorBasedHelper;
using System;
using TradingPlatform.BusinessLayer;
using TradingEmulator.Common;

namespace TradingEmulator.EmulatorApi
{
	internal abstract class FeeCalculator : IFeeCalculator, IAdditionalInfoProvider
	{
		/// <summary>
		/// Every calculator reports under this group and Id, so one item describes the fee whatever
		/// its kind.
		/// </summary>
		protected const string FeeGroup = "Fees";
		protected const string FeeId = "Broker Fee";
		protected const string VolumeFeeKey = "Volume fee";
		protected const string TurnoverFeeKey = "Turnover fee";
		protected const string PointVolumeFeeKey = "Point volume fee";
		protected const string PointTurnoverFeeKey = "Point turnover fee";

		/// <summary>
		/// Held as given; Create passes the caller's object except for Amount and None, which get a
		/// copy.
		/// </summary>
		protected FeeCalculationSettings settings;

		public abstract double CalculateFee(double quantity, PositionImpactType impactType, double price);

		public abstract AdditionalInfoItem GetAdditionalInfo(string assetId);

		/// <summary>
		/// Any measurement not listed throws, as does an unknown accrual type under a listed
		/// measurement.
		/// </summary>
		public static FeeCalculator Create(FeeCalculationSettings settings)
		{
			switch (settings.Measurement)
			{
				// Amount measurement reuses the point calculators with a copy of the settings
				// whose FeeValue is forced to 0, so it always charges 0. The caller's settings
				// object is left unchanged.
				// A fee of no measurement (062's default, a new simulation row's) charges nothing, as Amount does.
				case FeeMeasurement.None:
				case FeeMeasurement.Amount:
					switch (settings.AccrualType)
					{
						case FeeAccrualType.Volume:
							return new PointVolumeFeeCalculator(new FeeCalculationSettings(settings) { FeeValue = 0 });
						case FeeAccrualType.TurnOver:
							return new PointTurnoverFeeCalculator(new FeeCalculationSettings(settings) { FeeValue = 0 });
						default:
							throw new Exception("Wrong fee selection");
					}
				case FeeMeasurement.Point:
					switch (settings.AccrualType)
					{
						case FeeAccrualType.Volume:
							return new PointVolumeFeeCalculator(settings);
						case FeeAccrualType.TurnOver:
							return new PointTurnoverFeeCalculator(settings);
						default:
							throw new Exception("Wrong fee selection");
					}
				case FeeMeasurement.LotSize:
					switch (settings.AccrualType)
					{
						case FeeAccrualType.Volume:
							return new LotSizeVolumeFeeCalculator(settings);
						case FeeAccrualType.TurnOver:
							return new LotSizeTurnoverFeeCalculator(settings);
						default:
							throw new Exception("Wrong fee selection");
					}
				case FeeMeasurement.Percent:
					switch (settings.AccrualType)
					{
						case FeeAccrualType.Volume:
							return new PercentVolumeFeeCalculator(settings);
						case FeeAccrualType.TurnOver:
							return new PercentTurnoverFeeCalculator(settings);
						default:
							throw new Exception("Wrong fee selection");
					}
				default:
					throw new Exception("Wrong fee selection");
			}
		}

		public FeeCalculator(FeeCalculationSettings feeSettings)
		{
			this.settings = feeSettings;
		}
	}

	internal class PointVolumeFeeCalculator : FeeCalculator
	{
		public PointVolumeFeeCalculator(FeeCalculationSettings settings) : base(settings)
		{
		}

		public override double CalculateFee(double quantity, PositionImpactType impactType, double price)
		{
			// Flat charge that ignores quantity and price, e.g. FeeValue 2 gives -2 per trade.
			return -this.settings.FeeValue;
		}

		public override AdditionalInfoItem GetAdditionalInfo(string assetId)
		{
			return new AdditionalInfoItem
			{
				GroupInfo = FeeGroup,
				Id = FeeId,
				NameKey = loc.key(PointVolumeFeeKey),
				DataType = ComparingType.Double,
				Value = -this.settings.FeeValue,
				FormatingType = AdditionalInfoItemFormatingType.Double,
				CustomAssetID = assetId
			};
		}
	}

	/// <summary>
	/// Gives the same value as the point volume fee but skips closing trades and reports under the
	/// turnover name key.
	/// </summary>
	internal class PointTurnoverFeeCalculator : PointVolumeFeeCalculator
	{
		public PointTurnoverFeeCalculator(FeeCalculationSettings settings) : base(settings)
		{
		}

		public override double CalculateFee(double quantity, PositionImpactType impactType, double price)
		{
			// Only Close is exempt; every other impact type pays the volume fee.
			if (impactType == PositionImpactType.Close)
				return 0;

			return base.CalculateFee(quantity, impactType, price);
		}

		public override AdditionalInfoItem GetAdditionalInfo(string assetId)
		{
			return new AdditionalInfoItem
			{
				GroupInfo = FeeGroup,
				Id = FeeId,
				NameKey = loc.key(PointTurnoverFeeKey),
				DataType = ComparingType.Double,
				Value = -this.settings.FeeValue,
				FormatingType = AdditionalInfoItemFormatingType.Double,
				CustomAssetID = assetId
			};
		}
	}

	internal class LotSizeVolumeFeeCalculator : FeeCalculator
	{
		public LotSizeVolumeFeeCalculator(FeeCalculationSettings settings) : base(settings)
		{
		}

		public override double CalculateFee(double quantity, PositionImpactType impactType, double price)
		{
			// E.g. FeeValue 0.5 and quantity 10 give -5.
			return -this.settings.FeeValue * quantity;
		}

		public override AdditionalInfoItem GetAdditionalInfo(string assetId)
		{
			return new AdditionalInfoItem
			{
				GroupInfo = FeeGroup,
				Id = FeeId,
				NameKey = loc.key(VolumeFeeKey),
				DataType = ComparingType.Double,
				Value = -this.settings.FeeValue,
				FormatingType = AdditionalInfoItemFormatingType.Double,
				CustomAssetID = assetId
			};
		}
	}

	internal class LotSizeTurnoverFeeCalculator : LotSizeVolumeFeeCalculator
	{
		public LotSizeTurnoverFeeCalculator(FeeCalculationSettings settings) : base(settings)
		{
		}

		public override double CalculateFee(double quantity, PositionImpactType impactType, double price)
		{
			if (impactType == PositionImpactType.Close)
				return 0;

			return base.CalculateFee(quantity, impactType, price);
		}

		public override AdditionalInfoItem GetAdditionalInfo(string assetId)
		{
			return new AdditionalInfoItem
			{
				GroupInfo = FeeGroup,
				Id = FeeId,
				NameKey = loc.key(TurnoverFeeKey),
				DataType = ComparingType.Double,
				Value = -this.settings.FeeValue,
				FormatingType = AdditionalInfoItemFormatingType.Double,
				CustomAssetID = assetId
			};
		}
	}

	internal class PercentVolumeFeeCalculator : FeeCalculator
	{
		public PercentVolumeFeeCalculator(FeeCalculationSettings settings) : base(settings)
		{
		}

		public override double CalculateFee(double quantity, PositionImpactType impactType, double price)
		{
			// E.g. FeeValue 0.1 (percent), quantity 100 and price 50 give -0.1*100*50/100 = -5.
			return -this.settings.FeeValue * quantity * price / 100;
		}

		public override AdditionalInfoItem GetAdditionalInfo(string assetId)
		{
			// The value is shown with percent formatting, and no CustomAssetID is set.
			return new AdditionalInfoItem
			{
				GroupInfo = FeeGroup,
				Id = FeeId,
				NameKey = loc.key(VolumeFeeKey),
				DataType = ComparingType.Double,
				Value = -this.settings.FeeValue,
				FormatingType = AdditionalInfoItemFormatingType.Percent
			};
		}
	}

	internal class PercentTurnoverFeeCalculator : PercentVolumeFeeCalculator
	{
		public PercentTurnoverFeeCalculator(FeeCalculationSettings settings) : base(settings)
		{
		}

		public override double CalculateFee(double quantity, PositionImpactType impactType, double price)
		{
			// Only closing trades are free; any other impact type pays the percent volume fee.
			if (impactType == PositionImpactType.Close)
				return 0;

			return base.CalculateFee(quantity, impactType, price);
		}

		public override AdditionalInfoItem GetAdditionalInfo(string assetId)
		{
			return new AdditionalInfoItem
			{
				GroupInfo = FeeGroup,
				Id = FeeId,
				NameKey = loc.key(TurnoverFeeKey),
				DataType = ComparingType.Double,
				Value = -this.settings.FeeValue,
				FormatingType = AdditionalInfoItemFormatingType.Percent
			};
		}
	}
}
