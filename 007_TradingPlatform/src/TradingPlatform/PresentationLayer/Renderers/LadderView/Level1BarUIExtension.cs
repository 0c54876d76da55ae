/*
 * Holds two data types for ladder interaction: a bag of values for a chart trading operation
 * (price, orders to close, a callback and a cancel callback, order parameters), and mouse event
 * args that copy a native event's button, clicks, position and wheel delta.
 */
using System.Collections;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
	public class ChartTradingOperationValues
	{
		public double price;

		public bool ts;

		public List<Order> OrdersToClose;

		public System.Action CancelCallback;

		public System.Action Callback;

		public Hashtable placeOrderParams;
	}
	public class ScalperMouseNativeEventArgs : NativeMouseEventArgs
	{
		private bool needRedraw;

		private bool needMouseCapture;

		private bool needRecalculateItems;

		public bool NeedRedraw
		{
			get
			{
				return needRedraw;
			}
			set
			{
				needRedraw = value;
			}
		}

		public bool NeedMouseCapture
		{
			get
			{
				return needMouseCapture;
			}
			set
			{
				needMouseCapture = value;
			}
		}

		public bool NeedRecalculateItems
		{
			get
			{
				return needRecalculateItems;
			}
			set
			{
				needRecalculateItems = value;
			}
		}

		/// <summary>
		/// The three added flags (redraw, mouse capture, item recalculation) all start false; only
		/// NeedRedraw is set explicitly.
		/// </summary>
		public ScalperMouseNativeEventArgs(NativeMouseEventArgs ev)
			: base(ev.Button, ev.Clicks, ev.X, ev.Y, ev.Delta)
		{
			NeedRedraw = false;
		}
	}
}
