/*
 * Abstract order entry panel that fills its view model from whatever the panel was opened with,
 * and offers a right-click menu for saving, applying, renaming and removing order templates.
 * OnPopulate first tries the default template; when that declines, GetModelForPopulate builds a
 * model from, in order of priority, a duplicated model, a passed model, a trading signal, or
 * request parameters and defaults. The symbol, account and settings properties all delegate to the
 * view model, so the setters need it to exist. For the order-parameters linking scope, the panel
 * hands out a deep copy of its additional parameters and applies incoming ones while flagging the
 * view model as populating.
 */
namespace OrderEntryPanel
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using Business;
	using Models;
	using Models.Misc;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Utils;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
	using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
	using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
	using ViewModels;
	using Views;

	/// <summary>
	/// Represents an order entry panel.
	/// </summary>
	/// <typeparam name="TViewModel">The type of the view model.</typeparam>
	/// <typeparam name="TView">The type of the view.</typeparam>
	public abstract class OrderEntryPanel<TViewModel, TView> : OrderEntry<TViewModel, TView>, ILinkingArgumentProvider, ILinkingArgumentHandler
	where TViewModel : OrderEntryViewModel, new()
	where TView : IOrderEntryView, new()
	{
		/// <inheritdoc />
		public override Symbol CurrentSymbol
		{
			// The getter tolerates a missing view model by returning null, but the setter has no
			// such guard.
			get => ViewModel?.Symbol;
			set => ViewModel.Symbol = value;
		}

		/// <inheritdoc />
		public override Account CurrentAccount
		{
			get => ViewModel?.Account;
			set => ViewModel.Account = value;
		}

		/// <inheritdoc />
		public override IList<SettingItem> Settings
		{
			get
			{
				// Appends the view model's items to the list from the base, while the setter hands
				// the same whole list to both base and view model.
				var settings = base.Settings;
				settings.AddRange(ViewModel.Settings);
				return settings;
			}

			set
			{
				base.Settings = value;
				ViewModel.Settings = value;
			}
		}

		/// <inheritdoc />
		public override void Initialize()
		{
			base.Initialize();

			// Right-clicking the browser element "panel" opens this panel's own context menu
			// through OnContextMenu.
			Window.Browser.AddEventHandler("panel", "oncontextmenu", OnContextMenu);
		}

		/// <inheritdoc />
		private protected override void OnPopulate(PluginParameters? args = null)
		{
			// The template path takes precedence, and a model is built from args only when it
			// declines; Localize runs in both cases.
			if (!PopulateFromTemplateIfAllowed(args))
			{
				var model = GetModelForPopulate(args);
				ViewModel.Populate(model);
			}

			Localize();
		}

		/// <summary>
		/// Populates the model from template if allowed.
		/// Adds the ability to populate the model from the default template when the panel is just created and no model is passed.
		/// </summary>
		/// <returns>
		/// True if populated from the template, false otherwise.
		/// </returns>
		private bool PopulateFromTemplateIfAllowed(PluginParameters? args = null)
		{
			// Any explicit input, whether request parameters, a duplicated model, a passed model
			// or a signal, makes the default template be skipped.
			if (args?.ContainsKey("OrderRequestParameters") == true)
			{
				return false;
			}

			if (args != null &&
				args.TryGetValue("DUPLICATE_PARAMETER", out OrderEntryModel model))
			{
				return false;
			}

			if (args != null &&
				args.TryGetValue("PARAMETER", out model))
			{
				return false;
			}

			// PARAMETER is checked a second time with another type because the same key can carry
			// either a model or a trading signal.
			if (args != null &&
				args.TryGetValue("PARAMETER", out TradingSignal signal))
			{
				return false;
			}

			if (OrderEntryViewModel.IsDefaultTemplateExists == false)
			{
				return false;
			}

			// The template is only used when the view model has no real symbol, meaning it is null
			// or in the Fake state. A panel already showing a live symbol keeps its state.
			var symbol = ViewModel.Symbol;
			if (symbol != null && symbol.State != BusinessObjectState.Fake)
			{
				return false;
			}

			PopulateFromTemplate(OrderEntryViewModel.GetDefaultTemplate(), args);
			return true;
		}

		private void PopulateFromTemplate(OrderEntryTemplate template, PluginParameters? args = null)
		{
			// The template itself is mutated: its symbol becomes the current or default one, and
			// then SYMBOL and ACCOUNT args override it. Called from the Apply menu item without
			// args, this keeps the panel's current symbol rather than the one stored in the
			// template.
			template.OrderEntryModel.OrderParameters.Symbol = ViewModel.Symbol ?? GetDefaultSymbol();
			if (args != null)
			{
				if (args.TryGetValue("SYMBOL", out Symbol symbol))
				{
					template.OrderEntryModel.OrderParameters.Symbol = symbol;
				}

				if (args.TryGetValue("ACCOUNT", out Account account))
				{
					template.OrderEntryModel.OrderParameters.Account = account;
				}
			}

			ViewModel.PopulateTemplate(template);
		}

		/// <inheritdoc />
		private protected override OrderEntryModel GetModelForPopulate(PluginParameters? args = null)
		{
			// The priority order is DUPLICATE_PARAMETER model, then a PARAMETER model, then a
			// PARAMETER signal that converts successfully, then the request-parameter and defaults
			// path below.
			if (args?.GetParam("DUPLICATE_PARAMETER") is OrderEntryModel result)
			{
				return result;
			}

			if (args?.GetParam("PARAMETER") is OrderEntryModel model)
			{
				return model;
			}

			if (args?.GetParam("PARAMETER") is TradingSignal signal)
			{
				if (TryCreateModel(signal, out model))
				{
					return model;
				}
			}

			var requestParameters = args?.GetParam("OrderRequestParameters") as PlaceOrderRequestParameters;
			if (requestParameters != null)
			{
				ViewModel.PriceApplyingBehavior = OrderEntryPriceApplyingBehavior.ModelPriceFirstTime;
			}

			// The symbol falls back through the request symbol, then the panel's current symbol,
			// then the SYMBOL arg, then the application default.
			var symbol = requestParameters?.Symbol ?? CurrentSymbol ?? args.GetValue("SYMBOL", GetDefaultSymbol());
			// Request parameters are copied into a new object, so the caller's instance is not
			// modified by the assignments below.
			var orderParameters = requestParameters != null
				? new PlaceOrderRequestParameters(requestParameters)
				: new PlaceOrderRequestParameters();
			orderParameters.Symbol = symbol;
			orderParameters.Account = requestParameters?.Account ?? CurrentAccount ?? args.GetValue("ACCOUNT", symbol?.GetDefaultAccount());
			// Without request parameters, the order type is the symbol's first allowed type, and
			// it is null when there is no symbol or no allowed types.
			orderParameters.OrderTypeId = requestParameters?.OrderTypeId ?? symbol?.GetAlowedOrderTypes()?.FirstOrDefault()?.Id;
			// Order settings are generated only for freshly created parameters, since copied
			// request parameters keep their own. Quantity formatting follows the application's
			// lots setting for the symbol type.
			if (requestParameters == null && orderParameters.OrderType != null)
			{
				orderParameters.AdditionalParameters = orderParameters.OrderType.GetOrderSettings(orderParameters, new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType) });
			}

			return new OrderEntryModel { OrderParameters = orderParameters };
		}

		private static Symbol GetDefaultSymbol()
		{
			// The configured default symbol is used when present; otherwise the first loaded
			// symbol is taken.
			var defaultSymbolInfo = Application.Instance.Settings.GetDefaultSymbol();
			if (defaultSymbolInfo == null)
			{
				// The Symbols collection must exist at this point.
				return Core.Instance.Symbols.FirstOrDefault();
			}

			return Core.Instance.GetSymbol(defaultSymbolInfo.CreateInfo());
		}

		/// <inheritdoc />
		public override object GetDuplicateParameters()
		{
			// A duplicated panel receives this model, which GetModelForPopulate picks first under
			// DUPLICATE_PARAMETER.
			return ViewModel.GetModel();
		}

		/// <inheritdoc />
		protected override void ShowContextMenu(NativeContextMenu contextMenu)
		{
			if (LayoutItem != null)
			{
				LayoutItem.Visible = false;
			}

			base.ShowContextMenu(contextMenu);
		}

		private void OnContextMenu(string elementId, object? args = null)
		{
			var contextMenu = new NativeContextMenu
			{
				Items = GetContextMenu(),
			};

			ShowContextMenu(contextMenu);
		}

		private protected virtual List<NativeMenuItem> GetContextMenu()
		{
			var contextMenu = new List<NativeMenuItem>
			{
				new NativeMenuItem
				{
					Text = loc._("Set order as default"),
					Action = _ =>
					{
						// Snapshots the current view model into a template, stores it as the
						// default, and makes its quantity the view model's default quantity.
						var template = new OrderEntryTemplate(ViewModel);
						OrderEntryViewModel.SetDefaultTemplate(template);
						ViewModel.DefaultQuantity = template.OrderEntryModel.OrderParameters.Quantity;
					},
				},
				new NativeMenuItem
				{
					Text = loc._("Save order template"),
					Enabled = OrderEntryTemplateCache.Instance.AllowToAddItems,
					Action = _ =>
					{
						// With no saved templates, a plain rename dialog names the first one.
						// Otherwise a list dialog lets the user either save under a new name,
						// limited by MaxLimitItems, or replace an existing template.
						if (OrderEntryTemplateCache.Instance.HasItems == false)
						{
							Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
							{
								Name = "RenamePlugin",
								Marker = ID,
								Parameters = new PluginParameters("PARAMETER", new Renamable {AllowEmptyName = false, Name = "New template"})
									.Add("TITLE", loc._("Create template"))
									.Add("TEXT", loc._("Name"))
									.Add("CALLBACK", new Action<IRenamable>(n => OrderEntryTemplateCache.Instance.AddTemplate(new OrderEntryTemplate(ViewModel, n.Name)))),
							});
						}
						else
						{
							Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
							{
								Name = "ListItemsCreatorPlugin",
								Marker = ID,
								Parameters = new PluginParameters()
									.Add("TITLE", loc._("Create template"))
									.Add("availableLists", OrderEntryTemplateCache.Instance.Cache.Keys.ToList())
									.Add("maxListLimit", OrderEntryTemplateCache.Instance.MaxLimitItems)
									.Add("defaultName", "New template")
									.Add("OnSaveClick", new Action<string>(newName => OrderEntryTemplateCache.Instance.AddTemplate(new OrderEntryTemplate(ViewModel, newName))))
									.Add("OnReplaceClick", new Action<string>(replaceName => OrderEntryTemplateCache.Instance.ReplaceTemplate(replaceName, new OrderEntryTemplate(ViewModel, replaceName)))),
							});
						}
					},
				},
				new NativeMenuSeparator(),
			};
			var orderTemplates = OrderEntryTemplateCache.Instance.Cache.Values.ToList();

			// Natural sort ignoring case, so "Template 2" is listed before "Template 10".
			var textWithNumbersComparer = new DotNetNaturalSortComparer(StringComparison.InvariantCultureIgnoreCase);
			orderTemplates.Sort((l, r) => textWithNumbersComparer.Compare(l.Name, r.Name));

			foreach (var orderTemplate in orderTemplates)
			{
				// Each template gets its own submenu, and the lambdas capture this iteration's
				// template. Rename passes the old name captured here together with the new name
				// from the dialog.
				contextMenu.Add(new NativeMenuItem
				{
					Text = orderTemplate.Name,
					Items = new List<NativeMenuItem>
					{
						new NativeMenuItem
						{
							Text = loc._("Apply"),
							Action = _ => { PopulateFromTemplate(new OrderEntryTemplate(orderTemplate)); },
						},
						new NativeMenuSeparator(),
						new NativeMenuItem
						{
							Text = loc._("Rename"),
							Action = _ => Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
							{
								Name = "RenamePlugin",
								Marker = ID,
								Parameters = new PluginParameters("PARAMETER", new Renamable {AllowEmptyName = false, Name = orderTemplate.Name})
									.Add("TITLE", loc._("Create template"))
									.Add("TEXT", loc._("Name"))
									.Add("CALLBACK", new Action<IRenamable>(n => OrderEntryTemplateCache.Instance.RenameTemplate(orderTemplate.Name, n.Name))),
							}),
						},
						new NativeMenuItem
						{
							Text = loc._("Remove"),
							Action = _ => OrderEntryTemplateCache.Instance.RemoveTemplate(orderTemplate.Name),
						},
					},
				});
			}

			return contextMenu;
		}

		/// <inheritdoc />
		public bool TryGetLinkingArgument(LinkingScope scope, out object? argument)
		{
			// Only the order-parameters scope yields an argument; for other scopes the argument
			// stays null and false is returned.
			argument = null;
			if (scope is OrderParametersLinkingScope)
			{
				argument = GetOrderEntryLinkingArgument();
				return true;
			}

			return false;
		}

		/// <inheritdoc />
		public bool HandleLinkingArgument(LinkingScope scope, object? argument)
		{
			// The scope counts as handled even when the argument is not an
			// OrderEntryLinkingArgument, in which case nothing is applied.
			if (scope is OrderParametersLinkingScope)
			{
				if (argument is OrderEntryLinkingArgument linkingArgument)
				{
					try
					{
						// The flag is raised for the duration of the update and cleared in
						// finally, so it resets even if the handler throws.
						ViewModel.IsPopulatingNow = true;
						HandleOrderEntryLinkingArgument(linkingArgument);
					}
					finally
					{
						ViewModel.IsPopulatingNow = false;
					}
				}

				return true;
			}

			return false;
		}

		/// <summary>
		/// Gets the order entry linking argument.
		/// </summary>
		/// <returns>The order entry linking argument.</returns>
		private protected virtual OrderEntryLinkingArgument GetOrderEntryLinkingArgument()
		{
			// A deep copy gives the receiver its own parameter objects; the list is null when the
			// view model has no additional parameters.
			return new OrderEntryLinkingArgument
			{
				OrderParameters = ViewModel.AdditionalParameters?.DeepCopy()?.ToList(),
			};
		}

		/// <summary>
		/// Handles the order entry linking argument.
		/// </summary>
		/// <param name="argument">The argument to handle.</param>
		private protected virtual void HandleOrderEntryLinkingArgument(OrderEntryLinkingArgument argument)
		{
			// A missing parameter list leaves the view model untouched, and so does a view model
			// without additional parameters.
			if (argument.OrderParameters == null)
			{
				return;
			}

			ViewModel.AdditionalParameters?.UpdateValues(argument.OrderParameters, share: false);
		}

		private static bool TryCreateModel(TradingSignal signal, out OrderEntryModel model)
		{
			model = null;
			try
			{
				// Failures such as a missing symbol or order type throw inside
				// CreateRequestParameters. They surface as an error notification and a false
				// result, so GetModelForPopulate falls through to its default path.
				var orderParameters = CreateRequestParameters(signal);
				if (orderParameters == null)
				{
					return false;
				}

				// Single mode applies when there is at most one stop loss and at most one take
				// profit; for example, two take profits select Multiple. Both settings objects are
				// given the same item lists.
				var bracketsMode = orderParameters.StopLossItems.Count <= 1 && orderParameters.TakeProfitItems.Count <= 1
					? BracketsMode.Single
					: BracketsMode.Multiple;

				model = new OrderEntryModel
				{
					OrderParameters = orderParameters,
					BracketsParameters = new OrderEntryBracketsParameters
					{
						BracketsMode = bracketsMode,
						SingleBracketsSettings = new BracketsSettings
						{
							StopLossItems = orderParameters.StopLossItems,
							TakeProfitItems = orderParameters.TakeProfitItems,
						},
						MultipleBracketsSettings = new BracketsSettings
						{
							StopLossItems = orderParameters.StopLossItems,
							TakeProfitItems = orderParameters.TakeProfitItems,
						},
					},
				};
				return true;
			}
			catch (Exception e)
			{
				Application.Instance.Notifications.ShowError(e.GetFullMessageRecursive());
				return false;
			}
		}

		private static PlaceOrderRequestParameters CreateRequestParameters(TradingSignal signal)
		{
			if (!signal.TryFindSymbol(out var symbol))
			{
				throw new InvalidOperationException($"Can't find symbol for {signal}");
			}

			// The first allowed order type whose behavior matches the signal is taken, and having
			// none is an error.
			var orderType = symbol.GetAlowedOrderTypes().FirstOrDefault(ot => ot.Behavior == signal.OrderTypeBehavior);
			if (orderType == null)
			{
				throw new InvalidOperationException($"Can't find order type for {signal.OrderTypeBehavior} behavior");
			}

			var parameters = new PlaceOrderRequestParameters
			{
				Symbol = symbol,
				Account = Application.Instance.Settings.GetDefaultAccount(symbol),
				OrderTypeId = orderType.Id,
			};
			parameters.AdditionalParameters = orderType.GetOrderSettings(parameters, new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType) });
			parameters.Side = signal.Side;

			// Limit orders carry the entry as their price, while every other behavior uses it as
			// the trigger price.
			if (signal.OrderTypeBehavior == OrderTypeBehavior.Limit)
			{
				parameters.Price = signal.EntryPrice;
			}
			else
			{
				parameters.TriggerPrice = signal.EntryPrice;
			}

			// NaN or default stop prices add no stop loss. Price-measured types get the stop price
			// itself; otherwise the tick distance from entry is used, made non-negative. For
			// example, entry 100 and stop 99.5 with a 0.25 tick give 2.
			if (!signal.StopPrice.IsNanOrDefault())
			{
				var value = orderType.SLTPPriceMeasurement == PriceMeasurement.Price
					? signal.StopPrice
					: Math.Abs(symbol.CalculateTicks(signal.EntryPrice, signal.StopPrice));
				parameters.StopLoss = SlTpHolder.CreateSL(value, orderType.SLTPPriceMeasurement);
			}

			// The target follows the same rule as the stop, producing a take profit as an absolute
			// price or as a non-negative tick distance from entry.
			if (!signal.TargetPrice.IsNanOrDefault())
			{
				var value = orderType.SLTPPriceMeasurement == PriceMeasurement.Price
					? signal.TargetPrice
					: Math.Abs(symbol.CalculateTicks(signal.EntryPrice, signal.TargetPrice));
				parameters.TakeProfit = SlTpHolder.CreateTP(value, orderType.SLTPPriceMeasurement);
			}

			return parameters;
		}
	}
}
