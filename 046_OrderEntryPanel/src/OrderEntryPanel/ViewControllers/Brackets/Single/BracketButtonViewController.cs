/*
 * Drives a button that shows one bracket, whose kind and names come from the injected behavior,
 * and opens a popup to edit it. The data-bound Symbol, Account and Show decide visibility through
 * CheckIsAllowed, while Bracket decides the caption and its red or green text class. A click sends
 * an open-plugin command for SingleBracketPopup, handing over the behavior and this controller as
 * the bindable object.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors;

namespace OrderEntryPanel.ViewControllers.Brackets.Single;

public class BracketButtonViewController : ButtonViewController, IBracketViewController
{
	private const string CLASS_RED_TEXT = "redtxt";
	private const string CLASS_GREEN_TEXT = "greentxt";
	
	private Symbol symbol;
	private Account account;
	private SlTpHolder bracket;
	private bool show;
	private readonly IBracketBehavior behavior;

	public BracketButtonViewController(IBracketBehavior behavior, IHtmlBindable bindedObject, string elementId)
		: base(bindedObject, elementId)
	{
		this.behavior = behavior;
	}

	[Bindable("symbol")]
	public Symbol Symbol
	{
		get => symbol;
		set
		{
			// Only a real change of symbol re-evaluates whether the button may be shown; the
			// account setter below works the same way.
			if (!SetValue(ref symbol, value)) return;
			CheckIsAllowed();
		}
	}

	[Bindable("account")]
	public Account Account
	{
		get => account;
		set
		{
			if (!SetValue(ref account, value)) return;
			CheckIsAllowed();
		}
	}

	[Bindable("bracket")]
	public SlTpHolder Bracket
	{
		get => bracket;
		set
		{
			// A new bracket rewrites the caption only; visibility does not depend on it.
			if (!SetValue(ref bracket, value)) return;
			FormatButtonText();
		}
	}
	
	[Bindable("show")]
	public bool Show
	{
		get => show;
		set
		{
			// Visibility is recomputed even when Show did not change, combining Show with the
			// checks in CheckIsAllowed.
			SetValue(ref show, value);
			CheckIsAllowed();
		}
	}

	/// <summary>
	/// Shows the button only when Show is set, symbol and account both exist on the same
	/// connection, a price measurement can be found for them and the behavior allows it. Each early
	/// return still runs the finally block, and an exception leaves allowed at its last assigned
	/// value, so Visible is set either way.
	/// </summary>
	private void CheckIsAllowed()
	{
		var allowed = true;
		try
		{
			if (Symbol == null || Account == null || Symbol.ConnectionId != Account.ConnectionId)
			{
				allowed = false;
				return;
			}
			var measurement = BracketViewController.BracketViewController.FindPriceMeasurement(Symbol, Account, null, false, false);
			if (!measurement.HasValue)
			{
				allowed = false;
				return;
			}
			allowed = behavior.IsAllowed(Symbol, Account, null);
		}
		catch {}
		finally
		{
			Visible = Show && allowed;
		}
	}

	public void OnTimerTick()
	{
	}

	public void Localize()
	{
		FormatButtonText();
	}

	protected override void SubscribeEvents()
	{
		base.SubscribeEvents();
		Click += OnClick;
	}

	protected override void UnsubscribeEvents()
	{
		base.UnsubscribeEvents();
		Click -= OnClick;
	}

	private void OnClick(object sender, EventArgs e)
	{
		if (!Enabled) return;

		// The popup is anchored at the middle of the button's bottom edge, e.g. Left 100, Right
		// 180, Bottom 40 gives (140, 40).
		var parameters = new PluginParameters
		{
			["POSITION"] = new Point((Bounds.Left + Bounds.Right) / 2, Bounds.Bottom),
			["behavior"] = behavior,
			["bindable"] = this
		};
		Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
		{
			Name = "SingleBracketPopup",
			Parameters = parameters
		});
	}

	private void FormatButtonText()
	{
		var name = behavior.ShortName;

		if (Bracket == null)
		{
			Text = loc._("No " + name);
			RemoveClass(CLASS_RED_TEXT);
			RemoveClass(CLASS_GREEN_TEXT);
			return;
		}

		var text = Bracket.Format(Symbol);
		// Slim mode shows only the formatted bracket; otherwise it is prefixed with the short
		// name, or "Tr." plus the name for a trailing bracket, and SL brackets get red text while
		// all others get green.
		Text = SlimModeEnabled ? text : $"{loc._(Bracket.IsTrailing ? $"Tr. {name}" : name)}: {text}";
		AddClass(Bracket.Type == CloseOrderType.SL ? CLASS_RED_TEXT : CLASS_GREEN_TEXT);
	}

    #region Members

    bool IBracketViewController.Visible
    {
	    get => Visible;
	    set => Visible = value;
    }

    void IBracketViewController.Initialize()
    {
	    this.Initialize();
    }

    void IBracketViewController.Populate()
    {
	    this.Populate();
    }

    #endregion
}
