/*
 * Shows one connection's symbol search results as a collapsible group of instrument rows.
 * Populating writes the connection name and a "Searching..." status, then queues a search that
 * replaces the previous rows. Each search is chained as a continuation of the previous populate
 * task, so repeated populates run one after another instead of overlapping. The row list is
 * guarded by controllersLock and copied before iteration, so header clicks and collapse-all can
 * run while a search is still adding rows. Clicking a row's header collapses the other rows and
 * raises InstrumentControllerOpened.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SearchPanelPlugin.ViewControllers
{
	/// <summary>
	/// Control with search results for given connection
	/// </summary>
	internal class ConnectionViewController : SideBarPlugin.ViewControllers.CollapserViewController
	{
		/// <summary>
		/// Matches are trimmed before sorting, so with 80 matches the first 50 returned by the
		/// search are kept and then sorted.
		/// </summary>
		private const int MAX_SYMBOLS_COUNT = 50;
		private const string TEMPLATEITEM_HEADER = "header";
		private const string TEMPLATEITEM_CONNECTION_NAME = "connection_name";
		private const string TEMPLATEITEM_SEARCH_STATUS = "search_status";
		private const string TEMPLATEITEM_COLLAPSER_ARROW = "collapser_arrow";
		private const string TEMPLATEITEM_INSTRUMENTS = "instruments";
		private const string STYLE_CSS_CLASS_OPEN = "open";
		/// <summary>
		/// Added to the collapser arrow while searching and removed only once rows exist, so the
		/// arrow stays hidden when nothing matched.
		/// </summary>
		private const string STYLE_CSS_CLASS_NONE = "none";


		/// <summary>
		/// Raised after any row's header click, once the other rows have been collapsed.
		/// </summary>
		public event Action<ConnectionViewController> InstrumentControllerOpened;

		public SideBarPlugin.ViewControllers.ConnectionObject Connection { get; private set; }
		/// <summary>
		/// Read when the queued search actually runs, not when OnPopulate is called, so a change
		/// made before the continuation starts affects that search.
		/// </summary>
		public string FilterName { get; set; }
		private readonly IList<IPluginInfoBase> Plugins;
		/// <summary>
		/// Shared with the search continuation; every access in this class goes through
		/// controllersLock.
		/// </summary>
		public List<InstrumentViewController> InstrumentControllers { get; set; }
		private readonly object controllersLock = new object();
		/// <summary>
		/// Starts as a completed task so the first populate's continuation can start at once; later
		/// populates queue behind it.
		/// </summary>
		private Task populateTask = Task.FromResult(0);

		public ConnectionViewController(IHtmlBindable bindedObject, SideBarPlugin.ViewControllers.ConnectionObject connection, string filterName, IList<IPluginInfoBase> plugins)
			: base(bindedObject, "connection_collapser")
		{
			Connection = connection;
			FilterName = filterName;
			InstrumentControllers = new List<InstrumentViewController>();
			Plugins = plugins;
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();
			BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_CONNECTION_NAME, HtmlAction.SetValue, Connection.Name);
			BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_COLLAPSER_ARROW, HtmlAction.Add, STYLE_CSS_CLASS_NONE);
			BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_SEARCH_STATUS, HtmlAction.SetValue, loc._("Searching..."));

			// The reassignment is locked so two concurrent populates both chain onto the same task
			// instead of one replacing the other's continuation.
			lock (controllersLock)
				populateTask = populateTask.ContinueWith(_ =>
			{
				List<InstrumentViewController> oldControllers;
				lock (controllersLock)
				{
					// Old rows are taken and cleared under the lock, then unsubscribed and
					// disposed outside it, so click handlers never see rows that are being
					// disposed.
					oldControllers = InstrumentControllers.ToList();
					InstrumentControllers.Clear();
				}
				foreach (var instrument in oldControllers)
				{
					instrument.ControllerClick -= Instrumenr_ControllerClick;
					instrument.Dispose();
				}

				// Clear old search results
				BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_INSTRUMENTS, HtmlAction.SetValue, string.Empty);
				// If the search throws, the continuation faults and the status stays
				// "Searching..."; the next populate still runs, because ContinueWith without
				// options runs after a faulted task too.
				var matches = new List<Symbol>(Connection.SearchSymbols(FilterName));
				if (matches == null || matches.Count == 0)
				{
					BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_SEARCH_STATUS, HtmlAction.SetValue, loc._("No matches"));
					return;
				}

				matches = matches.Take(MAX_SYMBOLS_COUNT).ToList();
				// Uses Symbol's default comparison.
				matches.Sort();
				foreach (var instrument in matches)
				{
					// Each row is rendered into this group's instruments container and receives
					// the same filter, so its match highlighting agrees with the search.
					var controller = new InstrumentViewController(BindedObject, instrument, ElementId + ":" + TEMPLATEITEM_INSTRUMENTS, FilterName, Plugins);
					controller.Initialize();
					controller.Populate();
					controller.ControllerClick += Instrumenr_ControllerClick;
					// Rows are added one at a time, so a snapshot taken during the search can
					// contain only part of the results.
					lock (controllersLock)
						InstrumentControllers.Add(controller);
				}

				BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_SEARCH_STATUS, HtmlAction.SetValue, string.Empty);
				BindedObject.UpdateHtml(ElementId + ":" + TEMPLATEITEM_COLLAPSER_ARROW, HtmlAction.Remove, STYLE_CSS_CLASS_NONE);
			});
		}

		/// <summary>
		/// obj is the clicked row; every other row is collapsed whether the clicked one just opened
		/// or closed.
		/// </summary>
		private void Instrumenr_ControllerClick(SideBarPlugin.ViewControllers.CollapserViewController obj)
		{
			List<InstrumentViewController> items;
			lock (controllersLock)
				items = InstrumentControllers.ToList();
			foreach (var item in items)
			{
				if(item != obj)
					item.Collapsed = true;
			}
			InstrumentControllerOpened?.Invoke(this);
		}

		/// <summary>
		/// Collapses only the rows present in the snapshot; rows added by a search still in
		/// progress are not affected.
		/// </summary>
		internal void CollapseAllInstrumentControllers()
		{
			List<InstrumentViewController> items;
			lock (controllersLock)
				items = InstrumentControllers.ToList();
			foreach (var item in items)
			{
				item.Collapsed = true;
			}

		}
	}
}
