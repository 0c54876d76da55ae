// DOM columns: the absent bases of src/_'s DOM book columns, written from the columns themselves
// (SizeColumn, the orders count CountRenderer, the cumulative count CumulativeCountRenderer) and from DOMControl, which creates them in place of the
// written SizeRenderer/CountRenderer/CumulativeCountRenderer. They stand on the DOM control's column base: a cell per
// row of the side the column shows (DataType), clicks that trade (냤냈), the column's total in the total bar.
using System.Globalization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers;

namespace 냤
{
    /// <summary>
    /// A book column on which a click trades: the row's value is <see cref="낿"/>, written as a quantity unless
    /// <see cref="AllowFormatQuantity"/> is off; the ladder model is <see cref="낒날넎"/>, the DOM model with the book's
    /// totals and extremes <see cref="낒냁낫"/>, the general settings (value formatting) <see cref="낒넑낤"/>.
    /// </summary>
    internal abstract class 냤냈 : ScalperTradingValueRenderer
    {
        protected 냤냈(ScalperGeneralSettings settings, DOMDataModelBase model, IModifierKeys modifierKeys, IGetOrderParameters orderParameters,
            너.IShowSpread orderTypeProvider, 너.너낵 columnOwner, INativeWindow nativeWindow)
            : base(settings, model, modifierKeys, orderParameters, orderTypeProvider, columnOwner, nativeWindow)
        {
        }

        /// <summary>The column's key in saved layouts.</summary>
        public abstract string ColumnId { get; }

        /// <summary>The header text the column names itself by (a hidden-table marker here).</summary>
        public string DefaultHeaderText { get; set; }

        /// <summary>The column shows the book's orders of a level (market by order).</summary>
        public bool EnabledMBO { get; set; }

        /// <summary>Cells written as the symbol's quantities (off: the plain number).</summary>
        public bool AllowFormatQuantity { get; set; } = true;

        protected ScalperGeneralSettings 낒넑낤 => GeneralSettings;

        protected Level2ModelBase 낒날넎 => Level2Model;

        protected DOMDataModelBase 낒냁낫 => DomModel;

        /// <summary>The greatest and least value over the book's rows.</summary>
        protected abstract (double Tmax, double Tmin) 난();

        /// <summary>The row's value.</summary>
        protected abstract double 낿(ScalperDataItemBase item);

        protected override double GetValue(ScalperDataItemBase item) => 낿(item);

        protected override string Format(double value) => AllowFormatQuantity ? base.Format(value) : value.ToString(CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// A book column that reads its rows by index: <see cref="냶"/> gives a row's value and its text, <see cref="넎"/> the
    /// greatest value; the cells show the rows of the column's side.
    /// </summary>
    internal abstract class 냤냫 : ScalperLevelValueRenderer
    {
        protected 냤냫(ScalperGeneralSettings settings, Level2ModelBase model, IModifierKeys modifierKeys) : base(settings, model, modifierKeys)
        {
        }

        /// <summary>The column's key in saved layouts.</summary>
        public abstract string ColumnId { get; }

        /// <summary>The header text the column names itself by (a hidden-table marker here).</summary>
        public string DefaultHeaderText { get; set; }

        protected ScalperGeneralSettings 낒넑낤 => GeneralSettings;

        protected Level2ModelBase 낒날넎 => Level2Model;

        /// <summary>The value of the row at the index and its text.</summary>
        public abstract (double Value, string FormattedValue) 냶(int itemIndex);

        /// <summary>The greatest value over the rows.</summary>
        public abstract double 넎();

        protected override double GetValue(ScalperDataItemBase item)
        {
            var index = 낒날넎?.Items?.IndexOf(item) ?? -1;
            return index < 0 ? double.NaN : 냶(index).Value;
        }

        public override string GetCellText(ScalperDataItemBase item)
        {
            var index = item == null || !IsOfSide(item) ? -1 : 낒날넎?.Items?.IndexOf(item) ?? -1;
            if (index < 0)
                return null;
            var (value, text) = 냶(index);
            return double.IsNaN(value) || value <= 0 ? null : text;
        }

        public override double TotalValue => double.NaN;
    }
}
