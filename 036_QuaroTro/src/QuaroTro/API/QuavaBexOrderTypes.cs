/*
 * Subclasses platform order types to adapt their settings lists. Opening types express SL/TP
 * prices as offsets and append a Comment item, and the limit type also appends a Post-Only toggle.
 * Stop-loss and take-profit variants are marked close-only and report fixed labels as both Id and
 * Name. QuavaBexOrderSettings holds the shared append helpers and the item names.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace QuaroTro.API
{
	/// <summary>
	/// Limit type. After the base settings it adds a Post-Only toggle, off by default, and an empty
	/// Comment field.
	/// </summary>
	internal class QuavaBexLimitOrderType : LimitOrderType
	{
		public QuavaBexLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
			this.SLTPPriceMeasurement = PriceMeasurement.Offset;
		}

		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			IList<SettingItem> orderSettings = base.GetOrderSettings(parameters, formatSettings);
			// Post-Only is appended before Comment, so it precedes it in the list, and both go
			// into group 0.
			QuavaBexOrderSettings.AddPostOnly(orderSettings, false, 0);
			QuavaBexOrderSettings.AddComment(orderSettings, null, 0);
			return orderSettings;
		}
	}

	/// <summary>
	/// Market type. It uses offset SL/TP like the limit type but adds only Comment, with no
	/// Post-Only.
	/// </summary>
	internal class QuavaBexMarketOrderType : MarketOrderType
	{
		public QuavaBexMarketOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
			this.SLTPPriceMeasurement = PriceMeasurement.Offset;
		}

		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			IList<SettingItem> orderSettings = base.GetOrderSettings(parameters, formatSettings);
			QuavaBexOrderSettings.AddComment(orderSettings, null, 0);
			return orderSettings;
		}
	}

	/// <summary>
	/// The name constants are the names given to the appended items, so any lookup of these
	/// settings must use the same strings.
	/// </summary>
	internal class QuavaBexOrderSettings
	{
		internal const string PostOnlyName = "Post-Only";
		internal const string CommentName = "Comment";

		/// <summary>
		/// A null comment becomes an empty string, so the item never holds null. The item is always
		/// appended, so calling this twice on one list yields two Comment items.
		/// </summary>
		internal static void AddComment(IList<SettingItem> settings, string comment = null, int groupId = 0)
		{
			IList<SettingItem> list = settings;
			SettingItemString val = new SettingItemString(CommentName, comment ?? string.Empty, groupId);
			val.Text = loc._(CommentName);
			list.Add(val);
		}

		/// <summary>
		/// Appends a boolean item with the given default. Like AddComment, it does not check for an
		/// existing item of the same name.
		/// </summary>
		internal static void AddPostOnly(IList<SettingItem> settings, bool postOnly = false, int groupId = 0)
		{
			settings.Add(new SettingItemBoolean(PostOnlyName, postOnly, groupId));
		}
	}

	/// <summary>
	/// Stop-limit type with offset SL/TP and a Comment item.
	/// </summary>
	internal class QuavaBexStopLimitOrderType : StopLimitOrderType
	{
		public QuavaBexStopLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
			this.SLTPPriceMeasurement = PriceMeasurement.Offset;
		}

		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			IList<SettingItem> orderSettings = base.GetOrderSettings(parameters, formatSettings);
			QuavaBexOrderSettings.AddComment(orderSettings, null, 0);
			return orderSettings;
		}
	}

	/// <summary>
	/// Close-only stop variant. Unlike QuavaBexStopOrderType, it keeps the base settings list and
	/// the base SL/TP measurement, and the fixed label is its only difference from the stop-loss
	/// type.
	/// </summary>
	internal class QuavaBexStopLossLimitOrderType : StopOrderType
	{
		internal const string StopLossLimitName = "Stop loss limit";

		public override string Id => StopLossLimitName;
		public override string Name => StopLossLimitName;

		public QuavaBexStopLossLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
			this.Usage = OrderTypeUsage.CloseOrder;
		}
	}

	internal class QuavaBexStopLossOrderType : StopOrderType
	{
		internal const string StopLossName = "Stop loss";

		public override string Id => StopLossName;
		public override string Name => StopLossName;

		public QuavaBexStopLossOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
			this.Usage = OrderTypeUsage.CloseOrder;
		}
	}

	/// <summary>
	/// Plain stop type with offset SL/TP and a Comment item.
	/// </summary>
	internal class QuavaBexStopOrderType : StopOrderType
	{
		public QuavaBexStopOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
			this.SLTPPriceMeasurement = PriceMeasurement.Offset;
		}

		public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
		{
			IList<SettingItem> orderSettings = base.GetOrderSettings(parameters, formatSettings);
			QuavaBexOrderSettings.AddComment(orderSettings, null, 0);
			return orderSettings;
		}
	}

	/// <summary>
	/// Close-only take-profit built on LimitOrderType. It inherits the base limit settings without
	/// adding Comment or Post-Only.
	/// </summary>
	internal class QuavaBexTakeProfitLimitOrderType : LimitOrderType
	{
		internal const string TakeProfitLimitName = "Take profit limit";

		public override string Id => TakeProfitLimitName;
		public override string Name => TakeProfitLimitName;

		public QuavaBexTakeProfitLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
			this.Usage = OrderTypeUsage.CloseOrder;
		}
	}

	/// <summary>
	/// Differs from the take-profit-limit type only in its label.
	/// </summary>
	internal class QuavaBexTakeProfitOrderType : LimitOrderType
	{
		internal const string TakeProfitName = "Take profit";

		public override string Id => TakeProfitName;
		public override string Name => TakeProfitName;

		public QuavaBexTakeProfitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
		{
			this.Usage = OrderTypeUsage.CloseOrder;
		}
	}
}
