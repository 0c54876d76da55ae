/*
 * Builds and owns the correlation panel's parameter object, history loader, matrix and table view,
 * and wires them together in Initialize. Initialize must run before any setter, because
 * CorrelationParams stays null until then. The loader and the matrix are both constructed from
 * CorrelationParams. The table view is built over the matrix and the style helper passed to the
 * constructor, so it reacts to matrix column additions and to style changes.
 */
namespace CorrelationMatrixPanel.Model
{
    using global::CorrelationMatrixPanel.Views;
    using StatMatrixPanel.Core.Algorithm;

    using System;
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// The class to logicaly control the HeatMap.
    /// </summary>
    internal class CorrelationPlugin
    {
        public CellStyleHelper CellStyleHelper { get; set; }
        public HistoryLoader Loader { get; private set; }
        public Matrix Matrix { get; private set; }
        public CorrelationParams CorrelationParams { get; private set; }
        internal TableView TableView { get; private set; }

        /// <summary>
        /// Initializes an instance of <see cref="CorrelationPlugin"/>.
        /// </summary>
        internal CorrelationPlugin(CellStyleHelper cellStyleHelper)
        {
            this.CellStyleHelper = cellStyleHelper;
        }

        /// <summary>
        /// Order matters here: the table view subscribes to matrix and style events in its own
        /// constructor, so the matrix must exist before it is created.
        /// </summary>
        internal void Initialize()
        {
            this.CorrelationParams = new CorrelationParams();

            this.Loader = new HistoryLoader(this.CorrelationParams);
            this.Matrix = new Matrix(this.CorrelationParams);

            this.TableView = new TableView(this.Matrix, this.CellStyleHelper);
        }

        /// <summary>
        /// These setters only change values on CorrelationParams; none of them reloads history or
        /// recalculates the matrix.
        /// </summary>
        internal void SetTimeFrame(Period value)
        {
            this.CorrelationParams.TimeFrame = value;
        }

        internal void SetRange(Period value)
        {
            this.CorrelationParams.Range = value;
        }

        internal void SetAlgorithm(AlgorithmType value)
        {
            this.CorrelationParams.Algorithm = value;
        }
    }
}
