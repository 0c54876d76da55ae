/*
 * Rolls the chart's order parameters object from the chart's symbol to a chosen rollover symbol,
 * using a price adjustment mode and offset. The source symbol and the order parameters object are
 * captured once in the constructor, so a later symbol change on the chart does not alter what Undo
 * maps back to. Execute maps the source symbol to the rollover symbol, Undo maps back with the
 * offset negated, and Redo repeats Execute. The item is shown and enabled only when the chart, the
 * rollover symbol and a rollover-capable parameters object are all present.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using System.Threading;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class RolloverChartCommand : IChartCommand, IDisposable
    {
        private Chart chart;
        private readonly Symbol rolloverSymbol;
        private readonly RolloverPriceAdjustment priceAdjustment;
        private readonly int priceAdjustmentOffset;
        private readonly IAbleToRollover chartOrderParametersObject;
        private readonly Symbol chartSymbol;
        public bool Visible
        {
            get
            {
                return chart != null && rolloverSymbol != null && chartOrderParametersObject != null;
            }
        }
        public bool Enabled
        {
            get
            {
                return chart != null && rolloverSymbol != null && chartOrderParametersObject != null;
            }
        }
        public string VisualName
        {
            get
            {
                return rolloverSymbol.Name;
            }
        }
        public RolloverChartCommand(Chart chart, Symbol rolloverSymbol, RolloverPriceAdjustment priceAdjustment, int priceAdjustmentOffset)
        {
            this.chart = chart;
            this.rolloverSymbol = rolloverSymbol;
            this.priceAdjustment = priceAdjustment;
            this.priceAdjustmentOffset = priceAdjustmentOffset;
            // The as cast yields null when the order parameters object cannot roll over, and that
            // hides and disables the command.
            chartOrderParametersObject = (chart.GetOrderParametersObject as IAbleToRollover);
            chartSymbol = chart.Model.Symbol;
        }
        public void Execute()
        {
            ExecuteCommand(chartSymbol, rolloverSymbol, priceAdjustmentOffset);
        }
        private void ExecuteCommand(Symbol from, Symbol to, int offset)
        {
            // Each call sends a single-entry symbol map and passes CancellationToken.None, so the
            // rollover cannot be cancelled.
            chartOrderParametersObject.Rollover(new RolloverParameters()
            {
                SymbolsMap = new Dictionary<Symbol, Symbol>()
                {
                    [from] = to
                },
                PriceAdjustment = priceAdjustment,
                CustomPriceAdjustmentValue = offset
            }, CancellationToken.None);
        }
        public bool CanUndo()
        {
            return !(chart?.GoingToDispose ?? true) && chartSymbol != null;
        }
        public void Undo()
        {
            // Source and target are swapped and the offset is negated; for example, an offset of 5
            // used by Execute becomes -5 here.
            ExecuteCommand(rolloverSymbol, chartSymbol, priceAdjustmentOffset * -1);
        }
        public bool CanRedo()
        {
            return !(chart?.GoingToDispose ?? true) && rolloverSymbol != null;
        }
        public void Redo()
        {
            Execute();
        }
        public void Dispose()
        {
            chart = null;
        }
    }
}
