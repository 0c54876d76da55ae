/*
 * Chart menu commands that each change one display setting on a chart, a chart window, series
 * settings, an info window renderer, the quick order entry renderer, the price levels renderer or
 * the crosshair renderer. Each command keeps the references passed to its constructor. Visible and
 * Enabled are derived from whether those references are still set and from the chart's state,
 * IsActive reports whether the current setting matches this command, and Execute applies the
 * setting. Commands that support undo either save the old value before writing it, or flip a
 * boolean so that running Execute again reverses it. Dispose clears the references, after which
 * the visibility, enablement and undo checks report false.
 */
using System;
using g;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Axis;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.CloseAllPositions;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.DemoProtector;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.DomChart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Financial;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.GreeksChart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.InfoWindow;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Market;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.MarketAlert;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.OptionsCalculator;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.OrderTicket;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Permanent;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.PivotChart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Positions;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Power_Of_Ten;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Precision;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.PriceSlippage;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Snapshot;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.StopBrackets;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.TakeProfitBrackets;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Text;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.WorkingOrders;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Price_scale
{
	/// <summary>
	/// Sets the chart's LockAspectRatio flag to a fixed value chosen at construction, and saves the
	/// flag's old value so Undo can restore it.
	/// </summary>
	internal class LockAspectRatioChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
	{
		private Chart chart;

		private ChartWindow chartWindow;

		/// <summary>
		/// The value this command writes on every Execute and Redo; it is fixed at construction.
		/// </summary>
		private readonly bool lockAspectRatio;

		/// <summary>
		/// Holds the flag as it was just before the most recent SetLockAspectRatio call, whether
		/// that call came from Execute, Undo or Redo.
		/// </summary>
		private bool previousLockAspectRatio;

		/// <summary>
		/// Reads the live chart flag rather than this command's target value, so the menu check
		/// mark follows the chart even when the flag was changed elsewhere.
		/// </summary>
		public bool IsActive
		{
			get
			{
				if (chart != null)
				{
					return chart.LockAspectRatio;
				}
				return false;
			}
		}

		/// <summary>
		/// Shown only when the chart allows locking the aspect ratio (AllowLockAspecRatio); a
		/// disposed command, with chart set to null, is hidden.
		/// </summary>
		public bool Visible
		{
			get
			{
				if (chart != null)
				{
					return chart.AllowLockAspecRatio;
				}
				return false;
			}
		}

		/// <summary>
		/// Enablement is taken from the chart's MainWindow, not from the stored chartWindow, and is
		/// off while that window scales automatically.
		/// </summary>
		public bool Enabled
		{
			get
			{
				if (chart != null)
				{
					return chart.MainWindow.ScaleBehavior != ChartWindowScaleBehavior.Auto;
				}
				return false;
			}
		}

		public string VisualName => qf.낤넊();

		public LockAspectRatioChartCommand(Chart chart, ChartWindow chartWindow, bool lockAspectRatio)
		{
			this.chart = chart;
			this.chartWindow = chartWindow;
			this.lockAspectRatio = lockAspectRatio;
		}

		/// <summary>
		/// Dropping both references makes Visible, Enabled, CanUndo and CanRedo return false, so
		/// the command can no longer be shown or replayed.
		/// </summary>
		public void Dispose()
		{
			chart = null;
			chartWindow = null;
		}

		public void Execute()
		{
			SetLockAspectRatio(lockAspectRatio);
		}

		/// <summary>
		/// Saves the old flag before overwriting it. Trace with the flag first false and target
		/// true: Execute saves false and sets true; Undo saves true and sets false; Redo saves
		/// false and sets true again. The pair therefore stays reversible over repeated undo and
		/// redo.
		/// </summary>
		private void SetLockAspectRatio(bool value)
		{
			previousLockAspectRatio = chart.LockAspectRatio;
			chart.LockAspectRatio = value;
		}

		/// <summary>
		/// Undo is refused once the chart is null (after Dispose) or is marked GoingToDispose;
		/// CanRedo below applies the same test.
		/// </summary>
		public bool CanUndo()
		{
			Chart obj = chart;
			if (obj == null)
			{
				return false;
			}
			return !obj.GoingToDispose;
		}

		/// <summary>
		/// Writes back the value saved by the most recent set, which goes through the same save
		/// step, so the following Redo has a value to restore.
		/// </summary>
		public void Undo()
		{
			SetLockAspectRatio(previousLockAspectRatio);
		}

		public bool CanRedo()
		{
			Chart obj = chart;
			if (obj == null)
			{
				return false;
			}
			return !obj.GoingToDispose;
		}

		/// <summary>
		/// Redo replays the original target value rather than a stored state.
		/// </summary>
		public void Redo()
		{
			Execute();
		}
	}
}
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Price_scale
{
	/// <summary>
	/// Switches one series' DataType (its scale type). When the chart window is in manual scaling,
	/// it also converts the window's Y range from the old scale to the new one, so the same prices
	/// stay in view.
	/// </summary>
	public class SetScaleTypeChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
	{
		private Chart chart;

		private ChartWindow chartWindow;

		/// <summary>
		/// Holds the series whose DataType is read and written. Every member except VisualName
		/// treats a null value as hidden, disabled or inactive.
		/// </summary>
		private ChartCashItemSeriesSettings seriesSettings;

		/// <summary>
		/// The scale type this command applies; each instance stands for one menu entry.
		/// </summary>
		private readonly ChartCashItemSeriesDataType dataType;

		/// <summary>
		/// The DataType found just before the last SetDataType call. Undo uses it to go back.
		/// </summary>
		private ChartCashItemSeriesDataType previousDataType;

		/// <summary>
		/// Checked only when the series currently uses this command's type, so among sibling
		/// commands for the same series only the matching one shows as active.
		/// </summary>
		public bool IsActive
		{
			get
			{
				if (seriesSettings != null)
				{
					return seriesSettings.DataType == dataType;
				}
				return false;
			}
		}

		/// <summary>
		/// Hidden for TPO charts and DOM surface charts. For other charts it needs both a chart
		/// window and series settings; a null chart passes the type tests and then depends on those
		/// two fields.
		/// </summary>
		public bool Visible
		{
			get
			{
				Chart obj = chart;
				if (!(obj is TPO.TPOChart) && !(obj is DomSurface.DomSurfaceChart))
				{
					if (chartWindow != null)
					{
						return seriesSettings != null;
					}
					return false;
				}
				return false;
			}
		}

		/// <summary>
		/// Same test as Visible without the chart-type exclusion.
		/// </summary>
		public bool Enabled
		{
			get
			{
				if (chartWindow != null)
				{
					return seriesSettings != null;
				}
				return false;
			}
		}

		/// <summary>
		/// The menu text comes from the enum value's description, so adding a scale type only needs
		/// a description on the enum member.
		/// </summary>
		public string VisualName => dataType.GetDescription();

		public SetScaleTypeChartCommand(Chart chart, ChartWindow chartWindow, ChartCashItemSeriesSettings seriesSettings, ChartCashItemSeriesDataType dataType)
		{
			this.chart = chart;
			this.chartWindow = chartWindow;
			this.seriesSettings = seriesSettings;
			this.dataType = dataType;
		}

		public void Execute()
		{
			SetDataType(dataType);
		}

		/// <summary>
		/// Saves the old type, writes the new one and resets the aspect-ratio lock. The reset runs
		/// even when the type does not change. The Y-range conversion runs only for a manual-scale
		/// window and a real change; in automatic mode the window presumably recomputes its range
		/// by itself.
		/// </summary>
		private void SetDataType(ChartCashItemSeriesDataType newDataType)
		{
			previousDataType = seriesSettings.DataType;
			seriesSettings.DataType = newDataType;
			chart.ResetLockAspectRatio();
			// Stops here if scaling is not Manual or if the old and new types are equal. Both
			// bounds are left untouched in that case.
			if (chartWindow.ScaleBehavior != ChartWindowScaleBehavior.Manual || previousDataType == newDataType)
			{
				return;
			}
			ChartSeriesDataConverter fromConverter;
			// Picks the converter for the scale being left. Relative and Log have dedicated
			// converters on the series settings; any other type maps to null.
			switch (previousDataType)
			{
			case ChartCashItemSeriesDataType.Relative:
				fromConverter = seriesSettings.relativeDataConverter;
				break;
			case ChartCashItemSeriesDataType.Log:
				fromConverter = seriesSettings.logDataConverter;
				break;
			default:
				fromConverter = null;
				break;
			}
			ChartSeriesDataConverter toConverter;
			// DataType has just been set to newDataType, so this switch selects the converter for
			// the scale being entered.
			switch (seriesSettings.DataType)
			{
			case ChartCashItemSeriesDataType.Relative:
				toConverter = seriesSettings.relativeDataConverter;
				break;
			case ChartCashItemSeriesDataType.Log:
				toConverter = seriesSettings.logDataConverter;
				break;
			default:
				toConverter = null;
				break;
			}
			// Both bounds pass through the same from/to pair. Example: going from Relative to Log
			// converts the minimum and the maximum from relativeDataConverter to logDataConverter;
			// going from a plain type to Log passes null as the source.
			chartWindow.FminFloatY = ChartSeriesDataConverter.Convert(chartWindow.FminFloatY, fromConverter, toConverter);
			chartWindow.FmaxFloatY = ChartSeriesDataConverter.Convert(chartWindow.FmaxFloatY, fromConverter, toConverter);
		}

		public bool CanUndo()
		{
			Chart obj = chart;
			if (obj == null)
			{
				return false;
			}
			return !obj.GoingToDispose;
		}

		/// <summary>
		/// Trace with old type A and command type B: Execute saves A and sets B; Undo saves B and
		/// sets A, converting the range back; Redo saves A and sets B again.
		/// </summary>
		public void Undo()
		{
			SetDataType(previousDataType);
		}

		public bool CanRedo()
		{
			Chart obj = chart;
			if (obj == null)
			{
				return false;
			}
			return !obj.GoingToDispose;
		}

		public void Redo()
		{
			Execute();
		}

		/// <summary>
		/// Clears all three references. After this, Visible, Enabled and IsActive report false, and
		/// CanUndo and CanRedo fail on the null chart.
		/// </summary>
		public void Dispose()
		{
			chart = null;
			chartWindow = null;
			seriesSettings = null;
		}
	}
}
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.InfoWindow
{
	/// <summary>
	/// Sets an info window renderer's display variant to Hidden. Undo shows it again as a separate
	/// window.
	/// </summary>
	public class HideInfoWindowChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
	{
		private InfoWindowRenderer renderer;

		/// <summary>
		/// Active only while the renderer's variant is exactly Hidden; a null renderer counts as
		/// inactive.
		/// </summary>
		public bool IsActive
		{
			get
			{
				InfoWindowRenderer obj = renderer;
				if (obj == null)
				{
					return false;
				}
				return obj.DisplayVariants == TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.DisplayVariants.Hidden;
			}
		}

		public bool Visible => renderer != null;

		public bool Enabled => renderer != null;

		public string VisualName => qf.낤냃();

		public HideInfoWindowChartCommand(InfoWindowRenderer renderer)
		{
			this.renderer = renderer;
		}

		/// <summary>
		/// Overwrites the variant without saving the old one. Whatever mode was in use before, Undo
		/// uses SeparateWindow.
		/// </summary>
		public void Execute()
		{
			renderer.DisplayVariants = TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.DisplayVariants.Hidden;
		}

		/// <summary>
		/// Undo and redo also need the renderer to report IsAlive, not only to be non-null.
		/// </summary>
		public bool CanUndo()
		{
			InfoWindowRenderer obj = renderer;
			if (obj == null)
			{
				return false;
			}
			return obj.IsAlive;
		}

		/// <summary>
		/// Always restores the SeparateWindow variant, because no earlier variant is stored.
		/// </summary>
		public void Undo()
		{
			renderer.DisplayVariants = TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.DisplayVariants.SeparateWindow;
		}

		public bool CanRedo()
		{
			InfoWindowRenderer obj = renderer;
			if (obj == null)
			{
				return false;
			}
			return obj.IsAlive;
		}

		public void Redo()
		{
			Execute();
		}

		public void Dispose()
		{
			renderer = null;
		}
	}
	/// <summary>
	/// Toggles the info window's short mode. Because the toggle reverses itself, Undo and Redo
	/// simply run Execute again.
	/// </summary>
	public class InfoWindowShortModeChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
	{
		private InfoWindowRenderer renderer;

		public bool IsActive
		{
			get
			{
				InfoWindowRenderer obj = renderer;
				if (obj != null)
				{
					return obj.ShortMode;
				}
				return false;
			}
		}

		public bool Visible => renderer != null;

		public bool Enabled => renderer != null;

		public string VisualName => qf.낤냒();

		public InfoWindowShortModeChartCommand(InfoWindowRenderer renderer)
		{
			this.renderer = renderer;
		}

		public void Execute()
		{
			// Flipping the live value means a second run cancels the first. Example: false becomes
			// true on Execute, and true becomes false on Undo.
			renderer.ShortMode = !renderer.ShortMode;
		}

		public bool CanUndo()
		{
			InfoWindowRenderer obj = renderer;
			if (obj == null)
			{
				return false;
			}
			return obj.IsAlive;
		}

		public void Undo()
		{
			Execute();
		}

		public bool CanRedo()
		{
			InfoWindowRenderer obj = renderer;
			if (obj == null)
			{
				return false;
			}
			return obj.IsAlive;
		}

		public void Redo()
		{
			Execute();
		}

		public void Dispose()
		{
			renderer = null;
		}
	}
	/// <summary>
	/// Asks the chart to open its settings, passing a fixed argument. It has no checked state and
	/// no undo.
	/// </summary>
	public class ShowInfoWindowSettingsChartCommand : IChartCommand, IDisposable
	{
		private Chart chart;

		public bool Visible => chart != null;

		public bool Enabled => chart != null;

		public string VisualName => qf.냶냪();

		public ShowInfoWindowSettingsChartCommand(Chart chart)
		{
			this.chart = chart;
		}

		public void Execute()
		{
			// Needs a live chart; Enabled turns false after Dispose, which keeps a disposed
			// command from reaching here through the menu.
			chart.CallSettingsRequested(qf.낤넇());
		}

		public void Dispose()
		{
			chart = null;
		}
	}
}
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
	/// <summary>
	/// Toggles the quick order entry renderer's switch-sides option on the chart.
	/// </summary>
	public class SwitchSidesQuickOrderEntryChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
	{
		private Chart chart;

		public bool IsActive
		{
			get
			{
				// The null-conditional chain gives null when either the chart or its
				// QuickOERenderer is missing, and GetValueOrDefault turns that into false.
				bool? flag = chart?.QuickOERenderer?.IsSwitchSidesEnabled;
				return flag.GetValueOrDefault();
			}
		}

		/// <summary>
		/// Shown and enabled only when the chart has a quick order entry renderer.
		/// </summary>
		public bool Visible
		{
			get
			{
				Chart obj = chart;
				if (obj == null)
				{
					return false;
				}
				return obj.QuickOERenderer != null;
			}
		}

		public bool Enabled
		{
			get
			{
				Chart obj = chart;
				if (obj == null)
				{
					return false;
				}
				return obj.QuickOERenderer != null;
			}
		}

		public string VisualName => qf.낤냾();

		public SwitchSidesQuickOrderEntryChartCommand(Chart chart)
		{
			this.chart = chart;
		}

		/// <summary>
		/// Both reads and the write go to the same renderer, so running Execute twice restores the
		/// original value; Undo depends on this.
		/// </summary>
		public void Execute()
		{
			chart.QuickOERenderer.IsSwitchSidesEnabled = !chart.QuickOERenderer.IsSwitchSidesEnabled;
		}

		public bool CanUndo()
		{
			Chart obj = chart;
			if (obj == null)
			{
				return false;
			}
			return !obj.GoingToDispose;
		}

		public void Undo()
		{
			Execute();
		}

		public bool CanRedo()
		{
			Chart obj = chart;
			if (obj == null)
			{
				return false;
			}
			return !obj.GoingToDispose;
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
	/// <summary>
	/// Base class for commands that each toggle one visibility flag on the chart's price levels
	/// renderer. It holds the shared chart reference and the undo and redo logic. Subclasses supply
	/// IsActive, VisualName and Execute.
	/// </summary>
	public abstract class BasePriceLevelChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
	{
		protected Chart chart;
		/// <summary>
		/// A command stays visible while it has a chart, but is enabled only when that chart has a
		/// price levels renderer. Without one, the entry appears greyed out.
		/// </summary>
		public bool Visible => chart != null;

		public bool Enabled => chart?.PriceLevelsRenderer != null;

		public abstract bool IsActive { get; }

		public abstract string VisualName { get; }

		public BasePriceLevelChartCommand(Chart chart)
		{
			this.chart = chart;
		}

		/// <summary>
		/// Subclasses must make Execute a pure toggle of one flag, because Undo and Redo below both
		/// simply call it.
		/// </summary>
		public abstract void Execute();

		public bool CanUndo()
		{
			Chart obj = chart;
			if (obj == null)
			{
				return false;
			}
			return !obj.GoingToDispose;
		}

		/// <summary>
		/// Reversal relies on Execute being self-inverse. A subclass whose Execute set a fixed
		/// value would make Undo repeat the change instead of reversing it.
		/// </summary>
		public void Undo()
		{
			Execute();
		}

		public bool CanRedo()
		{
			Chart obj = chart;
			if (obj == null)
			{
				return false;
			}
			return !obj.GoingToDispose;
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
	/// <summary>
	/// Each subclass below follows one pattern. IsActive reads a single boolean from
	/// PriceLevelsRenderer, falling back to false when the chart or renderer is null. Execute flips
	/// that same boolean. Only the flag and the menu text differ between them.
	/// </summary>
	public class ShowDayHighChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.HighVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎냰();

		public ShowDayHighChartCommand(Chart chart)
			: base(chart)
		{
		}

		/// <summary>
		/// Dereferences the renderer without a null check. Callers rely on Enabled, which is false
		/// when the renderer is missing.
		/// </summary>
		public override void Execute()
		{
			chart.PriceLevelsRenderer.HighVisible = !chart.PriceLevelsRenderer.HighVisible;
		}
	}
	public class ShowDayLowChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.LowVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎냨();

		public ShowDayLowChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.LowVisible = !chart.PriceLevelsRenderer.LowVisible;
		}
	}
	public class ShowDayMiddlePriceChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.MiddlePriceVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎넆();

		public ShowDayMiddlePriceChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.MiddlePriceVisible = !chart.PriceLevelsRenderer.MiddlePriceVisible;
		}
	}
	public class ShowMonthHighChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.MonthHighVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎낪();

		public ShowMonthHighChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.MonthHighVisible = !chart.PriceLevelsRenderer.MonthHighVisible;
		}
	}
	public class ShowMonthLowChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.MonthLowVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎냛();

		public ShowMonthLowChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.MonthLowVisible = !chart.PriceLevelsRenderer.MonthLowVisible;
		}
	}
	/// <summary>
	/// Middle-price variants read and flip their own flag (MonthMiddleVisible here); the flag is
	/// separate from the high and low flags of the same period.
	/// </summary>
	public class ShowMonthMiddleChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.MonthMiddleVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎냷();

		public ShowMonthMiddleChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.MonthMiddleVisible = !chart.PriceLevelsRenderer.MonthMiddleVisible;
		}
	}
	public class ShowMonthOpenChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.MonthOpenVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎낹();

		public ShowMonthOpenChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.MonthOpenVisible = !chart.PriceLevelsRenderer.MonthOpenVisible;
		}
	}
	public class ShowOpenPriceChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.OpenPriceVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎냉();

		public ShowOpenPriceChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.OpenPriceVisible = !chart.PriceLevelsRenderer.OpenPriceVisible;
		}
	}
	/// <summary>
	/// Flips PrevCloseVisible, whose name is shorter than those of the other previous-period flags.
	/// </summary>
	public class ShowPreviousCloseLineChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevCloseVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎낮();

		public ShowPreviousCloseLineChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevCloseVisible = !chart.PriceLevelsRenderer.PrevCloseVisible;
		}
	}
	public class ShowPreviousDayHighChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevHighVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎냢();

		public ShowPreviousDayHighChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevHighVisible = !chart.PriceLevelsRenderer.PrevHighVisible;
		}
	}
	public class ShowPreviousDayLowChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevLowVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎냅();

		public ShowPreviousDayLowChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevLowVisible = !chart.PriceLevelsRenderer.PrevLowVisible;
		}
	}
	public class ShowPreviousDayMiddlePriceChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevMiddlePriceVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎냑();

		public ShowPreviousDayMiddlePriceChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevMiddlePriceVisible = !chart.PriceLevelsRenderer.PrevMiddlePriceVisible;
		}
	}
	/// <summary>
	/// Flips PrevOpenPriceVisible rather than a PrevDayOpen flag; the flag names do not all follow
	/// the class names.
	/// </summary>
	public class ShowPreviousDayOpenChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevOpenPriceVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎넂();

		public ShowPreviousDayOpenChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevOpenPriceVisible = !chart.PriceLevelsRenderer.PrevOpenPriceVisible;
		}
	}
	public class ShowPreviousMonthHighChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevMonthHighVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤냤();

		public ShowPreviousMonthHighChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevMonthHighVisible = !chart.PriceLevelsRenderer.PrevMonthHighVisible;
		}
	}
	public class ShowPreviousMonthLowChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevMonthLowVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤냞();

		public ShowPreviousMonthLowChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevMonthLowVisible = !chart.PriceLevelsRenderer.PrevMonthLowVisible;
		}
	}
	public class ShowPreviousMonthMiddleChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevMonthMiddleVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤낗();

		public ShowPreviousMonthMiddleChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevMonthMiddleVisible = !chart.PriceLevelsRenderer.PrevMonthMiddleVisible;
		}
	}
	public class ShowPreviousMonthOpenChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevMonthOpenVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤난();

		public ShowPreviousMonthOpenChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevMonthOpenVisible = !chart.PriceLevelsRenderer.PrevMonthOpenVisible;
		}
	}
	public class ShowPreviousWeekHighChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevWeekHighVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤낣();

		public ShowPreviousWeekHighChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevWeekHighVisible = !chart.PriceLevelsRenderer.PrevWeekHighVisible;
		}
	}
	public class ShowPreviousWeekLowChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevWeekLowVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤낤();

		public ShowPreviousWeekLowChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevWeekLowVisible = !chart.PriceLevelsRenderer.PrevWeekLowVisible;
		}
	}
	public class ShowPreviousWeekMiddleChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevWeekMiddleVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤납();

		public ShowPreviousWeekMiddleChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevWeekMiddleVisible = !chart.PriceLevelsRenderer.PrevWeekMiddleVisible;
		}
	}
	public class ShowPreviousWeekOpenChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevWeekOpenVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤냶();

		public ShowPreviousWeekOpenChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevWeekOpenVisible = !chart.PriceLevelsRenderer.PrevWeekOpenVisible;
		}
	}
	/// <summary>
	/// Flips the previous settlement price line. Like the other subclasses, it shares the base
	/// class's undo and redo handling.
	/// </summary>
	public class ShowPrevSettlementPriceChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PrevSettlementPriceVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤낒();

		public ShowPrevSettlementPriceChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PrevSettlementPriceVisible = !chart.PriceLevelsRenderer.PrevSettlementPriceVisible;
		}
	}
	/// <summary>
	/// The price limit commands come as a pair, high and low, with no middle flag.
	/// </summary>
	public class ShowPriceLimitHighChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PriceLimitHighVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤냮();

		public ShowPriceLimitHighChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PriceLimitHighVisible = !chart.PriceLevelsRenderer.PriceLimitHighVisible;
		}
	}
	public class ShowPriceLimitLowChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.PriceLimitLowVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.냤냖();

		public ShowPriceLimitLowChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.PriceLimitLowVisible = !chart.PriceLevelsRenderer.PriceLimitLowVisible;
		}
	}
	public class ShowWeekHighChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.WeekHighVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎냫();

		public ShowWeekHighChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.WeekHighVisible = !chart.PriceLevelsRenderer.WeekHighVisible;
		}
	}
	public class ShowWeekLowChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.WeekLowVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎냥();

		public ShowWeekLowChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.WeekLowVisible = !chart.PriceLevelsRenderer.WeekLowVisible;
		}
	}
	public class ShowWeekMiddleChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.WeekMiddleVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎넉();

		public ShowWeekMiddleChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.WeekMiddleVisible = !chart.PriceLevelsRenderer.WeekMiddleVisible;
		}
	}
	public class ShowWeekOpenChartCommand : BasePriceLevelChartCommand
	{
		public override bool IsActive
		{
			get
			{
				bool? flag = chart?.PriceLevelsRenderer?.WeekOpenVisible;
				return flag.GetValueOrDefault();
			}
		}

		public override string VisualName => qf.넎낳();

		public ShowWeekOpenChartCommand(Chart chart)
			: base(chart)
		{
		}

		public override void Execute()
		{
			chart.PriceLevelsRenderer.WeekOpenVisible = !chart.PriceLevelsRenderer.WeekOpenVisible;
		}
	}
	/// <summary>
	/// Toggles the chart's crosshair renderer visibility. Its members are virtual so that the
	/// synchronization subclass can replace the toggle with a fixed setting.
	/// </summary>
	public class ShowCrosshairChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
	{
		protected Chart chart;

		public virtual bool IsActive
		{
			get
			{
				// The flag is null when the chart or crosshair renderer is missing. The branch
				// returns true only when the value is present and true; HasValue is necessarily
				// true inside it.
				bool? flag = chart?.crossHairRenderer?.Visible;
				if (flag.GetValueOrDefault())
				{
					return flag.HasValue;
				}
				return false;
			}
		}

		/// <summary>
		/// Hidden for DOM surface charts, but still enabled there, since Enabled only checks for a
		/// chart.
		/// </summary>
		public bool Visible
		{
			get
			{
				if (chart != null)
				{
					return !(chart is DomSurface.DomSurfaceChart);
				}
				return false;
			}
		}

		public bool Enabled => chart != null;

		public virtual string VisualName => qf.낤낖();

		public ShowCrosshairChartCommand(Chart chart)
		{
			this.chart = chart;
		}

		/// <summary>
		/// Flips the crosshair's visibility; running it twice returns to the starting state, which
		/// the inherited Undo relies on.
		/// </summary>
		public virtual void Execute()
		{
			chart.crossHairRenderer.Visible = !chart.crossHairRenderer.Visible;
		}

		public bool CanUndo()
		{
			Chart obj = chart;
			if (obj == null)
			{
				return false;
			}
			return !obj.GoingToDispose;
		}

		/// <summary>
		/// Calls the virtual Execute, so in a subclass this runs the override rather than the
		/// toggle.
		/// </summary>
		public void Undo()
		{
			Execute();
		}

		public bool CanRedo()
		{
			Chart obj = chart;
			if (obj == null)
			{
				return false;
			}
			return !obj.GoingToDispose;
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

	/// <summary>
	/// Menu entry that either hides the crosshair (null synchronization type) or shows it with a
	/// given synchronization mode. Entries built with different types act as alternatives in one
	/// group.
	/// </summary>
	public class CrosshairSynhronizationTypeChartCommand : ShowCrosshairChartCommand
	{
		/// <summary>
		/// Null stands for the entry that hides the crosshair; any value selects that
		/// synchronization mode.
		/// </summary>
		private ChartCrossHairRendererSynhronizationType? synhronizationType;

		/// <summary>
		/// The text depends on the stored type. Null has its own text, each of the five listed
		/// modes gets a localized text, and any other enum value gives an empty string.
		/// </summary>
		public override string VisualName
		{
			get
			{
				if (!synhronizationType.HasValue)
				{
					return qf.낒냓();
				}
				switch (synhronizationType.Value)
				{
				case ChartCrossHairRendererSynhronizationType.CurrentChart:
					return loc._(qf.낤내(), null, qf.냕낾());
				case ChartCrossHairRendererSynhronizationType.AllChartWithSameSymbol:
					return loc._(qf.넎냯(), null, qf.냕낾());
				case ChartCrossHairRendererSynhronizationType.AllCharts:
					return loc._(qf.넎납(), null, qf.냕낾());
				case ChartCrossHairRendererSynhronizationType.AllChartWithSameSymbolScroll:
					return loc._(qf.넎냬(), null, qf.냕낾());
				case ChartCrossHairRendererSynhronizationType.AllChartsScroll:
					return loc._(qf.넎낷(), null, qf.냕낾());
				default:
					return string.Empty;
				}
			}
		}

		/// <summary>
		/// The hide entry is active when the crosshair is hidden. A mode entry is active only when
		/// the crosshair is visible and the renderer's mode equals this entry's mode, so a hidden
		/// crosshair unchecks every mode entry.
		/// </summary>
		public override bool IsActive
		{
			get
			{
				if (!synhronizationType.HasValue)
				{
					return chart.crossHairRenderer.Visible == false;
				}
				if (chart.crossHairRenderer.Visible)
				{
					return chart.crossHairRenderer.SynhronizationType == synhronizationType.Value;
				}
				return false;
			}
		}

		/// <summary>
		/// Passes the chart to the base class, which owns the reference, its disposal and the undo
		/// and redo checks.
		/// </summary>
		public CrosshairSynhronizationTypeChartCommand(Chart chart, ChartCrossHairRendererSynhronizationType? synhronizationType)
			: base(chart)
		{
			this.synhronizationType = synhronizationType;
		}

		/// <summary>
		/// Sets state rather than toggling it. Example: with type AllCharts, Execute makes the
		/// crosshair visible and sets AllCharts. The inherited Undo and Redo call this override
		/// too, so each of them applies the same setting again.
		/// </summary>
		public override void Execute()
		{
			if (!synhronizationType.HasValue)
			{
				// For the hide entry only visibility changes, and the renderer keeps its last
				// synchronization mode.
				chart.crossHairRenderer.Visible = false;
				return;
			}
			// Visibility is set before the mode, so the entry becomes active, since IsActive
			// requires both.
			chart.crossHairRenderer.Visible = true;
			chart.crossHairRenderer.SynhronizationType = synhronizationType.Value;
		}
	}
}
