/*
 * Refreshes the vendor's account message on a timer: setting Enable starts a Timer that calls
 * OnRequestAccountDetails every second after a 5 s delay. Each tick reads balance figures through
 * helper.GetPageValue, with GetNormalizedValue converting the page text to the current culture.
 * Every fifth tick it also builds a report for the current trading day to total profit/loss and
 * count rows. It then pushes the message through vendor.PushMessage. Ticks share two fields: the
 * requestInProgress guard and profitLostCounter.
 */
using System;
using System.Linq;
using Com.Lmax.Api;
using Com.Lmax.Api.OrderBook;
using Com.Lmax.Api.Order;
using Com.Lmax.Api.Position;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using System.Linq.Expressions;
using System.Threading;
using System.Text.RegularExpressions;

namespace LMAXVendor
{
	internal class AccountMessageGenerator
	{
		private const string takeProfitPostfix = "^@^";
		private const string stopLossPostfix = "_@_";
		/// <summary>
		/// Each label is both the key passed to helper.GetPageValue and the Id of the matching
		/// AccountAdditionalInfo item; cashBalanceLabel is also the first argument of every
		/// GetPageValue call.
		/// </summary>
		private const string cashBalanceLabel = "Balance";
		private const string accountValueLabel = "Account Value";
		private const string availableFundsLabel = "Available Funds";
		private const string initialMarginLabel = "Initial Margin";
		private const string profitLostLabel = "Profit/Lost";
		private const string nopsLabel = "NoPs";
		private bool enable;
		private Timer requestTimer;
		/// <summary>
		/// Set while a callback runs, so a timer callback that overlaps a running one returns at
		/// once instead of updating the message twice.
		/// </summary>
		private bool requestInProgress;

		private readonly LmaxClient client;
		private readonly LmaxModule module;
		private readonly LMAXVendor vendor;
		private readonly string vendorName;
		private readonly LmaxHelper helper;
		private readonly Regex regex;
		/// <summary>
		/// Starts at 5 so the very first tick computes profit/loss; after that it runs on every
		/// fifth tick.
		/// </summary>
		private int profitLostCounter;

		internal AccountMessageGenerator(LmaxClient client, LmaxHelper helper, LmaxModule moduleType, LMAXVendor vendor, string vendorName)
		{
			this.client = client;
			this.module = moduleType;
			this.vendor = vendor;
			this.vendorName = vendorName;
			this.helper = helper;
			this.regex = new Regex(MessageBuilder.DigitOrComa);
			this.profitLostCounter = 5;
		}

		internal bool Enable
		{
			get { return enable; }
			// Assigning the current value again does nothing. Enabling creates a timer only if
			// none exists (first tick after 5000 ms, then every 1000 ms). Disabling stops it with
			// -1 periods, disposes it and clears the field, so a later enable starts fresh.
			set
			{
				if (enable == value) return;

				enable = value;
				if (enable)
				{
					if (requestTimer == null)
					{
						requestTimer = new Timer(OnRequestAccountDetails);
						requestTimer.Change(5000, 1000);
					}
				}
				else
				{
					if (requestTimer != null)
					{
						requestTimer.Change(-1, -1);
						requestTimer.Dispose();
						requestTimer = null;
					}
				}
			}
		}

