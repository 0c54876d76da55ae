/*
 * Drives a price-action search panel whose buttons and labels are bound to HTML elements by id.
 * The user adds symbols through a symbols lookup plugin and patterns through a settings screen,
 * and each becomes a child controller kept in a list. Start drops unchecked result rows, then
 * hands the instruments and patterns to the pattern searcher. Each pattern it finds becomes a
 * table row whose first cell is a checkbox tied to the item's Keep flag. UpdateControllersState
 * recomputes which controls are enabled after every add, remove, start and finish. Child
 * controllers are initialized, populated and subscribed on creation, and unsubscribed before
 * removal or disposal.
 */
using PriceActionPlugin.Controllers.InstrumentController;
using PriceActionPlugin.Controllers.PatternViewControler;
using PriceActionPlugin.Patterns;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace PriceActionPlugin.PriceActionControler
{
	class PriceActionController : ViewController
	{
		private ButtonViewController startButton;

		private ButtonViewController stopButton;

		private ButtonViewController addSymbolsButton;

		private ButtonViewController addPatternButton;

		private ButtonViewController collapseButton;

		private LabelViewController instrumentCountLabel;

		private LabelViewController resultsCountLabel;

		private PatternSearcher patternSearcher;

		private Table table;

		private List<InstrumentController> instrumentControllers;

		private List<PatternViewController> patternControllers;

		/// <summary>
		/// Set when an instrument controller reports mouse enter and cleared on mouse leave;
		/// ShowContextMenu reads it to decide which symbol "Remove symbol" acts on.
		/// </summary>
		private InstrumentController hoveredInstrumentControler;

		private bool isCollpased;

		/// <summary>
		/// Setting this raises OnCollapsed, hides the "renderTable" element when collapsed and
		/// shows it otherwise, and swaps the dropDown and dropUp icons on the collapse button.
		/// </summary>
		private bool IsCollapsed
		{
			get => isCollpased;

			set
			{
				isCollpased = value;
				// Raised without a null check; this works because the constructor always attaches
				// an empty handler.
				OnCollapsed(isCollpased);
				BindedObject.UpdateHtml("renderTable", isCollpased ? HtmlAction.Hide : HtmlAction.Show, "close");

				if (isCollpased)
				{
					BindedObject.UpdateHtml("collapse:icon", HtmlAction.Hide, "dropDown");
					BindedObject.UpdateHtml("collapse:icon", HtmlAction.Show, "dropUp");
				}
				else
				{
					BindedObject.UpdateHtml("collapse:icon", HtmlAction.Show, "dropDown");
					BindedObject.UpdateHtml("collapse:icon", HtmlAction.Hide, "dropUp");
				}
			}
		}

		public event Action<bool> OnCollapsed;

		/// <summary>
		/// Raised without a null check in StartButton_Click and PatternSearcher_OnFinish, which
		/// relies on OnInitialize having attached its empty handler first.
		/// </summary>
		public event Action<bool> OnProcessStateChanged;

		/// <summary>
		/// Only constructs the child controllers against their element ids; they are initialized
		/// and populated later, in OnInitialize and OnPopulate. The table's edit and mouse events
		/// and its "Open on chart" menu item are hooked here, once per instance.
		/// </summary>
		public PriceActionController(IHtmlBindable bindedObject, Table table) : base(bindedObject, string.Empty)
		{
			instrumentControllers = new List<InstrumentController>();
			patternControllers = new List<PatternViewController>();

			addSymbolsButton = new ButtonViewController(BindedObject, "addSymbols");
			addPatternButton = new ButtonViewController(BindedObject, "addPattern");
			startButton = new ButtonViewController(BindedObject, "start");
			stopButton = new ButtonViewController(BindedObject, "stop");
			instrumentCountLabel = new LabelViewController(BindedObject, "instrumentsCount");
			patternSearcher = new PatternSearcher(BindedObject);
			collapseButton = new ButtonViewController(BindedObject, "collapse");
			resultsCountLabel = new LabelViewController(BindedObject, "resultsCount");
			this.table = table;

			this.table.AfterEditItem += Table_AfterEditItem;
			this.table.MouseDown += Table_MouseDown;

			((Renderer)this.table).ContextMenuItems.Add(new NativeMenuItem
			{
				Text = loc._("Open on chart"),
				Action = OnOpenChartMenuItemClick
			});

			OnCollapsed += (a) => { };
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();

			addSymbolsButton.Initialize();
			addPatternButton.Initialize();
			startButton.Initialize();
			stopButton.Initialize();
			instrumentCountLabel.Initialize();
			// No instruments exist yet, so the count starts at "0"; the results label stays blank
			// until a search starts.
			instrumentCountLabel.Text = "0";
			patternSearcher.Initialize();
			collapseButton.Initialize();
			resultsCountLabel.Initialize();
			resultsCountLabel.Text = string.Empty;

			// With no patterns or symbols yet, this leaves Start disabled and shows its tooltip.
			UpdateControllersState();

			OnProcessStateChanged += (a) => { };
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();
			addSymbolsButton.Populate();
			addPatternButton.Populate();
			startButton.Populate();
			stopButton.Populate();
			instrumentCountLabel.Populate();
			patternSearcher.Populate();
			collapseButton.Populate();
			resultsCountLabel.Populate();
		}

		protected override void SubscribeEvents()
		{
			base.SubscribeEvents();
			addSymbolsButton.Click += AddSymbolsButton_Click;
			addPatternButton.Click += AddPatternButton_Click;
			startButton.Click += StartButton_Click;
			stopButton.Click += StopButton_Click;
			patternSearcher.OnNewPattern += PatternSearcher_OnNewPattern;
			patternSearcher.OnFinish += PatternSearcher_OnFinish;
			collapseButton.Click += CollapseButton_Click;
			// The right-click handler is attached to the whole instruments container, not to each
			// instrument; hoveredInstrumentControler tells it which instrument was under the
			// mouse.
			BindedObject.AddEventHandler("instrumentsContainer", "oncontextmenu", ShowContextMenu);
		}

		protected override void UnsubscribeEvents()
		{
			base.UnsubscribeEvents();
			addSymbolsButton.Click -= AddSymbolsButton_Click;
			addPatternButton.Click -= AddPatternButton_Click;
			startButton.Click -= StartButton_Click;
			stopButton.Click -= StopButton_Click;
			patternSearcher.OnNewPattern -= PatternSearcher_OnNewPattern;
			patternSearcher.OnFinish -= PatternSearcher_OnFinish;
			collapseButton.Click -= CollapseButton_Click;
			BindedObject.RemoveEventHandler("instrumentsContainer", "oncontextmenu", ShowContextMenu);
		}

		public override void Dispose()
		{
			addSymbolsButton.Dispose();
			addPatternButton.Dispose();
			startButton.Dispose();
			stopButton.Dispose();
			instrumentCountLabel.Dispose();
			patternSearcher.Dispose();
			collapseButton.Dispose();

			// Each child is unsubscribed before it is disposed, so this controller's handlers are
			// detached from every child.
			foreach (var c in instrumentControllers)
			{
				UnsubscribeInstrumentController(c);
				c.Dispose();
			}
			foreach (var c in patternControllers)
			{
				UnsubscribePatternController(c);
				c.Dispose();
			}

			base.Dispose();
		}

		private void ShowContextMenu(string elementId, object args)
		{
			// Captured when the menu opens, so a later mouse leave, which nulls the field, does
			// not change the target of "Remove symbol".
			var hovered = hoveredInstrumentControler;
			var contextMenu = new NativeContextMenu()
			{
				MenuType = ContextMenuType.Native,
				Items = new List<NativeMenuItem>()
				{
					new NativeMenuItem()
					{
						Text = "Remove symbol",
						Enabled = hovered != null,
						Action = (NativeMenuItem arg) =>
						{
							hovered.Remove();
							UpdateControllersState();
						}
					},
					new NativeMenuSeparator(),
					new NativeMenuItem()
					{
						Text = "Remove all symbols",
						Action = (NativeMenuItem arg) =>
						{
							// Iterates over a copy, so the loop stays valid if Remove causes a
							// controller to be taken out of instrumentControllers.
							instrumentControllers.ToList().ForEach((c) =>
							{
								c.Remove();
							});

							UpdateControllersState();
						}
					}
				}
			};

			// The assembled menu and its position are handed to the ContextMenuPlugin, which
			// displays it.
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "ContextMenuPlugin",
				Parameters = new PluginParameters
				{
					{ "PARAMETER", contextMenu },
					{"POSITION", contextMenu.Position }
				}
			});
		}

		private void PatternController_OnRemoveRequested(PatternViewController obj)
		{
			UnsubscribePatternController(obj);
			patternControllers.Remove(obj);
			UpdateControllersState();
		}

		/// <summary>
		/// Unsubscribes first so the removed controller can no longer reach this controller, then
		/// refreshes the Start availability and the instrument count.
		/// </summary>
		private void InstrumentController_OnRemoveRequested(InstrumentController obj)
		{
			UnsubscribeInstrumentController(obj);
			instrumentControllers.Remove(obj);
			UpdateControllersState();
			UpdateInstrumentsCount();
		}

		private void CollapseButton_Click(object sender, EventArgs e)
		{
			IsCollapsed = !isCollpased;
		}

		private void AddSymbolsButton_Click(object sender, EventArgs e)
		{
			// The lookup opens at the button's bottom-left corner; for bounds X=10, Y=20,
			// Height=30 the point is (10, 50).
			var rectangle = addSymbolsButton.Bounds;

			var parameters = new PluginParameters()
			{
				{ "CALLBACK", new Action<IList<Symbol>>(AddSelectedInstruments) },
				{ "POSITION", new Point(rectangle.X,rectangle.Y + rectangle.Height) },
				{"SelectionMode", SelectionMode.SYMBOLS }
			};

			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "SymbolsLookupPlugin",
				Parameters = parameters
			});
		}

		private void AddPatternButton_Click(object sender, EventArgs e)
		{
			var rectangle = addPatternButton.Bounds;

			// Passes null as the pattern, unlike the edit path in
			// PatternController_OnSettingsRequested, which passes an existing one; the callback
			// adds the result through the duplicate check.
			ShowSettingsScreen(null,
				(pattern) =>
				{
					AddPattern(pattern);
				},
				new Point(rectangle.X, rectangle.Y + rectangle.Height));
		}

		private void StartButton_Click(object sender, EventArgs e)
		{
			// Snapshots the rows so they can be removed from RowsArray while looping. Rows whose
			// checkbox is unchecked are removed and disposed, and checked rows carry over into the
			// next search. The cast requires every first cell to hold a bool.
			var rowsToRemove = table.RowsArray.ToList();
			foreach (var r in rowsToRemove)
			{
				if (!(bool)r.cells[0].Value)
				{
					table.RowsArray.Remove(r);
					r.Dispose();
				}
			}

			table.UpdateAllItems(false);
			// The searcher receives fresh lists of the current instruments and patterns rather
			// than the controller lists themselves.
			patternSearcher.Start(instrumentControllers.Select(i => i.instrument).ToList(), patternControllers.Select(p => p.pattern).ToList());

			// Called after Start so the enabled states follow the searcher's IsWorking value.
			UpdateControllersState();

			// At this point the count covers only the rows kept from earlier searches.
			UpdateResultsCount();
			OnProcessStateChanged(true);
		}

		private void StopButton_Click(object sender, EventArgs e)
		{
			var parameters = new MessageBoxParameters
			{
				Message = loc._("Are you sure want to stop?"),
				Buttons = MessageBoxButton.YesNo,
				Callback = (arg) =>
				{
					// The search is stopped only if the user confirms with Yes; No leaves it
					// running.
					if (arg == MessageBoxResult.Yes)
					{
						patternSearcher.Stop();
					}
				}
			};

			Application.Instance.Notifications.ShowMessageBox(parameters);
		}

		private void PatternSearcher_OnNewPattern(object sender, PatternResult e)
		{
			// New rows start with Keep false, so unless the user ticks them they are dropped on
			// the next Start.
			table.AddItem(new PriceActionTableItem(e)
			{
				Keep = false,
			});

			// Every row, not only the new one, is made an editable checkbox on each new result.
			foreach (var tableRow in table.RowsArray)
			{
				TableCell firstCell = tableRow.cells[0];
				firstCell.ReadOnly = false;
				firstCell.QuickTableEditingInfo = new TableEditingInfo
				{
					ControlType = ControlType.CheckBox
				};
			}

			UpdateResultsCount();
		}

		private void PatternSearcher_OnFinish(object sender, EventArgs e)
		{
			// Re-enables the add buttons and child controllers and signals the end of processing
			// to listeners.
			UpdateControllersState();
			OnProcessStateChanged(false);
		}

		private void PatternController_OnSettingsRequested(PatternViewController sender, Rectangle bounds)
		{
			ShowSettingsScreen(sender.pattern,
				(pattern) =>
				{
					// The callback's argument is ignored; only the sender is repopulated so its
					// view shows its pattern's current settings.
					sender.Populate();
				},
				new Point(bounds.X, bounds.Y + bounds.Height));
		}


		private void InstrumentController_OnMouseLeave(InstrumentController obj)
		{
			hoveredInstrumentControler = null;
		}

		private void InstrumentController_OnMouseEnter(InstrumentController obj)
		{
			hoveredInstrumentControler = obj;
		}

		private void Table_AfterEditItem(object sender, TableItem item, int index, object value, int comboIndex)
		{
			// Column 0 is the checkbox column, so only its edits change Keep; the row is refreshed
			// from the item whichever column was edited.
			if (index == 0)
			{
				var vItem = (PriceActionTableItem)item;
				vItem.Keep = (bool)value;
			}

			((PriceActionTableItem)item).QuickTableRow.FillRowByItem(item);
		}

		private void Table_MouseDown(object sender, NativeMouseEventArgs e)
		{
			// Opens a chart only for a left double-click (or more clicks) when at least one row is
			// selected.
			if (e.Clicks >= 2 && table.SelectedItems.Any() && e.Button == NativeMouseButtons.Left)
			{
				OpenChart();
			}
		}

		private void OnOpenChartMenuItemClick(NativeMenuItem item)
		{
			if (table.SelectedItems.Any())
				OpenChart();
		}

		private void OpenChart()
		{
			// Only the first selected result is opened; its period and instrument are passed to
			// the chart plugin.
			var pattern = table.GetSelectedItems<PatternResult>().First();
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Marker = typeof(PriceActionController).Name,
				Name = "PriceActionScreenChart",
				Parameters = new PluginParameters
				{
					{ "PARAMETER", pattern.period },
					{ "Instrument", pattern.Instrument }
				}
			});
		}

		/// <summary>
		/// Shared by the add and edit paths; the callback, the pattern (null when adding) and the
		/// screen position go to the AddPatternScreen plugin.
		/// </summary>
		private void ShowSettingsScreen(AbstractPattern pattern, Action<AbstractPattern> callback, Point position)
		{
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "AddPatternScreen",
				Marker = typeof(PriceActionController).Name,
				Parameters = new PluginParameters
				{
					{ "CALLBACK", callback },
					{ "PARAMETER",  pattern},
					{ "POSITION", position }
				}
			});
		}

		private void SubscribeInstrumentController(InstrumentController c)
		{
			c.OnRemoveRequested += InstrumentController_OnRemoveRequested;
			c.OnMouseEnter += InstrumentController_OnMouseEnter;
			c.OnMouseLeave += InstrumentController_OnMouseLeave;
		}

		/// <summary>
		/// The exact reverse of SubscribeInstrumentController; both must stay in step, or removed
		/// controllers keep calling these handlers.
		/// </summary>
		private void UnsubscribeInstrumentController(InstrumentController c)
		{
			c.OnMouseEnter -= InstrumentController_OnMouseEnter;
			c.OnMouseLeave -= InstrumentController_OnMouseLeave;
			c.OnRemoveRequested -= InstrumentController_OnRemoveRequested;
		}

		private void SubscribePatternController(PatternViewController c)
		{
			c.OnRemoveRequested += PatternController_OnRemoveRequested;
			c.OnSettingsRequested += PatternController_OnSettingsRequested;
		}

		private void UnsubscribePatternController(PatternViewController c)
		{
			c.OnRemoveRequested -= PatternController_OnRemoveRequested;
			c.OnSettingsRequested -= PatternController_OnSettingsRequested;
		}

		/// <summary>
		/// Each symbol gets its own controller even if that symbol is already in the list.
		/// </summary>
		private void AddSelectedInstruments(IList<Symbol> instruments)
		{
			foreach (var symbol in instruments)
			{
				var controller = new InstrumentController(BindedObject, symbol);
				controller.Initialize();
				controller.Populate();
				SubscribeInstrumentController(controller);
				instrumentControllers.Add(controller);
			}

			UpdateInstrumentsCount();
			UpdateControllersState();
		}

		private void AddPattern(AbstractPattern pattern)
		{
			// Duplicate patterns are silently ignored: no controller is created and the state is
			// not refreshed.
			if (IsPatternUnique(pattern))
			{
				var controller = new PatternViewController(BindedObject, pattern);
				controller.Initialize();
				controller.Populate();
				SubscribePatternController(controller);
				patternControllers.Add(controller);

				UpdateControllersState();
			}
		}

		/// <summary>
		/// A pattern counts as a duplicate when an existing one has the same PatternType and equal
		/// setting values at every index. For example, an existing pattern with settings (14, 2)
		/// blocks a new one of the same type with (14, 2), but not one with (14, 3). The index loop
		/// assumes patterns of the same type have at least as many settings as the existing one.
		/// </summary>
		private bool IsPatternUnique(AbstractPattern pattern)
		{
			// With no patterns yet, any pattern is unique.
			if (!patternControllers.Any())
				return true;

			foreach (var controller in patternControllers)
			{
				if (pattern.PatternType != controller.pattern.PatternType)
					continue;

				var isSame = true;
				for (int i = 0; i < controller.pattern.Settings.Count; i++)
				{
					if (!controller.pattern.Settings[i].Value.Equals(pattern.Settings[i].Value))
					{
						isSame = false;
						break;
					}
				}

				if (isSame)
					return false;
			}
			return true;
		}


		private void UpdateControllersState()
		{
			// Starting needs at least one pattern and at least one symbol.
			var canStartSearch = patternControllers.Any() && instrumentControllers.Any();

			// The non-short-circuit & gives the same result as && here, since both operands are
			// plain bools.
			startButton.Enabled = !patternSearcher.IsWorking & canStartSearch;
			// The tooltip depends only on whether a pattern and a symbol exist, so it stays empty
			// during a running search even though Start is disabled.
			startButton.Tooltip = canStartSearch ? string.Empty : loc._("You need at least one pattern and symbol to start search");
			addPatternButton.Enabled = !patternSearcher.IsWorking;
			addSymbolsButton.Enabled = !patternSearcher.IsWorking;
			stopButton.Enabled = patternSearcher.IsWorking;

			foreach (var patternController in patternControllers)
			{
				patternController.Enabled = !patternSearcher.IsWorking;
			}
			foreach (var instrumentController in instrumentControllers)
			{
				instrumentController.Enabled = !patternSearcher.IsWorking;
			}

			// Both side panels get the attribute value "false" while the searcher is working and
			// "true" otherwise.
			BindedObject.UpdateHtml("leftSide", HtmlAction.AttributeChange, patternSearcher.IsWorking ? "false" : "true");
			BindedObject.UpdateHtml("rightSide", HtmlAction.AttributeChange, patternSearcher.IsWorking ? "false" : "true");
		}

		private void UpdateResultsCount()
		{
			// Counts every row in the table, including rows kept from earlier searches.
			resultsCountLabel.Text = table.RowsArray.Count.ToString();
		}

		private void UpdateInstrumentsCount()
		{
			instrumentCountLabel.Text = instrumentControllers.Count.ToString();
		}
	}
}
