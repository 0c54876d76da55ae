/*
 * one row of the alerts table for a single alert monitor. GetCellValue returns a raw value and a
 * display string per column index, with times converted from UTC to the selected time zone. The
 * row listens to the monitor's Updated event to ask the table to redraw and stops listening on
 * Dispose. Column definitions are built once and shared by all rows, and their order must match
 * the ColumnIndex constants.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace AlertsManagerPanel.Misc
{
	public class AlertsManagerTableItem : TableItem
	{
		private const int DEFAULT_COLUMN_SIZE = 70;

		/// <summary>
		/// built once in the static constructor and shared by all rows; entry n describes the
		/// column whose ColumnIndex constant is n.
		/// </summary>
		private static readonly List<TableColumnDefinition> columnDefinitions;

		public override List<TableColumnDefinition> ColumnsDefinition => columnDefinitions;

		private readonly IAlertMonitor alertMonitor;

		// the view finds a monitor's row by the monitor's id (to refresh or remove it)
		public override string ItemId => this.alertMonitor?.UniqueId ?? base.ItemId;

		/// <summary>
		/// leaves the monitor null, so ItemId falls back to the base id and the text columns show
		/// "N/A".
		/// </summary>
		public AlertsManagerTableItem() : base()
		{
		}
		public AlertsManagerTableItem(IAlertMonitor alertMonitor) : base()
		{
			this.alertMonitor = alertMonitor;
			DataObject = this.alertMonitor;
			// the event keeps a reference to this row until Dispose removes the handler.
			this.alertMonitor.Updated += AlertMonitorOnUpdated;
		}

		public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
		{
			string valueAsString = null;
			object value;

			switch (columnIndex)
			{
				case ColumnIndex.CREATED_AT:
					value = alertMonitor?.CreatedAt;
					// an unset time (default DateTime) leaves the display string null, so the cell
					// shows no time while the raw value is still returned.
					if (alertMonitor != null && alertMonitor.CreatedAt != default)
						valueAsString = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(alertMonitor.CreatedAt));
					break;
				case ColumnIndex.STATUS:
					// a null monitor makes the whole chain null, and the cell then shows "N/A".
					value = alertMonitor?.Status.GetDescription();
					valueAsString = value?.ToString() ?? "N/A";
					break;
				case ColumnIndex.TYPE:
					value = alertMonitor?.Type.GetDescription();
					valueAsString = value?.ToString() ?? "N/A";
					break;
				case ColumnIndex.WATCHING:
					value = alertMonitor?.Description;
					valueAsString = value?.ToString() ?? "N/A";
					break;
				case ColumnIndex.LAST_FIRED_AT:
					value = alertMonitor?.LastFiredAt;
					if (alertMonitor != null && alertMonitor.LastFiredAt != default(DateTime))
						valueAsString = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(alertMonitor.LastFiredAt));
					break;
				// the ACTION, SETTINGS, DELETE and CLONE columns (5 to 8) land here with a null
				// value and a null string.
				default:
					value = null;
					break;
			}

			return (value, valueAsString);
		}

		public override void Dispose()
		{
			if (alertMonitor != null)
				alertMonitor.Updated -= AlertMonitorOnUpdated;

			base.Dispose();
		}

		private void AlertMonitorOnUpdated(object sender, AlertMonitorEventArgs e)
		{
			OnUpdate();
		}

		/// <summary>
		/// the values are positions in columnDefinitions, for example 3 is "Watching".
		/// </summary>
		internal static class ColumnIndex
		{
			public const int CREATED_AT = 0;
			public const int STATUS = 1;
			public const int TYPE = 2;
			public const int WATCHING = 3;
			public const int LAST_FIRED_AT = 4;
			public const int ACTION = 5;
			public const int SETTINGS = 6;
			public const int DELETE = 7;
			public const int CLONE = 8;
		}

		static AlertsManagerTableItem()
		{
			// "Created at" is hidden by default; the two time columns compare as DateTime, while
			// the other columns use TableComparingType.None.
			columnDefinitions = new List<TableColumnDefinition>
			{
				new(loc.key("Created at"), TableComparingType.DateTime, DEFAULT_COLUMN_SIZE,true,false) { Width = 50, Visible = false },
				new(loc.key("Status"), TableComparingType.None, DEFAULT_COLUMN_SIZE,true,false) { Width = 15, IsCustomColorAllowed = false },
				new(loc.key("Type"), TableComparingType.None, DEFAULT_COLUMN_SIZE,true,false) { Width = 30, IsCustomColorAllowed = false },
				new(loc.key("Watching"), TableComparingType.None, DEFAULT_COLUMN_SIZE,true,false) { Width = 100, IsCustomColorAllowed = false },
				new(loc.key("Last fired at"), TableComparingType.DateTime, DEFAULT_COLUMN_SIZE,true,false) { Width = 50 },
				new(loc.key("Action"), TableComparingType.None, DEFAULT_COLUMN_SIZE,true,false) { Width = 15 },
				new(loc.key("Settings"), TableComparingType.None, DEFAULT_COLUMN_SIZE,true,false) { Width = 15 },
				new(loc.key("Delete"), TableComparingType.None, DEFAULT_COLUMN_SIZE,true,false) { Width = 15 },
				new(loc.key("Copy"), TableComparingType.None, DEFAULT_COLUMN_SIZE,true,false) { Width = 15 },
			};
		}
	}
}
