/*
 * Controls one symbol row in the page: a symbol lookup, a remove button and a settings button.
 * Each child is bound to an element id derived from this controller's ElementId. The item's symbol
 * and the lookup's selection are kept in step in both directions. Button clicks are only reported
 * through events that carry the item, so the owner does the actual removal or settings work.
 * Children are created in the constructor, initialized and subscribed in OnInitialize, populated
 * in OnPopulate, and unsubscribed and disposed in Dispose.
 */
using System;
using System.Collections.Generic;
using SimulationEnvironmentControls.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SimulationEnvironmentControls.ViewControllers;

public sealed class SymbolItemViewController : TemplateViewController
{
	public event Action<SymbolItem>? RemoveSymbolItem;
	public event Action<SymbolItem>? RequestSettingsForSymbolItem;

#pragma warning disable 
	private readonly SymbolLookupViewController SymbolLookupViewController;
	private readonly ButtonViewController RemoveButtonViewController;
	private readonly ButtonViewController SettingsButtonViewController;
#pragma warning restore

	readonly SymbolItem SymbolItem;


	/// <summary>
	/// Child ids are the row's ElementId plus a fixed suffix, so rows with distinct ids never share
	/// child elements.
	/// </summary>
	public SymbolItemViewController(IHtmlBindable bindedObject, string parentId, SymbolItem SymbolItem)
		: base(bindedObject, @"SimulationEnvironmentControls/html/plugin_windows/SymbolItemControl.html", parentId)
	{
		this.SymbolItem = SymbolItem;

		// The Exclude filtration removes synthetic symbols and symbols from the three listed
		// connections from the lookup's choices.
		SymbolLookupViewController = new SymbolLookupViewController(BindedObject, ElementId + @"_SymbolLookupViewController")
		{
			Filtration = new SymbolLookupViewControllerFiltration
			{
				FiltrationType = SymbolLookupViewControllerFiltrationType.Exclude,
				SymbolTypelist = new List<SymbolType>
				{
					SymbolType.Synthetic
				},
				ConnectionTypelist = new List<ConnectionType>
				{
					ConnectionType.Kraken,
					ConnectionType.Coinbase,
					ConnectionType.Deribit
				}
			}

		};

		RemoveButtonViewController = new ButtonViewController(BindedObject, ElementId + @"_RemoveButtonViewController");
		SettingsButtonViewController = new ButtonViewController(BindedObject, ElementId + @"_SettingsButtonViewController");
	}

	/// <summary>
	/// The row's markup is removed before Dispose releases the children, and the controller is not
	/// meant to be used after this.
	/// </summary>
	public void Remove()
	{
		BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, string.Empty);
		this.Dispose();
	}

	public override void Focus()
	{
		SymbolLookupViewController?.Focus();
	}


	/// <summary>
	/// Localize element
	/// </summary>
	public override void Localize()
	{
		base.Localize();
		SymbolLookupViewController.Localize();
		RemoveButtonViewController.Tooltip = TradingPlatform.BusinessLayer.loc._(@"Remove");
		SettingsButtonViewController.Tooltip = TradingPlatform.BusinessLayer.loc._(@"Settings");
	}

	#region Overrides
	protected override void OnInitialize()
	{
		base.OnInitialize();

		this.SymbolItem.SymbolChanged += OnSymbolChanged;
		SymbolLookupViewController.Initialize();
		SymbolLookupViewController.AddHistoricaSymbols = true;
		SymbolLookupViewController.ValueChanged += OnSymbolChanged;
		// This is set after ValueChanged is subscribed. If the setter raises that event, the same
		// symbol is written back to the item, and the equality check in OnSymbolChanged ends the
		// round trip.
		SymbolLookupViewController.SelectedSymbol = this.SymbolItem.Symbol;
		 
		RemoveButtonViewController.Initialize();
		RemoveButtonViewController.Click += RemoveButtonViewControllerOnClick;

		SettingsButtonViewController.Initialize();
		SettingsButtonViewController.Click += SettingsButtonViewControllerOnClick;


	}

	protected override void OnPopulate()
	{
		base.OnPopulate();

		SymbolLookupViewController.Populate();
		RemoveButtonViewController.Populate();
		SettingsButtonViewController.Populate();
	}

	/// <summary>
	/// Handlers are detached before each child is disposed, so disposed buttons can no longer reach
	/// this controller.
	/// </summary>
	public override void Dispose()
	{
		SymbolLookupViewController.ValueChanged -= OnSymbolChanged;
		SymbolLookupViewController.Dispose();
		RemoveButtonViewController.Click -= RemoveButtonViewControllerOnClick;
		RemoveButtonViewController.Dispose();
		SettingsButtonViewController.Click -= SettingsButtonViewControllerOnClick;
		SettingsButtonViewController.Dispose();
		base.Dispose();
	}
	#endregion Overrides

	/// <summary>
	/// Change symbol in viewcontroller
	/// </summary>
	private void OnSymbolChanged()
	{
		if (SymbolLookupViewController == null)
			return;

		// Skipping an equal symbol stops the item and the lookup from updating each other
		// endlessly.
		if (SymbolItem.Symbol == SymbolLookupViewController.SelectedSymbol)
			return;

		SymbolLookupViewController.SelectedSymbol = SymbolItem.Symbol;
	}

	/// <summary>
	/// Save selected symbol to the item
	/// </summary>
	private void OnSymbolChanged(ViewController _)
	{
		// If the lookup is null, the item's symbol becomes null.
		SymbolItem.Symbol = SymbolLookupViewController?.SelectedSymbol;
	}

	private void RemoveButtonViewControllerOnClick(object Sender, EventArgs EventArgs)
	{
		RemoveSymbolItem?.Invoke(SymbolItem);
	}

	private void SettingsButtonViewControllerOnClick(object Sender, EventArgs EventArgs)
	{
		RequestSettingsForSymbolItem?.Invoke(SymbolItem);
	}
}
