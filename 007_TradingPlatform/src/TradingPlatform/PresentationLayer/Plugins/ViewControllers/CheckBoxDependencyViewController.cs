/*
 * Extends a checkbox with dependent controllers, each paired with a delegate that receives this
 * checkbox and that dependent. EnabilityDependencyDelegate, for example, ties the dependent's
 * Enabled to Checked. The delegates run on every Checked set, on initialize, and after Enabled or
 * Visible turns on, once that flag has been copied to every dependent. Unless FIX_BEHAIVOUR is
 * set, dependents are initialized and populated along with this controller; they are always
 * disposed with it.
 */
using System;
using System.Collections.Generic;
using System.Web;
using TradingPlatform.BusinessLayer.DataBinding;
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;
public sealed class CheckBoxDependencyViewController : CheckBoxViewController
{
	private bool fixBehaviour;
	private IDictionary<ViewController, ViewControllerDependencyDelegate> delegateByController;
	public override bool Checked
	{
		get
		{
			return base.Checked;
		}
		set
		{
			// The delegates rerun on every set, even when the value is unchanged and the base
			// setter skips its own work.
			base.Checked = value;
			OnValueChanged();
		}
	}
	public bool FIX_BEHAIVOUR
	{
		get
		{
			return fixBehaviour;
		}
		set
		{
			fixBehaviour = value;
		}
	}
	public CheckBoxDependencyViewController(IHtmlBindable bindedObject, string elementId, IDictionary<ViewController, ViewControllerDependencyDelegate> delegateByController)
		: base(bindedObject, elementId)
	{
		// The dictionary reference is stored as given, so Dispose also clears the caller's
		// instance.
		this.delegateByController = delegateByController ?? throw new ArgumentNullException("E6EAE5E5BB09546BFDFEF72542646E462");
	}
	protected override void OnInitialize()
	{
		base.OnInitialize();
		if (!FIX_BEHAIVOUR)
		{
			foreach (ViewController key in delegateByController.Keys)
			{
				key.Initialize();
			}
		}
		OnValueChanged();
	}
	protected override void OnPopulate()
	{
		base.OnPopulate();
		if (FIX_BEHAIVOUR)
		{
			return;
		}
		foreach (ViewController key in delegateByController.Keys)
		{
			key.Populate();
		}
	}
	protected override void UpdateEnability()
	{
		base.UpdateEnability();
		if (delegateByController == null)
		{
			return;
		}
		foreach (ViewController key in delegateByController.Keys)
		{
			key.Enabled = Enabled;
		}
		// Enabled is copied first, and the delegates may then override it. With the parent enabled
		// but unchecked and EnabilityDependencyDelegate in use, a dependent goes to true and then
		// back to false. When the parent is disabled, dependents simply stay disabled.
		if (!Enabled)
		{
			return;
		}
		OnValueChanged();
	}
	protected override void UpdateVisibility()
	{
		base.UpdateVisibility();
		if (delegateByController == null)
		{
			return;
		}
		foreach (ViewController key in delegateByController.Keys)
		{
			key.Visible = Visible;
		}
		if (Visible)
		{
			OnValueChanged();
		}
	}
	public override void Dispose()
	{
		foreach (ViewController key in delegateByController.Keys)
		{
			key.Dispose();
		}
		delegateByController.Clear();
		base.Dispose();
	}
	private void OnValueChanged()
	{
		if (delegateByController == null)
		{
			return;
		}
		foreach (KeyValuePair<ViewController, ViewControllerDependencyDelegate> item in delegateByController)
		{
			item.Value(this, item.Key);
		}
	}
	public static void EnabilityDependencyDelegate(ViewController parentController, ViewController dependentController)
	{
		// A parent that isn't a CheckBoxViewController leaves the dependent untouched.
		CheckBoxViewController checkBoxViewController = parentController as CheckBoxViewController;
		if (checkBoxViewController != null)
		{
			dependentController.Enabled = checkBoxViewController.Checked;
		}
	}
	public static void VisibilityDependencyDelegate(ViewController parentController, ViewController dependentController)
	{
		CheckBoxViewController checkBoxViewController = parentController as CheckBoxViewController;
		if (checkBoxViewController != null)
		{
			dependentController.Visible = checkBoxViewController.Checked;
		}
	}
}
