/*
 * Base chart renderer whose members are all do-nothing defaults for subclasses to override:
 * drawing does nothing, the value range reports no data, and every mouse, key, cursor, tooltip and
 * context-menu hook returns false, None or null. It also holds the plotted series and the scaler,
 * and turns series values into screen points through the window's points converter.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using static TradingPlatform.PresentationLayer.Renderers.Chart.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public class ChartBaseRenderer : ILocalizable, IDisposable, IChartScaler, ICustomizable
	{
		protected const NativeModifierKeys AltModeModifierKey = NativeModifierKeys.Control;

		/// <summary>
		/// Selects which value line of the series GetPoint plots.
		/// </summary>
		private int privateSeriesLineIndex;

		protected int SeriesLineIndex
		{
			get
			{
				return privateSeriesLineIndex;
			}
			set
			{
				privateSeriesLineIndex = value;
			}
		}

		private bool privateUseInAutoScale;

		public virtual bool UseInAutoScale
		{
			get
			{
				return privateUseInAutoScale;
			}
			set
			{
				privateUseInAutoScale = value;
			}
		}

		public ChartBaseSeries Series;

		private IChartScaler privateChartScaler;

		public IChartScaler ChartScaler
		{
			get
			{
				return privateChartScaler;
			}
			set
			{
				privateChartScaler = value;
			}
		}

		private bool privateVisible;

		public virtual bool Visible
		{
			get
			{
				return privateVisible;
			}
			set
			{
				privateVisible = value;
			}
		}

		public bool AllowVisible;

		/// <summary>
		/// Never assigned here, so it stays false.
		/// </summary>
		private readonly bool storeSettingsManually;
		
		public ChartBaseRenderer()
		{
			privateVisible = true;
			AllowVisible = true;
			SeriesLineIndex = 1;
		}

		/// <summary>
		/// Drops only the references to the series and the scaler and disposes neither.
		/// </summary>
		public virtual void Dispose()
		{
			Series = null;
			ChartScaler = null;
		}

		public virtual void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
		{
		}

		/// <summary>
		/// Sets an inverted range (min above max) and returns false, so callers must check the
		/// result before using the bounds.
		/// </summary>
		public virtual bool FindMinMax(out double min, out double max, ChartWindow window)
		{
			min = double.MaxValue;
			max = double.MinValue;
			return false;
		}

		public virtual bool ProcessMouseMove(ChartMouseNativeEventArgs e)
		{
			return false;
		}

		public virtual bool ProcessMouseDown(ChartMouseNativeEventArgs e)
		{
			return false;
		}

		public virtual void ProcessMouseEnter(NativeMouseEventArgs e)
		{
		}

		public virtual bool ProcessMouseUp(ChartMouseNativeEventArgs e)
		{
			return false;
		}

		public virtual void ProcessMouseLeave(NativeMouseEventArgs e)
		{
		}

		public virtual void OnKeyDown(NativeKeyEventArgs e)
		{
		}

		public virtual void OnKeyUp(NativeKeyEventArgs e)
		{
		}

		public virtual bool ProcessMouseDoubleClick(ChartMouseNativeEventArgs e)
		{
			return false;
		}

		public virtual bool ProcessMouseClick(ChartMouseNativeEventArgs e)
		{
			return false;
		}

		public virtual bool ProcessMouseWheel(NativeMouseEventArgs e)
		{
			return false;
		}

		public virtual bool ProcessChartDragging(ChartMouseNativeEventArgs e)
		{
			return false;
		}

		public virtual NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
		{
			return null;
		}

		virtual internal NativeCursors GetCursor(ChartMouseNativeEventArgs e)
		{
			return NativeCursors.None;
		}

		virtual internal string GetToolTip(ChartMouseNativeEventArgs e)
		{
			return null;
		}

		public virtual void Localize()
		{
		}

		/// <summary>
		/// Maps the bar index to screen X and the value of the line at SeriesLineIndex to screen Y,
		/// so Series must be set before this is called.
		/// </summary>
		protected virtual PointF GetPoint(int index, ChartWindow window)
		{
			var val = Series.GetValue(index, SeriesLineIndex);

			double x = window.PointsConverter.GetScreenX(index);
			double y = window.PointsConverter.GetScreenY(val);

			return new PointF((float)x, (float)y);
		}

		/// <summary>
		/// A null series gives an empty array; otherwise there is one point per series item, in
		/// index order, each taken from the overridable GetPoint.
		/// </summary>
		protected virtual PointF[] GetPoints(ChartWindow window)
		{
			if (this.Series == null)
				return new PointF[0];

			var points = new PointF[this.Series.Count];

			for (int i = 0; i < this.Series.Count; i++)
			{
				points[i] = this.GetPoint(i, window);
			}

			return points;
		}

		/// <summary>
		/// The getter builds a new empty list on each read, and the setter discards whatever it is
		/// given.
		/// </summary>
		public virtual IList<SettingItem> Settings
		{
			get
			{
				return new List<SettingItem>();
			}
			set
			{
			}
		}

		public virtual bool StoreSettingsManually
		{
			get
			{
				return storeSettingsManually;
			}
		}

		public virtual void ThemeChanged(bool applyToTable)
		{
		}
	}
}
