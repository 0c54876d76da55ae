/*
 * Represents one strike row of an option desk table, with call columns on the left, the strike at
 * index 31 in the middle, and put columns mirrored on the right. GetCellValue turns a column index
 * into a raw value plus a display string; whenever data is missing the raw value is NaN or a
 * default and the string is empty. Subscribe attaches handlers to the put, call and underlier
 * symbols. Those handlers either refresh the row at once or only set flags, and they set
 * NeedRecalculateGreeks so that the next Tick recomputes IV and greeks. Paper quantities arrive
 * through UpdateData, and Dispose detaches every handler before disposing the base item.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OptionAnalyticsPanel.Business;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Table;
using static TradingPlatform.BusinessLayer.loc;

namespace OptionAnalyticsPanel
{
	internal class OptionDeskVerticalTableItem : TableItem
	{
		/// <summary>
		/// One static list shared by every row. Each entry's position is the column index handled
		/// by GetCellValue, so inserting, removing or reordering an entry shifts every later case
		/// and STRIKES_COLUMN_INDEX with it. Only bid, bid size, ask, ask size, last, paper, IV and
		/// the strike start visible. The put block lists the same fields as the call block in
		/// reverse order, so both sides read outward from the strike column.
		/// </summary>
		private static readonly List<TableColumnDefinition> columnsDefinition = new List<TableColumnDefinition>
		{
			// Calls
			new TableColumnDefinition(key("Call Positions"), TableComparingType.Double, 70, true)         // 0
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Bid"), TableComparingType.Double, 70, true)               // 1
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Call Bid size"), TableComparingType.Double, 70, true)          // 2
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Call Ask"), TableComparingType.Double, 70, true)               // 3
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Call Ask size"), TableComparingType.Double, 70, true)          // 4
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Call Last"), TableComparingType.Double, 70, true)              // 5
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Call Last size"), TableComparingType.Double, 70, true)         // 6
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Last date/time"), TableComparingType.DateTime, 70, true)  // 7
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Paper"), TableComparingType.Double, 70, true)             // 8
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Call IV"), TableComparingType.Double, 70, true)                // 9
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Call Delta"), TableComparingType.Double, 70, true)             // 10
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Gamma"), TableComparingType.Double, 70, true)             // 11
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Theta"), TableComparingType.Double, 70, true)             // 12
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Vega"), TableComparingType.Double, 70, true)              // 13
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Rho"), TableComparingType.Double, 70, true)               // 14
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Volume"), TableComparingType.Double, 70, true)            // 15
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Trades"), TableComparingType.Double, 70, true)            // 16
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Monetary value(Last)"), TableComparingType.Double, 70, true)// 17
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Monetary value(Bid)"), TableComparingType.Double, 70, true) // 18
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Monetary value(Ask)"), TableComparingType.Double, 70, true) // 19
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Change"), TableComparingType.Double, 70, true)            // 20
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Change, %"), TableComparingType.Double, 70, true)         // 21
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Open"), TableComparingType.Double, 70, true)              // 22
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call High"), TableComparingType.Double, 70, true)              // 23
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Low"), TableComparingType.Double, 70, true)               // 24
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Prev. close"), TableComparingType.Double, 70, true)       // 25
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Prev. settlement"), TableComparingType.Double, 70, true)  // 26
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Open interest"), TableComparingType.Double, 70, true)     // 27
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			//ratios
			new TableColumnDefinition(key("Call Call/Put OI Ratio"), TableComparingType.Double, 70, true)     // 28
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call Call/Put Volume Ratio"), TableComparingType.Double, 70, true)     // 29
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Call OV Ratio %"), TableComparingType.Double, 70, true)     // 30
			{
				HeaderToolTip = key(""),
				Visible = false,
			},

			//Strike Price
			new TableColumnDefinition(key("Strike"), TableComparingType.Double, 70, true) // 31 index is important
			{
				HeaderToolTip = key(""),
				Visible = true
			},

			//Puts
			new TableColumnDefinition(key("Put OV Ratio %"), TableComparingType.Double, 70, true)         // 32
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Put/Call Volume Ratio"), TableComparingType.Double, 70, true)         // 33
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Put/Call OI Ratio"), TableComparingType.Double, 70, true)         // 34
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Open interest"), TableComparingType.Double, 70, true)      // 35
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Prev. settlement"), TableComparingType.Double, 70, true)   // 36
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Prev. close"), TableComparingType.Double, 70, true)        // 37
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Low"), TableComparingType.Double, 70, true)                // 38
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put High"), TableComparingType.Double, 70, true)               // 39
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Open"), TableComparingType.Double, 70, true)                // 40
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Change, %"), TableComparingType.Double, 70, true)          // 41
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Change"), TableComparingType.Double, 70, true)             // 42
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Monetary value(Ask)"), TableComparingType.Double, 70, true) // 43
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Monetary value(Bid)"), TableComparingType.Double, 70, true) // 44
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Monetary value(Last)"), TableComparingType.Double, 70, true)// 45
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Trades"), TableComparingType.Double, 70, true)               // 46
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Volume"), TableComparingType.Double, 70, true)              // 47
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Rho"), TableComparingType.Double, 70, true)                 // 48
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Vega"), TableComparingType.Double, 70, true)                // 49
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Theta"), TableComparingType.Double, 70, true)               // 50
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Gamma"), TableComparingType.Double, 70, true)               // 51
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Delta"), TableComparingType.Double, 70, true)               // 52
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put IV"), TableComparingType.Double, 70, true)                  // 53
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Put Paper"), TableComparingType.Double, 70, true)               // 54
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Put Last date/time"), TableComparingType.DateTime, 70, true)    // 55
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Last size"), TableComparingType.Double, 70, true)           // 56
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Put Last"), TableComparingType.Double, 70, true)                // 57
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Put Ask size"), TableComparingType.Double, 70, true)            // 58
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Put Ask"), TableComparingType.Double, 70, true)                 // 59
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Put Bid size"), TableComparingType.Double, 70, true)            // 60
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Put Bid"), TableComparingType.Double, 70, true)                 // 61
			{
				HeaderToolTip = key(""),
				Visible = true,
			},
			new TableColumnDefinition(key("Put Positions"), TableComparingType.Double, 70, true)           // 62
			{
				HeaderToolTip = key(""),
				Visible = false,
			},
			new TableColumnDefinition(key("Group"), TableComparingType.String, 70, true)                   // 63
			{
				HeaderToolTip = key(""),
				Visible = false,
				Hidden = true
			}
		};

		/// <summary>
		/// Must equal the position of the "Strike" entry in columnsDefinition. Entries 0 to 30 hold
		/// the 31 call columns, so the strike lands at 31, followed by the 31 put columns (32 to
		/// 62) and the hidden group column (63).
		/// </summary>
		internal const int STRIKES_COLUMN_INDEX = 31;

		/// <summary>
		/// Stored separately from PutSymbol, CallSymbol and Underlier; nothing in this class
		/// assigns it, so its value comes only from whoever sets CurrentSymbol.
		/// </summary>
		private Symbol dragDropSymbol;
		public override Symbol CurrentSymbol
		{
			get => dragDropSymbol;
			set => dragDropSymbol = value;
		}

		/// <summary>
		/// Backing fields, so that the CallPaper and PutPaper setters can refresh the row on every
		/// assignment.
		/// </summary>
		private double callPaper;
		private double putPaper;

		/// <summary>
		/// Set by every market data handler and cleared only inside Tick, so greeks are never
		/// recomputed between ticks, however many updates arrive.
		/// </summary>
		public bool NeedRecalculateGreeks;
		/// <summary>
		/// Model, IV price type and rate of the last recalculation; Tick recalculates when they
		/// change.
		/// </summary>
		private (PriceModel, OptionPriceType, double) greeksInputs;

		/// <summary>
		/// Descriptive fields filled in by the creator of the row; SerieName and ExpirationDate
		/// feed the group column and StrikePrice the strike column.
		/// </summary>
		public OptionDeskVerticalItemType ItemType { get; set; }
		public Symbol Underlier { get; set; }
		public double StrikePrice { get; set; }
		public DateTime ExpirationDate { get; set; }
		public string SerieId { get; set; }
		public string SerieName { get; set; }

		/// <summary>
		/// NaN here means "not computed yet" or "not computable". GetCellValue shows an empty cell
		/// for it, and Tick resets these values to NaN whenever the model refuses the leg.
		/// </summary>
		public double PutIV { get; set; } = double.NaN;
		public double PutDelta { get; set; } = double.NaN;
		public double PutGamma { get; set; } = double.NaN;
		public double PutTheta { get; set; } = double.NaN;
		public double PutVega { get; set; } = double.NaN;
		public double PutRho { get; set; } = double.NaN;
		
		/// <summary>
		/// Unlike the greeks this starts at 0, not NaN, so a row with a put symbol shows a
		/// formatted zero position rather than an empty cell until a real quantity is set.
		/// </summary>
		public double PutRealPosQnt { get; set; }
		public double CallIV { get; set; } = double.NaN;
		public double CallDelta { get; set; } = double.NaN;
		public double CallGamma { get; set; } = double.NaN;
		public double CallTheta { get; set; } = double.NaN;
		public double CallVega { get; set; } = double.NaN;
		public double CallRho { get; set; } = double.NaN;
		
		public double CallRealPosQnt { get; set; }
		public double PutOIPrev { get; set; } = double.NaN;
		public double CallOIPrev { get; set; } = double.NaN;
		
		/// <summary>
		/// The setter calls OnUpdate on every assignment, including one that stores the same value
		/// again.
		/// </summary>
		public double CallPaper
		{
			get => callPaper;
			set
			{
				callPaper = value;
				OnUpdate();
			}
		}
		public double PutPaper
		{
			get => putPaper;
			set
			{
				putPaper = value;
				OnUpdate();
			}
		}
		public Symbol PutSymbol { get; set; }
		public Symbol CallSymbol { get; set; }

		/// <summary>
		/// Routes a paper quantity to the leg whose symbol matches the request by Symbol.Equals.
		/// The two checks are independent, so a request matching neither leg changes nothing.
		/// </summary>
		internal void UpdateData(PaperModifyRequest obj)
		{
			if (obj.Symbol.Equals(PutSymbol))
			{
				PutPaper = obj.Quantity;
			}

			if (obj.Symbol.Equals(CallSymbol))
			{
				CallPaper = obj.Quantity;
			}
		}

		public OptionDeskVerticalTableItem() { }

		public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

		/// <summary>
		/// Each case fills objectValue and, where a specific format applies, stringValue. When
		/// there is no data, most cases store double.NaN so the column still has a numeric value to
		/// compare. Cases that leave stringValue null are finished by the fallback after the
		/// switch, and only when RequireFormattedValue is true. The showUnit argument is not read
		/// by any case.
		/// </summary>
		public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
		{
			string stringValue = null;
			object objectValue = null;

			switch (columnIndex)
			{
				// The position column checks CallRealPosQnt for NaN but needs CallSymbol only for
				// its quantity formatting.
				case 0: //Calls position
					if (CallSymbol != null && !double.IsNaN(CallRealPosQnt))
					{
						objectValue = CallRealPosQnt;
						stringValue = CallSymbol.FormatQuantity(CallRealPosQnt);
					}
					else
						objectValue = double.NaN;
					break;
				case 1: //Call bid
					if (CallSymbol != null && !double.IsNaN(CallSymbol.Bid))
					{
						objectValue = CallSymbol.Bid;
						stringValue = CallSymbol.FormatPrice(CallSymbol.Bid);
					}
					else
						objectValue = double.NaN;
					break;
				case 2: //Call bidSize
					if (CallSymbol != null && !double.IsNaN(CallSymbol.BidSize))
					{
						objectValue = CallSymbol.BidSize;
						stringValue = CallSymbol.FormatQuantity(CallSymbol.BidSize);
					}
					else
						objectValue = double.NaN;
					break;
				case 3: //Call ask
					if (CallSymbol != null && !double.IsNaN(CallSymbol.Ask))
					{
						objectValue = CallSymbol.Ask;
						stringValue = CallSymbol.FormatPrice(CallSymbol.Ask);
					}
					else
						objectValue = double.NaN;
					break;
				case 4: //Call askSize
					if (CallSymbol != null && !double.IsNaN(CallSymbol.AskSize))
					{
						objectValue = CallSymbol.AskSize;
						stringValue = CallSymbol.FormatQuantity(CallSymbol.AskSize);
					}
					else
						objectValue = double.NaN;
					break;
				case 5: //Call last
					if (CallSymbol != null && !double.IsNaN(CallSymbol.Last))
					{
						objectValue = CallSymbol.Last;
						stringValue = CallSymbol.FormatPrice(CallSymbol.Last);
					}
					else
						objectValue = double.NaN;
					break;
				case 6: //Call lastSize
					if (CallSymbol != null && !double.IsNaN(CallSymbol.LastSize))
					{
						objectValue = CallSymbol.LastSize;
						stringValue = CallSymbol.FormatQuantity(CallSymbol.LastSize);
					}
					else
						objectValue = double.NaN;
					break;
				case 7: //Call last date time
					// A default DateTime stands for "no last trade". The else branch still returns
					// a DateTime with an empty string, so column 7 keeps a DateTime value matching
					// its DateTime comparing type.
					if (CallSymbol != null && CallSymbol.LastDateTime != default)
					{
						objectValue = CallSymbol.LastDateTime;
						// LastDateTime is treated as UTC and shown in the platform's selected time
						// zone.
						stringValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(CallSymbol.LastDateTime).ToString();
					}
					else
						(objectValue, stringValue) = (CallSymbol?.LastDateTime ?? default(DateTime), string.Empty);
					break;
				// No string is set here, so the fallback after the switch formats the paper value;
				// it checks IsNanOrDefault first and leaves the cell empty when that check is
				// true.
				case 8: //Call paper
					objectValue = CallPaper;
					break;
				case 9: //Call IV
					if (CallSymbol != null && !double.IsNaN(CallIV))
					{
						objectValue = CallIV;
						// IV is stored as a fraction and shown as a percentage: 0.25 is multiplied
						// to 25 before Format(2) and the "%" suffix.
						stringValue = (100 * CallIV).Format(2) + "%";
					}
					else
						objectValue = double.NaN;
					break;
				case 10: //Call delta
					if (CallSymbol != null && !double.IsNaN(CallDelta))
					{
						objectValue = CallDelta;

						// Every greek on both sides uses the same OptionAnalyticsUtils.FormatGreek
						// formatting, unlike the symbol-based formatting used for prices and
						// quantities.
						stringValue = OptionAnalyticsUtils.FormatGreek(CallDelta);
					}

					else
						objectValue = double.NaN;
					break;
				case 11: //Call gamma
					if (CallSymbol != null && !double.IsNaN(CallGamma))
					{
						objectValue = CallGamma;

						stringValue = OptionAnalyticsUtils.FormatGreek(CallGamma);
					}

					else
						objectValue = double.NaN;
					break;
				case 12: //Call theta
					if (CallSymbol != null && !double.IsNaN(CallTheta))
					{
						objectValue = CallTheta;

						stringValue = OptionAnalyticsUtils.FormatGreek(CallTheta);
					}

					else
						objectValue = double.NaN;
					break;
				case 13: //Call vega
					if (CallSymbol != null && !double.IsNaN(CallVega))
					{
						objectValue = CallVega;

						stringValue = OptionAnalyticsUtils.FormatGreek(CallVega);
					}

					else
						objectValue = double.NaN;
					break;
				case 14: //Call Rho
					if (CallSymbol != null && !double.IsNaN(CallRho))
					{
						objectValue = CallRho;

						stringValue = OptionAnalyticsUtils.FormatGreek(CallRho);
					}

					else
						objectValue = double.NaN;
					break;
				case 15: //Call volume
					if (CallSymbol != null && !double.IsNaN(CallSymbol.Volume))
					{
						objectValue = CallSymbol.Volume;
						stringValue = CallSymbol.FormatQuantity(CallSymbol.Volume);
					}
					else
						objectValue = double.NaN;
					break;
				case 16: //Call trades
					// Trades are tested against zero rather than NaN, so a symbol with no trades
					// shows an empty cell with a NaN value.
					if (CallSymbol != null && CallSymbol.Trades != 0)
					{
						objectValue = CallSymbol.Trades;
						stringValue = (CallSymbol.Trades).ToString();
					}
					else
						objectValue = double.NaN;
					break;
				case 17: //Call monetary value(Last)
					if (CallSymbol != null && !double.IsNaN(CallSymbol.Last))
					{
						// Columns 17 to 19 and 43 to 45 use the same conversion, fed with last,
						// bid or ask respectively; the result may itself be NaN when no tick line
						// is found, and it is still formatted as the cell string.
						var cost = CalculateMonetaryValue(CallSymbol.Last, CallSymbol);

						objectValue = cost;
						stringValue = cost.Format(2);
					}
					else
						objectValue = double.NaN;
					break;
				case 18: //Call monetary value(Bid)
					if (CallSymbol != null && !double.IsNaN(CallSymbol.Bid))
					{
						var cost = CalculateMonetaryValue(CallSymbol.Bid, CallSymbol);

						objectValue = cost;
						stringValue = cost.Format(2);
					}
					else
						objectValue = double.NaN;
					break;
				case 19: //Call monetary value(Ask)
					if (CallSymbol != null && !double.IsNaN(CallSymbol.Ask))
					{
						var cost = CalculateMonetaryValue(CallSymbol.Ask, CallSymbol);

						objectValue = cost;
						stringValue = cost.Format(2);
					}
					else
						objectValue = double.NaN;
					break;
				case 20: //Call change
					if (CallSymbol != null && !double.IsNaN(CallSymbol.Change))
					{
						objectValue = CallSymbol.Change;
						stringValue = CallSymbol.FormatPrice(CallSymbol.Change);
					}
					break;
				case 21: //Call % change
					if (CallSymbol != null && !double.IsNaN(CallSymbol.ChangePercentage))
					{
						objectValue = CallSymbol.ChangePercentage;
						stringValue = CallSymbol.ChangePercentage.Format(2);
					}
					break;
				case 22: //Call open
					if (CallSymbol != null && !double.IsNaN(CallSymbol.Open))
					{
						objectValue = CallSymbol.Open;
						stringValue = CallSymbol.FormatPrice(CallSymbol.Open);
					}
					else
						objectValue = double.NaN;
					break;
				case 23: //Call high
					if (CallSymbol != null && !double.IsNaN(CallSymbol.High))
					{
						objectValue = CallSymbol.High;
						stringValue = CallSymbol.FormatPrice(CallSymbol.High);
					}
					else
						objectValue = double.NaN;
					break;
				case 24: //Call low
					if (CallSymbol != null && !double.IsNaN(CallSymbol.Low))
					{
						objectValue = CallSymbol.Low;
						stringValue = CallSymbol.FormatPrice(CallSymbol.Low);
					}
					else
						objectValue = double.NaN;
					break;
				case 25:
					if (CallSymbol != null && !double.IsNaN(CallSymbol.PrevClose))
					{
						objectValue = CallSymbol.PrevClose;
						stringValue = CallSymbol.FormatPrice(CallSymbol.PrevClose);
					}
					else
						objectValue = double.NaN;
					break;
				case 26:
					if (CallSymbol != null && !double.IsNaN(CallSymbol.PrevSettlement))
					{
						objectValue = CallSymbol.PrevSettlement;
						stringValue = CallSymbol.FormatPrice(CallSymbol.PrevSettlement);
					}
					else
						objectValue = double.NaN;
					break;
				case 27:
					if (CallSymbol != null && !double.IsNaN(CallSymbol.OpenInterest))
					{
						objectValue = CallSymbol.OpenInterest;
						stringValue = CallSymbol.FormatQuantity(CallSymbol.OpenInterest);
					}
					else
						objectValue = double.NaN;
					break;
				// Call/Put OI Ratio
				case 28:
					{
						// Passing true gives call open interest divided by put open interest. For
						// example, 300 call OI against 200 put OI gives 1.5, which "N2" shows as
						// "1.50".
						var ratio = CalcPutCallRatioByOpenInterest(true);
						if (!double.IsNaN(ratio))
						{
							objectValue = ratio;
							stringValue = ratio.ToString("N2");
						}
						else
							objectValue = double.NaN;
						break;
					}
				// Call/Put Volume ratio
				case 29:
				{
					// Passing true gives call volume over put volume; a zero put volume makes the
					// helper return NaN and the cell empty.
					var ratio = CalcPutCallRatioByVolume(true);
					if (!double.IsNaN(ratio))
					{
						objectValue = ratio;
						stringValue = ratio.ToString("N2");
					}
					else
						objectValue = double.NaN;
					break;
				}
				// OV ratio for Call
				case 30:
				{
					// The call side of the OV ratio; column 32 applies the same helper to the put
					// symbol.
					var ratio = CalcOVRatio(CallSymbol);
					if (!double.IsNaN(ratio))
					{
						objectValue = ratio;
						stringValue = ratio.ToString("N2");
					}
					else
						objectValue = double.NaN;
					break;
				}
				// Strike Price
				case 31: //Strike price
					// The strike is formatted with the underlier's price format. With no
					// underlier, stringValue stays null and the fallback after the switch formats
					// the raw double.
					objectValue = StrikePrice;
					stringValue = Underlier?.FormatPrice(StrikePrice);
					
					break;
				// OV ratio for Put
				case 32:
				{
					var ratio = CalcOVRatio(PutSymbol);
					if (!double.IsNaN(ratio))
					{
						objectValue = ratio;
						stringValue = ratio.ToString("N2");
					}
					else
						objectValue = double.NaN;
					break;
				}
				// Put/Call Volume ratio
				case 33:
				{
					// Passing false gives put volume over call volume, the mirror of column 29.
					var ratio = CalcPutCallRatioByVolume(false);
					if (!double.IsNaN(ratio))
					{
						objectValue = ratio;
						stringValue = ratio.ToString("N2");
					}
					else
						objectValue = double.NaN;
					break;
				}
				// Put/Call OI ratio
				case 34:
				{
					// Passing false gives put open interest over call open interest, the mirror of
					// column 28.
					var ratio = CalcPutCallRatioByOpenInterest(false);
					if (!double.IsNaN(ratio))
					{
						objectValue = ratio;
						stringValue = ratio.ToString("N2");
					}
					else
						objectValue = double.NaN;
					break;
				}
				// Put OI
				case 35:
					if (PutSymbol != null && !double.IsNaN(PutSymbol.OpenInterest))
					{
						objectValue = PutSymbol.OpenInterest;
						stringValue = PutSymbol.FormatQuantity(PutSymbol.OpenInterest);
					}
					else
						objectValue = double.NaN;
					break;
				case 36:
					if (PutSymbol != null && !double.IsNaN(PutSymbol.PrevSettlement))
					{
						objectValue = PutSymbol.PrevSettlement;
						stringValue = PutSymbol.FormatPrice(PutSymbol.PrevSettlement);
					}
					else
						objectValue = double.NaN;
					break;
				case 37:
					if (PutSymbol != null && !double.IsNaN(PutSymbol.PrevClose))
					{
						objectValue = PutSymbol.PrevClose;
						stringValue = PutSymbol.FormatPrice(PutSymbol.PrevClose);
					}
					else
						objectValue = double.NaN;
					break;
				case 38: //Put low
					if (PutSymbol != null && !double.IsNaN(PutSymbol.Low))
					{
						objectValue = PutSymbol.Low;
						stringValue = PutSymbol.FormatPrice(PutSymbol.Low);
					}
					else
						objectValue = double.NaN;
					break;
				case 39: //Put high
					if (PutSymbol != null && !double.IsNaN(PutSymbol.High))
					{
						objectValue = PutSymbol.High;
						stringValue = PutSymbol.FormatPrice(PutSymbol.High);
					}
					else
						objectValue = double.NaN;
					break;
				case 40:
					if (PutSymbol != null && !double.IsNaN(PutSymbol.Open))
					{
						objectValue = PutSymbol.Open;
						stringValue = PutSymbol.FormatPrice(PutSymbol.Open);
					}
					else
						objectValue = double.NaN;
					break;
				case 41: //Put % change
					if (PutSymbol != null && !double.IsNaN(PutSymbol.ChangePercentage))
					{
						objectValue = PutSymbol.ChangePercentage;
						stringValue = PutSymbol.ChangePercentage.Format(2);
					}
					else
						objectValue = double.NaN;
					break;
				case 42: //Put change
					if (PutSymbol != null && !double.IsNaN(PutSymbol.Change))
					{
						objectValue = PutSymbol.Change;
						stringValue = PutSymbol.FormatPrice(PutSymbol.Change);
					}
					else
						objectValue = double.NaN;
					break;
				case 43: //Put monetary value(Ask)
					if (PutSymbol != null && !double.IsNaN(PutSymbol.Ask))
					{
						var cost = CalculateMonetaryValue(PutSymbol.Ask, PutSymbol);

						objectValue = cost;
						stringValue = cost.Format(2);
					}
					else
						objectValue = double.NaN;
					break;
				case 44: //Put monetary value(Bid)
					if (PutSymbol != null && !double.IsNaN(PutSymbol.Bid))
					{
						var cost = CalculateMonetaryValue(PutSymbol.Bid, PutSymbol);

						objectValue = cost;
						stringValue = cost.Format(2);
					}
					else
						objectValue = double.NaN;
					break;
				case 45: //Put monetary value(Last)
					if (PutSymbol != null && !double.IsNaN(PutSymbol.Last))
					{
						var cost = CalculateMonetaryValue(PutSymbol.Last, PutSymbol);

						objectValue = cost;
						stringValue = cost.Format(2);
					}
					else
						objectValue = double.NaN;
					break;
				case 46: //Put trades
					if (PutSymbol != null && PutSymbol.Trades != 0)
					{
						objectValue = PutSymbol.Trades;
						stringValue = (PutSymbol.Trades).ToString();
					}
					else
						objectValue = double.NaN;
					break;
				case 47: //Put volume
					if (PutSymbol != null && !double.IsNaN(PutSymbol.Volume))
					{
						objectValue = PutSymbol.Volume;
						stringValue = PutSymbol.FormatQuantity(PutSymbol.Volume);
					}
					else
						objectValue = double.NaN;
					break;
				case 48: //Put Rho
					if (PutSymbol != null && !double.IsNaN(PutRho))
					{
						objectValue = PutRho;
						stringValue = OptionAnalyticsUtils.FormatGreek(PutRho);
					}
					else
						objectValue = double.NaN;
					break;
				case 49: //Put vega
					if (PutSymbol != null && !double.IsNaN(PutVega))
					{
						objectValue = PutVega;
						stringValue = OptionAnalyticsUtils.FormatGreek(PutVega);
					}
					else
						objectValue = double.NaN;
					break;
				case 50: //Put theta
					if (PutSymbol != null && !double.IsNaN(PutTheta))
					{
						objectValue = PutTheta;

						stringValue = OptionAnalyticsUtils.FormatGreek(PutTheta);
					}

					else
						objectValue = double.NaN;
					break;
				case 51: //Put Gamma
					if (PutSymbol != null && !double.IsNaN(PutGamma))
					{
						objectValue = PutGamma;

						stringValue = OptionAnalyticsUtils.FormatGreek(PutGamma);
					}

					else
						objectValue = double.NaN;
					break;
				case 52: //Put delta
					if (PutSymbol != null && !double.IsNaN(PutDelta))
					{
						objectValue = PutDelta;

						stringValue = OptionAnalyticsUtils.FormatGreek(PutDelta);
					}

					else
						objectValue = double.NaN;
					break;
				case 53: //Put IV
					if (PutSymbol != null && !double.IsNaN(PutIV))
					{
						objectValue = PutIV;
						stringValue = (100 * PutIV).Format(2) + "%";
					}
					else
						objectValue = double.NaN;
					break;
				case 54: //Put paper
					// Like column 8, this relies on the fallback after the switch for its text.
					objectValue = PutPaper;
					break;
				case 55: //Put last date time
					if (PutSymbol != null && PutSymbol.LastDateTime != default)
					{
						objectValue = PutSymbol.LastDateTime;
						stringValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(PutSymbol.LastDateTime).ToString();
					}
					else
						(objectValue, stringValue) = (PutSymbol?.LastDateTime ?? default(DateTime), string.Empty);
					break;
				case 56: //Put lastSize
					if (PutSymbol != null && !double.IsNaN(PutSymbol.LastSize))
					{
						objectValue = PutSymbol.LastSize;
						stringValue = PutSymbol.FormatQuantity(PutSymbol.LastSize);
					}
					else
						objectValue = double.NaN;
					break;
				case 57: //Put last
					if (PutSymbol != null && !double.IsNaN(PutSymbol.Last))
					{
						objectValue = PutSymbol.Last;
						stringValue = PutSymbol.FormatPrice(PutSymbol.Last);
					}
					else
						objectValue = double.NaN;
					break;
				case 58: //Put AskSize
					if (PutSymbol != null && !double.IsNaN(PutSymbol.AskSize))
					{
						objectValue = PutSymbol.AskSize;
						stringValue = PutSymbol.FormatQuantity(PutSymbol.AskSize);
					}
					else
						objectValue = double.NaN;
					break;
				case 59: //Put ask
					if (PutSymbol != null && !double.IsNaN(PutSymbol.Ask))
					{
						objectValue = PutSymbol.Ask;
						stringValue = PutSymbol.FormatPrice(PutSymbol.Ask);
					}
					else
						objectValue = double.NaN;
					break;
				case 60: //Put bidSize
					if (PutSymbol != null && !double.IsNaN(PutSymbol.BidSize))
					{
						objectValue = PutSymbol.BidSize;
						stringValue = PutSymbol.FormatQuantity(PutSymbol.BidSize);
					}
					else
						objectValue = double.NaN;
					break;
				case 61: //Put bid
					if (PutSymbol != null && !double.IsNaN(PutSymbol.Bid))
					{
						objectValue = PutSymbol.Bid;
						stringValue = PutSymbol.FormatPrice(PutSymbol.Bid);
					}
					else
						objectValue = double.NaN;
					break;
				case 62: //Put position
					if (PutSymbol != null && !double.IsNaN(PutRealPosQnt))
					{
						objectValue = PutRealPosQnt;
						stringValue = PutSymbol.FormatQuantity(PutRealPosQnt);
					}
					else
						objectValue = double.NaN;
					break;
				case 63: //Group
					{
						// The value is a string built from the series name and expiration, and the
						// fallback after the switch turns it into its own text.
						var t = OptionAnalyticsUtils.GetSortedSerieGroupName(SerieName, ExpirationDate);
						objectValue = t;
						break;
					}
			}

			// Runs only when a case left the string unset. NaN or default doubles become an empty
			// string, anything else uses ToString. A null objectValue skips this block and returns
			// a null string.
			if (RequireFormattedValue && stringValue == null && objectValue != null)
			{
				if (objectValue is double ObjValue && ObjValue.IsNanOrDefault())
					stringValue = string.Empty;
				else
					stringValue = objectValue.ToString();
			}
			return (objectValue, stringValue);
		}

		/// <summary>
		/// Attaches to whichever symbols the properties hold at the moment of the call. Unsubscribe
		/// detaches from the properties as they are then, so PutSymbol, CallSymbol and Underlier
		/// should stay the same objects between the two calls. Calling Subscribe twice attaches
		/// each handler twice, as C# events allow duplicate subscriptions.
		/// </summary>
		public void Subscribe()
		{
			if (PutSymbol != null)
			{
				PutSymbol.NewLast += PutSymbol_NewLast;
				PutSymbol.NewQuote += PutSymbol_NewQuote;
				PutSymbol.NewDayBar += PutSymbol_NewDayBar;
			}

			if (CallSymbol != null)
			{
				CallSymbol.NewLast += CallSymbol_NewLast;
				CallSymbol.NewQuote += CallSymbol_NewQuote;
				CallSymbol.NewDayBar += CallSymbol_NewDayBar; 
			}

			// The greeks also follow the underlier's price, so its updates mark them too.
			if (Underlier != null)
			{
				Underlier.NewLast += Underlier_NewLast;
				Underlier.NewQuote += Underlier_NewQuote;
			}
		}

		/// <summary>
		/// Underlier updates only set the flag; the row is redrawn when the next Tick recalculates
		/// and calls OnUpdate.
		/// </summary>
		private void Underlier_NewLast(Symbol symbol, Last last) => NeedRecalculateGreeks = true;

		private void Underlier_NewQuote(Symbol symbol, Quote quote) => NeedRecalculateGreeks = true;

		/// <summary>
		/// Day bar updates refresh the row at once through OnUpdate and also request a greek
		/// recalculation.
		/// </summary>
		private void PutSymbol_NewDayBar(Symbol symbol, DayBar dayBar)
		{
			OnUpdate();
			NeedRecalculateGreeks = true;
		}

		/// <summary>
		/// Quote updates set the inherited needCallFireUpdate flag instead of calling OnUpdate
		/// directly, in addition to requesting a greek recalculation.
		/// </summary>
		private void PutSymbol_NewQuote(Symbol symbol, Quote quote)
		{
			needCallFireUpdate = true;
			NeedRecalculateGreeks = true;
		}

		/// <summary>
		/// For the put leg a new last trade refreshes the row at once through OnUpdate.
		/// </summary>
		private void PutSymbol_NewLast(Symbol symbol, Last last)
		{
			OnUpdate();
			NeedRecalculateGreeks = true;
		}

		private void CallSymbol_NewDayBar(Symbol symbol, DayBar dayBar)
		{
			OnUpdate();
			NeedRecalculateGreeks = true;
		}

		private void CallSymbol_NewQuote(Symbol symbol, Quote quote)
		{
			needCallFireUpdate = true;
			NeedRecalculateGreeks = true;
		}

		/// <summary>
		/// For the call leg a new last trade only sets needCallFireUpdate, unlike the put leg's
		/// handler, which calls OnUpdate.
		/// </summary>
		private void CallSymbol_NewLast(Symbol symbol, Last last)
		{
			needCallFireUpdate = true;
			NeedRecalculateGreeks = true;
		}
		
		/// <summary>
		/// Each block is skipped when its property is null, so Unsubscribe can be called on a row
		/// that never subscribed; detaching a handler that was never attached has no effect on a C#
		/// event.
		/// </summary>
		public void Unsubscribe()
		{
			if (PutSymbol != null)
			{
				PutSymbol.NewLast -= PutSymbol_NewLast;
				PutSymbol.NewQuote -= PutSymbol_NewQuote;
				PutSymbol.NewDayBar -= PutSymbol_NewDayBar;
			}

			if (CallSymbol != null)
			{
				CallSymbol.NewLast -= CallSymbol_NewLast;
				CallSymbol.NewQuote -= CallSymbol_NewQuote;
				CallSymbol.NewDayBar -= CallSymbol_NewDayBar;
			}

			if (Underlier != null)
			{
				Underlier.NewLast -= Underlier_NewLast;
				Underlier.NewQuote -= Underlier_NewQuote;
			}
		}

		/// <summary>
		/// Handlers are detached before base disposal, so symbol events stop reaching this row once
		/// it is disposed.
		/// </summary>
		public override void Dispose()
		{
			Unsubscribe();
			base.Dispose();
		}

		/// <summary>
		/// Greeks are recalculated only when a market data handler has raised
		/// NeedRecalculateGreeks or the model, IV price type or rate differs from the last
		/// recalculation. IV is computed first because Delta, Gamma, Theta, Vega and Rho
		/// all take it as an input. The dividend rate is fixed at zero for every leg.
		/// </summary>
		public void Tick(PriceModel priceModel, OptionPriceType optionPriceType, double int_Rate)
		{
			// The tuple comparison checks each element with ==. The first call always differs
			// unless priceModel is null, because greeksInputs starts as (null, default, 0). A NaN
			// rate never equals itself, so with a NaN int_Rate every Tick recalculates.
			if (NeedRecalculateGreeks || greeksInputs != (priceModel, optionPriceType, int_Rate))
			{
				// The flag is cleared before the calculations, so a handler that sets it again
				// during them triggers another pass on the next Tick.
				NeedRecalculateGreeks = false;
				greeksInputs = (priceModel, optionPriceType, int_Rate);
				var dividendRate = 0.0;
				// When the model refuses a leg, all six of its values are reset to NaN below, so
				// values from an earlier calculation never remain on screen.
				if (PutSymbol != null && priceModel.IsCalculationAllowed(PutSymbol, optionPriceType))
				{
					PutIV = priceModel.IV(PutSymbol, optionPriceType, int_Rate, dividendRate);
					PutDelta = priceModel.Delta(PutSymbol, PutIV, int_Rate, dividendRate);
					PutGamma = priceModel.Gamma(PutSymbol, PutIV, int_Rate, dividendRate);
					PutTheta = priceModel.Theta(PutSymbol, PutIV, int_Rate, dividendRate);
					PutVega = priceModel.Vega(PutSymbol, PutIV, int_Rate, dividendRate);
					PutRho = priceModel.Rho(PutSymbol, PutIV, int_Rate, dividendRate);
				}
				else
				{
					PutIV = PutDelta = PutGamma = PutTheta = PutVega = PutRho = double.NaN;
				}

				if (CallSymbol != null && priceModel.IsCalculationAllowed(CallSymbol, optionPriceType))
				{
					CallIV = priceModel.IV(CallSymbol, optionPriceType, int_Rate, dividendRate);
					CallDelta = priceModel.Delta(CallSymbol, CallIV, int_Rate, dividendRate);
					CallGamma = priceModel.Gamma(CallSymbol, CallIV, int_Rate, dividendRate);
					CallTheta = priceModel.Theta(CallSymbol, CallIV, int_Rate, dividendRate);
					CallVega = priceModel.Vega(CallSymbol, CallIV, int_Rate, dividendRate);
					CallRho = priceModel.Rho(CallSymbol, CallIV, int_Rate, dividendRate);
				}
				else
				{
					CallIV = CallDelta = CallGamma = CallTheta = CallVega = CallRho = double.NaN;
				}

				// One refresh after both legs, whether either leg was computed or reset.
				OnUpdate();
			}
		}

		/// <summary>
		/// For an option whose underlier is quoted as a currency, the price is converted into ticks
		/// and then into money using the variable tick line for that price. For example, a price of
		/// 2.5 with tick size 0.05 and tick cost 10 gives 50 ticks, or 500. When no tick line
		/// matches, the result is NaN. For other quoting types, or a null underlier, the price is
		/// returned unchanged.
		/// </summary>
		private double CalculateMonetaryValue(double price, Symbol symbol)
		{
			if (symbol != null && symbol.Underlier != null && symbol.Underlier.QuotingType == SymbolQuotingType.Currency)
			{
				var line = symbol.Underlier.FindVariableTick(price);
				if (line == null)
					return double.NaN;
				return (price / line.TickSize) * line.TickCost;
			}
			return price;
		}

		/// <summary>
		/// Despite the name, reverse = true returns call over put and false returns put over call.
		/// Only the denominator is tested for zero; a NaN open interest on either side still passes
		/// the test and makes the ratio NaN. A missing leg gives NaN.
		/// </summary>
		private double CalcPutCallRatioByOpenInterest(bool reverse)
		{
			if(reverse)
			{
				if (PutSymbol != null && CallSymbol != null && PutSymbol.OpenInterest != 0)
				{
					return CallSymbol.OpenInterest / PutSymbol.OpenInterest;
				}
			}
			else
			{
				if (PutSymbol != null && CallSymbol != null && CallSymbol.OpenInterest != 0)
				{
					return PutSymbol.OpenInterest / CallSymbol.OpenInterest;
				}
			}
			return double.NaN;
		}

		/// <summary>
		/// Same layout as the open interest ratio, but over daily volume: reverse = true gives call
		/// over put, false gives put over call, and a zero or missing denominator gives NaN.
		/// </summary>
		private double CalcPutCallRatioByVolume(bool reverse)
		{
			if(reverse)
			{
				if (PutSymbol != null && CallSymbol != null && PutSymbol.Volume != 0)
				{
					return CallSymbol.Volume / PutSymbol.Volume;
				}
			}
			else
			{
				if (PutSymbol != null && CallSymbol != null && CallSymbol.Volume != 0)
				{
					return PutSymbol.Volume / CallSymbol.Volume;
				}
			}
			return double.NaN;
		}

		/// <summary>
		/// Open interest as a percentage of volume. For example, an open interest of 500 with a
		/// volume of 2000 gives 25. Zero volume or NaN open interest gives NaN, and a NaN volume
		/// passes the zero test but also makes the result NaN.
		/// </summary>
		private double CalcOVRatio(Symbol symbol)
		{
			if (symbol != null && symbol.Volume != 0 && !double.IsNaN(symbol.OpenInterest))
			{
				return (symbol.OpenInterest / symbol.Volume) * 100;
			}
			return double.NaN;
		}
	}
}
