/*
 * A chart command that reports whether it is visible and enabled and gives its display name. It
 * can be run with Execute and is disposable.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IChartCommand : IDisposable
    {
        bool Visible { get; }
        bool Enabled { get; }
        string VisualName { get; }

        void Execute();
    }
}
