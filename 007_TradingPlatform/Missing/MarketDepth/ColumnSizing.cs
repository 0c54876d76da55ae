// The column base DOMColumnBase (src/DOMColumns) stands on ScalperColumnBase and names its sizing types from the namespace
// ColumnSizing; absent from the repository (written from DOMColumnBase's and the market-depth control's calls).
global using ResizeResult = 너.ResizeResult;

namespace ColumnSizing
{
    /// <summary>
    /// The control a column asks to size the columns: whether they size themselves (<see cref="AutoSizeColumns"/>),
    /// apply the columns' widths again, fit all columns to the control's width. (Plugins/Shared's left-out
    /// <c>IColumnSizing</c> has these members.)
    /// </summary>
    internal interface INotifyAutoSizeColumns
    {
        bool AutoSizeColumns { get; }

        void ApplyColumnSizes();

        void FitAllColumnsWidth();
    }
}

namespace ScalperColumns
{
    using System.Drawing;
    using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
    using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

    /// <summary>
    /// A ladder column on the ladder's settings (<see cref="GeneralSettings"/>) and data model (<see cref="Host"/>), with
    /// its share of the control's width (<see cref="낒낻낫"/>, a fraction of 1) or a fixed pixel width (<see cref="낒낻낖"/>).
    /// </summary>
    internal abstract class ScalperColumnBase : 넎.LadderRendererBase
    {
        /// <summary>A fore brush the column draws its values with in place of the settings' text colours (null: those).</summary>
        protected Brush foreBrush;

        protected ScalperColumnBase(ScalperGeneralSettings settings, Level2ModelBase host)
            : base(settings, host)
        {
        }

        protected ScalperGeneralSettings GeneralSettings => 낒넑낤;

        protected Level2ModelBase Host => 낒날넎;

        /// <summary>Share of the control's width, a fraction of 1.</summary>
        public double 낒낻낫 { get; set; }

        /// <summary>The column keeps its current pixel width whatever its share says (the centre divider).</summary>
        public bool 낒낻낖 { get; set; }
    }
}