		private void OnRequestAccountDetails(object state)
		{
			if (requestInProgress) return;
			requestInProgress = true;

			try
			{
				// With no message there is nothing to fill, so the tick ends; the finally block
				// still clears the guard.
				var message = vendor.AccountMessage;
				if (message == null) return;

				AdditionalInfoItem info = null;

				// This block has its own try, so a failure reading the balance page still lets the
				// profit/loss block and the push run.
				try
				{
					message.Balance = helper.GetPageValue<double>(cashBalanceLabel, cashBalanceLabel, GetNormalizedValue);
					info = message.AccountAdditionalInfo.FirstOrDefault(item => item.Id == availableFundsLabel);
					if (info != null)
					{
						info.Value = helper.GetPageValue<double>(cashBalanceLabel, availableFundsLabel, GetNormalizedValue);
					}
					info = message.AccountAdditionalInfo.FirstOrDefault(item => item.Id == initialMarginLabel);
					if (info != null)
					{
						info.Value = helper.GetPageValue<double>(cashBalanceLabel, initialMarginLabel, GetNormalizedValue);
					}
					info = message.AccountAdditionalInfo.FirstOrDefault(item => item.Id == accountValueLabel);
					if (info != null)
					{
						info.Value = helper.GetPageValue<double>(cashBalanceLabel, accountValueLabel, GetNormalizedValue);
					}
				}
				catch (Exception exception)
				{
					Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, null);
				}

				// The counter is post-incremented, so after a reset to 0 the ticks see 0, 1, 2 and
				// 3 and skip. The tick that sees 4 runs, which is once per five ticks, about every
				// 5 s.
				if (profitLostCounter++ >= 4)
				{
					profitLostCounter = 0;
					double sum = 0;
					int rows = 0;
					try
					{
						var serverTime = Core.Instance.TimeUtils.DateTimeUtcNow;
						// The window runs from the last 22:00 UTC to 21:59:59.999 of the next day, e.g. now
						// 2 Mar 10:00 gives 1 Mar 22:00 to 2 Mar 21:59:59.999.
						var tradingDay = serverTime.AddHours(2);
						// Example: 1 Mar 23:00 UTC shifts to 2 Mar 01:00, so the window is 1 Mar
						// 22:00 to 2 Mar 21:59:59.999; the two-hour shift moves the day boundary
						// to 22:00 UTC.
						var previusClose = new DateTime(tradingDay.Year, tradingDay.Month, tradingDay.Day).AddDays(-1).AddHours(22);
						var close = new DateTime(tradingDay.Year, tradingDay.Month, tradingDay.Day).AddHours(22).AddMilliseconds(-1);
						var reportType = Core.Instance.ReportTypes.FirstOrDefault(rep => rep.Id == 3);
						// Returning here also skips PushMessage for this tick.
						if (reportType == null) return;
						reportType.Settings.GetItemByName("From").Value = previusClose;
						reportType.Settings.GetItemByName("To").Value = close;
						var report = MessageBuilder.Build(new ReportRequestParameters { ReportType = reportType }, client, module, helper, vendorName);

						if (report.Rows.Count > 0)
						{
							foreach (var row in report.Rows)
							{
								// Takes signed values, so losses cancel gains.
								sum += (double)row.Cells[3].Value;
							}
							rows = report.Rows.Count;
						}
					}
					catch (Exception exception)
					{
						Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, null);
					}

					// If building or reading the report throws, rows stays 0 and sum keeps
					// whatever was added before the exception; both are still written.
					info = message.AccountAdditionalInfo.FirstOrDefault(item => item.Id == profitLostLabel);
					if (info != null)
					{
						info.Value = sum;
					}

					info = message.AccountAdditionalInfo.FirstOrDefault(item => item.Id == nopsLabel);
					if (info != null)
					{
						info.Value = rows;
					}
				}

				vendor.PushMessage(message);
			}
			catch (Exception exception)
			{
				Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, null);
			}
			finally
			{
				requestInProgress = false;
			}
		}

		/// <summary>
		/// Keeps only the regex match, or the whole text when there is none. It then maps
		/// page-culture separators to current-culture ones through the MessageBuilder placeholder
		/// tokens. Example: page "1.234,5" with current group "," and decimal "." gives "1,234.5".
		/// The placeholders stop the swap from merging both separators, provided they differ from
		/// each other and from the separators.
		/// </summary>
		private string GetNormalizedValue(string value)
		{
			var valueToConvert = value;

			Match match = regex.Match(value);

			if (match.Success)
			{
				valueToConvert = match.Value;
			}

			valueToConvert = valueToConvert.Replace(helper.PageCultureInfo.NumberFormat.NumberGroupSeparator, MessageBuilder.NumSeparator)
								 .Replace(helper.PageCultureInfo.NumberFormat.NumberDecimalSeparator, MessageBuilder.DledDecSeparator)
								 .Replace(MessageBuilder.NumSeparator, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator)
								 .Replace(MessageBuilder.DledDecSeparator, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator);

			return valueToConvert;
		}
	}
}
