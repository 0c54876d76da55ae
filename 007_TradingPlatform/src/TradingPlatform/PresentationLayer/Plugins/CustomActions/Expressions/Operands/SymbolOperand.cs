using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands
{
	/// <summary>
	/// Represents an operand that is tied to a specific symbol.
	/// </summary>
	public class SymbolOperand : AdditionalInfoEntityOperand<Symbol>, ICurrentSymbol
	{
		/// <summary>
		/// Filled once by the static constructor from the constants of SymbolField and shared by
		/// every instance.
		/// </summary>
		private static readonly HashSet<string> fixedFields;

		/// <inheritdoc />
		public Symbol CurrentSymbol { get => Entity; set => Entity = value; }

		/// <inheritdoc />
		protected override HashSet<string> FixedFields => fixedFields;

		/// <summary>
		/// Static constructor for the <see cref="SymbolOperand"/> class.
		/// </summary>
		static SymbolOperand()
		{
			// This must run before any instance is built, because the base constructor reads
			// FixedFields for the default field. The static constructor guarantees that order.
			fixedFields = FindFixedFields(typeof(SymbolField));
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="SymbolOperand"/> class with the specified symbol and field.
		/// </summary>
		/// <param name="symbol">The symbol associated with the operand. Can be null.</param>
		/// <param name="field">The field name to retrieve from the symbol. Defaults to an empty string.</param>
		public SymbolOperand(Symbol symbol = default, string field = "") : base(CA.branch.operand.symbol.group, symbol, field)
		{
		}

		/// <inheritdoc />
		public override void Initialize(object args = null)
		{
			// The fallback order is the symbol already set, then the default symbol from the
			// application settings, then the first known symbol. When there is none at all, the
			// operand keeps a null symbol.
			var symbol = CurrentSymbol ?? Application.Instance.Settings.GetDefaultSymbol() ?? Core.Instance.Symbols.FirstOrDefault();
			if (symbol == null)
				return;
			// The symbol is looked up again through Core by its info, so after a connection change
			// the operand points at the instance Core currently holds.
			symbol = Core.Instance.GetSymbol(symbol.CreateInfo());
			CurrentSymbol = symbol;
		}

		/// <inheritdoc />
		public override bool IsFixedField(string field) => fixedFields.Contains(field);

		/// <summary>
		/// Gets or sets the collection of setting items used to configure the field and symbol selection.
		/// </summary>
		public override IList<SettingItem> Settings
		{
			get
			{
				// base.Settings builds a new list on each get, so adding the symbol item here does
				// not change any shared list.
				var settings = base.Settings;
				settings.Add(new SettingItemSymbol(CA.branch.operand.settings.symbol, CurrentSymbol, 10));
				return settings;
			}
			set
			{
				// The field is applied before the symbol, so both are taken from the same incoming
				// list. If the symbol entry is missing, the current symbol is kept.
				base.Settings = value;
				CurrentSymbol = value.GetValueOrDefault(CurrentSymbol, CA.branch.operand.settings.symbol);
			}
		}

		#region ICloneable
		/// <summary>
		/// The copy shares the symbol and field of the original but registers no connection
		/// observer.
		/// </summary>
		private SymbolOperand(SymbolOperand origin) : base(origin)
		{
		}

		/// <inheritdoc />
		public override object Clone() => new SymbolOperand(this);
		#endregion

		/// <summary>
		/// Retrieves a list of selectable fields from a symbol's additional information.
		/// </summary>
		/// <param name="symbol">The symbol containing additional information items.</param>
		/// <returns>
		/// A <see cref="List{SelectItem}"/> containing the available fields for selection.
		/// </returns>
		public static List<SelectItem> GetFields(Symbol symbol) => GetFields(symbol, fixedFields);

		/// <inheritdoc />
		public override string ToString() => CurrentSymbol?.Name + global::g.qf.낹() + GetFieldName(Field);
	}
}
