/*
 * Base for order entry panels that share symbol, account and order parameters with linked panels.
 * Initialize wires the view and view model, sets a symbol-based title and registers the
 * symbols-mapping and linking services. View-model changes to Symbol, Account or
 * AdditionalParameters are published to the matching linking scope. Incoming order-parameter links
 * apply the order type before the base handling runs. LinkingState and LinkingStateChanged are
 * forwarded to the registered LinkingPluginService, so they depend on Initialize having registered
 * it.
 */
using System;
using System.Collections.Generic;
using OrderEntryPanel.ViewModels;
using OrderEntryPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;

namespace OrderEntryPanel
{
	public abstract class RegularOrderEntryPanel<TViewModel, TView> : OrderEntryPanel<TViewModel,TView>, ISymbolsMappingDependency, ILinkable
		where TViewModel: RegularOrderEntryViewModel, new()
		where TView: RegularOrderEntryView, new()
	{
		private protected virtual bool IsOrderParametersLinkingAllowed => true;

		public override void Initialize()
		{
			base.Initialize();

			View.PluginFolder = PluginInfo.FolderName;
			ViewModel.Window = Window;
			this.CustomPluginTitle = new SymbolInPluginTitle(this);

			RegisterService<SymbolsMappingPluginService>();
			// This is virtual so subclasses can register the linking service with other scopes, or
			// not register it at all.
			this.AddLinkingService();
		}

		private protected virtual void AddLinkingService()
		{
			this.RegisterService<LinkingPluginService>(s =>
			                                           {
				                                           // Only these three scopes are exchanged with linked
				                                           // panels. Each matches one of the publish calls
				                                           // below.
				                                           s.AllowedScopes =
				                                           [
					                                           LinkingScope.Symbol, LinkingScope.Account,
					                                           LinkingScope.OrderParameters
				                                           ];
			                                           });
		}

		private protected override void OnPopulate(PluginParameters args = null)
		{
			base.OnPopulate(args);

			// The "saveAction" callback is optional. When it is missing, ViewModel.SaveAction
			// keeps its previous value.
			if (args == null || !args.TryGetValue<Action<OrderEntryModel>>("saveAction", out var param))
				return;

			ViewModel.SaveAction = param;
		}

		public override void Localize()
		{
			// The title is refreshed before base localization so the symbol-based title is current
			// when localization runs.
			UpdateTitle();
			base.Localize();
		}

		private protected override void OnViewModelPropertyChanged(string propertyName)
		{
			base.OnViewModelPropertyChanged(propertyName);

			switch (propertyName)
			{
				case nameof(RegularOrderEntryViewModel.Symbol):
					OnSymbolChanged();
					break;
				case nameof(RegularOrderEntryViewModel.Account):
					OnAccountChanged();
					break;
				case nameof(RegularOrderEntryViewModel.AdditionalParameters):
					OnAdditionalParametersChanged();
					break;
			}
		}

		private void OnSymbolChanged()
		{
			this.UpdateTitle();

			// The title is updated first, so this panel shows the new symbol before linked panels
			// are told about it.
			this.PublishLinking(LinkingScope.Symbol, CurrentSymbol);
		}

		private void OnAccountChanged()
		{
			this.PublishLinking(LinkingScope.Account, CurrentAccount);
		}

		private void OnAdditionalParametersChanged()
		{
			if (!this.IsOrderParametersLinkingAllowed)
				return;

			// The argument comes from this class's override of GetOrderEntryLinkingArgument, so
			// the current order type is sent along with the base parameters.
			this.PublishLinking(LinkingScope.OrderParameters, this.GetOrderEntryLinkingArgument());
		}

		public override void OnDragDrop(NativeDragEventArgs ev)
		{
			if (ev.Data == null) return;
			// Every item is checked against both interfaces. If several items carry a non-null
			// symbol or account, the last one in the sequence wins.
			foreach (var dataObject in ev.Data)
			{
				if (dataObject is ICurrentSymbol symbol  && symbol.CurrentSymbol != null)
					this.CurrentSymbol = symbol.CurrentSymbol;

				if (dataObject is ICurrentAccount account && account.CurrentAccount != null)
					this.CurrentAccount = account.CurrentAccount;
			}
		}
		protected override List<Type> DragDropSupportedTypes
		{
			get
			{
				var types = base.DragDropSupportedTypes;
				// The symbol and account interfaces are added to whatever types the base already
				// accepts, which matches the checks in OnDragDrop.
				types.Add(typeof(ICurrentSymbol));
				types.Add(typeof(ICurrentAccount));

				return types;
			}
		}
		public void UpdateSymbols(params Symbol[] symbols)
		{
			// The symbols passed in are not used. Any mapping update just rebuilds the title from
			// the current symbol.
			this.UpdateTitle();
		}

		public LinkingState LinkingState => GetService<LinkingPluginService>().LinkingState;
		public event EventHandler<TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs.LinkingEntityEventArgs> LinkingStateChanged
		{
			add => GetService<LinkingPluginService>().LinkingStateChanged += value;
			remove => GetService<LinkingPluginService>().LinkingStateChanged -= value;
		}

		private protected override OrderEntryLinkingArgument GetOrderEntryLinkingArgument()
		{
			var result = base.GetOrderEntryLinkingArgument();
			result.OrderType = this.ViewModel.OrderType;

			return result;
		}

		private protected override void HandleOrderEntryLinkingArgument(OrderEntryLinkingArgument argument)
		{
			if (!this.IsOrderParametersLinkingAllowed)
				return;

			// A null order type in the incoming argument keeps the panel's current order type. The
			// remaining fields are still applied by the base.
			if (argument.OrderType != null)
				this.ViewModel.OrderType = argument.OrderType;

			base.HandleOrderEntryLinkingArgument(argument);
		}
	}
}
