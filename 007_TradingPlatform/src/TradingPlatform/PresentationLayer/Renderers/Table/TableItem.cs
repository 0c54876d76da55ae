/*
 * Defines the abstract base for table rows: subclasses supply column definitions and cell values,
 * while the base holds an identifier, the bound data object, per-cell color and custom-value maps,
 * visibility flags and a listener list. The identifier starts as a process-wide counter value and
 * is replaced by the data object's unique id when that object implements IUniqueID and
 * UseUniqueIdFromDataObject is true. OnUpdate pushes the item to every registered listener. Two
 * number formats built once from the current culture let totals show zero or two decimal digits.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
	public abstract class TableItem : IDisposable, ICurrentSymbol, ICurrentAccount
	{
		private object dataObject;

		private string itemId;

		/// <summary>
		/// Shared by all instances and advanced with Interlocked in the constructor, so items
		/// created on different threads still get distinct ids.
		/// </summary>
		private static long itemCounter;

		public bool IsGroupItem;

		public string MasterID;

		public bool Removed;

		public TableRow QuickTableRow;

		public bool GoingToDispose;

		public static string DefaultFormat;

		private static readonly System.Globalization.NumberFormatInfo integerFormat;

		private static readonly System.Globalization.NumberFormatInfo decimalFormat;

		public abstract List<TableColumnDefinition> ColumnsDefinition { get; }

		/// <summary>
		/// Subclasses set this to false before assigning DataObject to keep the counter-based id
		/// instead of the data object's own id.
		/// </summary>
		protected bool UseUniqueIdFromDataObject = true;

		public bool Calculated;

		public bool CustomColoring;

		public bool needCallFireUpdate;

		private List<IItemListener> listeners;

		private bool visible;

		public Dictionary<int, Color> CellsColor;

		public Dictionary<int, Color> CellsForeColor;

		public Dictionary<int, object> customColumnValues;

		public Dictionary<int, string> customColumnFormattedValues;

		public bool AdditionVisibility;

		public bool FilterVisibility;

		public abstract (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true);

		public object DataObject
		{
			get
			{
				return this.dataObject;
			}
			set
			{
				// The id is switched only when the new value is an IUniqueID; assigning null or
				// another type leaves the previous id in place.
				this.dataObject = value;
				IUniqueID uniqueID = value as IUniqueID;
				if (uniqueID != null && this.UseUniqueIdFromDataObject)
				{
					this.itemId = uniqueID.UniqueId;
				}
			}
		}

		public virtual TableColumnDefinition GetColumnDefinition(int columnIndex)
		{
			return ColumnsDefinition[columnIndex];
		}

		public int ColumnCount
		{
			get
			{
				return ColumnsDefinition.Count;
			}
		}

		public TableItem()
		{
			this.itemId = Interlocked.Increment(ref TableItem.itemCounter).ToString();
			this.listeners = new List<IItemListener>();
			this.visible = true;
			this.CellsColor = new Dictionary<int, Color>();
			this.CellsForeColor = new Dictionary<int, Color>();
			this.customColumnValues = new Dictionary<int, object>();
			this.customColumnFormattedValues = new Dictionary<int, string>();
			this.AdditionVisibility = true;
			this.FilterVisibility = true;
		}

		public virtual string ItemId
		{
			get
			{
				return this.itemId;
			}
		}

		internal void AddListener(IItemListener listener)
		{
			// The Contains check keeps a listener from being registered twice, so OnUpdate calls
			// it at most once per update.
			if (!this.listeners.Contains(listener))
			{
				this.listeners.Add(listener);
			}
		}

		internal void RemoveListener(IItemListener listener)
		{
			if (this.listeners.Contains(listener))
			{
				this.listeners.Remove(listener);
			}
		}

		public void OnUpdate()
		{
			// Iterates by index over the live list, so a listener added during the loop is also
			// called in the same pass.
			for (int i = 0; i < this.listeners.Count; i++)
			{
				this.listeners[i].updateItem(this);
			}
		}

		public virtual bool Visible
		{
			get
			{
				return this.visible;
			}
			set
			{
				this.visible = value;
			}
		}

		public virtual void Initialize()
		{
		}

		protected object GetDefaultValueForColumn(int column)
		{
			// Maps the column's comparing type to a neutral value of the matching CLR type; any
			// type not listed throws.
			switch (this.GetColumnDefinition(column).ColumnType)
			{
			case TableComparingType.String:
				return string.Empty;
			case TableComparingType.Int:
				return 0;
			case TableComparingType.Double:
				return 0.0;
			case TableComparingType.Long:
				return 0L;
			case TableComparingType.DateTime:
				return DateTime.MinValue;
			default:
				throw new Exception();
			}
		}

		public virtual string FormatTotal(string id, double result, int column)
		{
			return g.qf.PluralDollar();
		}

		public static string FormatTotalStatic(double result, int column)
		{
			// Picks the format by whether the value has a fractional part: 12.5 minus 12 gives
			// 0.5, so the two-digit format is used, while 12.0 leaves 0 and gets the zero-digit
			// format.
			return result.ToString(TableItem.DefaultFormat, ((result - (double)((long)result) != 0.0) ? TableItem.decimalFormat : TableItem.integerFormat));
		}

		public virtual CheckState CheckedState
		{
			get
			{
				return CheckState.Unchecked;
			}
			set
			{
			}
		}

		public virtual void ResetColors(List<int> columnIndex = null)
		{
			// Items not yet attached to a row have nothing to reset.
			if (this.QuickTableRow == null)
			{
				return;
			}
			// With no column list the whole row's colors are cleared; otherwise only the listed
			// cells are, and indexes at or beyond the row's cell count are skipped.
			if (columnIndex == null)
			{
				this.QuickTableRow.BackColor = Color.Empty;
				this.QuickTableRow.ForeColor = Color.Empty;
				return;
			}
			for (int i = 0; i < columnIndex.Count; i++)
			{
				int num = columnIndex[i];
				if (num < this.QuickTableRow.cells.Count)
				{
					this.QuickTableRow.cells[num].BackColor = Color.Empty;
					this.QuickTableRow.cells[num].ForeColor = Color.Empty;
				}
			}
		}

		static TableItem()
		{
			// Both formats copy the current culture's decimal separators at type initialization,
			// so a later culture change does not affect them; they differ only in
			// NumberDecimalDigits.
			TableItem.integerFormat = new System.Globalization.NumberFormatInfo();
			TableItem.integerFormat.CurrencyDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator;
			TableItem.integerFormat.NumberDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
			TableItem.integerFormat.PercentDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.PercentDecimalSeparator;
			TableItem.integerFormat.NumberGroupSeparator = g.qf.NumberGroupSeparator();
			TableItem.integerFormat.NumberDecimalDigits = 0;
			TableItem.decimalFormat = new System.Globalization.NumberFormatInfo();
			TableItem.decimalFormat.CurrencyDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator;
			TableItem.decimalFormat.NumberDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
			TableItem.decimalFormat.PercentDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.PercentDecimalSeparator;
			TableItem.decimalFormat.NumberGroupSeparator = g.qf.NumberGroupSeparator();
			TableItem.decimalFormat.NumberDecimalDigits = 2;
		}

		public virtual Account CurrentAccount
		{
			get
			{
				return null;
			}
			set
			{
			}
		}

		public virtual Symbol CurrentSymbol
		{
			get
			{
				return null;
			}
			set
			{
			}
		}

		public virtual void Dispose()
		{
			// These go through the virtual setters, so subclasses that override CurrentAccount or
			// CurrentSymbol can release their own references here.
			this.CurrentAccount = null;
			this.CurrentSymbol = null;
			this.DataObject = null;
		}
	}
}
