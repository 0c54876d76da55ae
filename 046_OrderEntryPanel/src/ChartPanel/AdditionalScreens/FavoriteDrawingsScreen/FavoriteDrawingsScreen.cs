/*
 * Shows a hoverable panel of favourite drawing tools for a chart, with one collapsible group
 * controller for each group in FavoriteDrawingsManager.DrawingsByGroup. Populate rebuilds the
 * groups from scratch. Choosing a tool closes the window, and each group's collapsed state is kept
 * in a static dictionary so that it survives the panel being reopened. A small parameter class
 * carries the target chart, and StarController is a toggle button that tracks a selected state on
 * its icon and button styling.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ChartPanel.AdditionalScreens.FavoriteDrawingsScreen
{
	public class FavoriteDrawingsScreen : Plugin
	{
		/// <summary>
		/// Only the width is fixed. The height starts at zero and DefaultSize returns this value
		/// unchanged.
		/// </summary>
		private Size size = new Size(WIDTH, 0);
		private List<DrawingGroupViewController> controllers;
		private const int WIDTH = 215;
		private const string ID_SEARCH_FIELD = "search";
		private const string ID_BODY = "panelBody";
		/// <summary>
		/// Built once, from the group names present when the class is first used, with every group
		/// expanded. Populate indexes it by group name, so each group shown must have been present
		/// at that point, or the lookup throws.
		/// </summary>
		private static readonly Dictionary<string, bool> groupsCollapsedState = FavoriteDrawingsManager.DrawingsByGroup.Keys.ToDictionary(k => k, v => false);
		public static PluginInfo GetInfo() => new PluginInfo
		{
			Name = "FavoriteDrawingsScreen",
			TemplateName = "layoutDrawingsLibrary.html",
			FolderName = "ChartPanel",
			WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
			{
				WindowBehavior = NativeWindowBehavior.Hoverable,
				CachingBehavior = CachingBehavior.IgnoreCalled,
				WindowDefaultPositionType = NativeWindowDefaultPositionType.Holder,
				ShowInTaskbar = false
			}
		};

		public override Size DefaultSize => size;

		public override void Initialize()
		{
			base.Initialize();
			// Hides the search field, which this panel does not use.
			Window.Browser.UpdateHtml(ID_SEARCH_FIELD, HtmlAction.Show, "false");
		}

		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);
			// Without arguments nothing is rebuilt and the controllers list keeps its previous
			// value.
			if (args == null)
				return;

			Window.Browser.UpdateHtml(ID_BODY, HtmlAction.Clear, string.Empty);

			// A direct cast, so the PARAMETER value must be a FavoriteDrawingsScreenParams or
			// Populate throws.
			var parameter = (FavoriteDrawingsScreenParams)args.GetParam("PARAMETER");

			controllers = new List<DrawingGroupViewController>();

			foreach (var groupAndDrawings in FavoriteDrawingsManager.DrawingsByGroup)
			{
				var controller = new DrawingGroupViewController(Window.Browser, parameter.Chart, ID_BODY);
				controller.Initialize();
				controller.Populate();
				controller.Name = groupAndDrawings.Key._();
				controller.GroupName = groupAndDrawings.Key;
				// Any value change in a group, such as choosing a tool, closes the panel.
				controller.ValueChanged += arg => Window.Close();
				controller.IsCollapsed = groupsCollapsedState[groupAndDrawings.Key];
				// Writes each collapse or expand back to the static dictionary, so the next
				// Populate restores it.
				controller.OnCollapsedStateChanged += (name, state) => groupsCollapsedState[name] = state;

				controllers.Add(controller);

				foreach (var drawing in groupAndDrawings.Value)
				{
					controller.AddTool(drawing);
				}
			}

			// Localizes the newly built group controllers, which were created after any earlier
			// Localize call.
			Localize();
		}

		public override void Localize()
		{
			base.Localize();

			foreach (var controller in controllers)
			{
				controller.Localize();
			}
		}
	}

	class FavoriteDrawingsScreenParams
	{
		public TradingPlatform.PresentationLayer.Renderers.Chart.Chart Chart { get; set; }
	}

	/// <summary>
	/// A toggle button whose IsSelected state is shown by removing the icon's "off" class and
	/// adding "active" to the button. Each click flips the state and raises OnSelectChanged.
	/// </summary>
	class StarController : ViewController
	{
		private const string ID_ICON = "icon";
		private const string CLASS_OFF = "off";

		private bool isSelected = false;

		private readonly ButtonViewController button;

		public bool IsSelected
		{
			get => isSelected;

			set
			{
				isSelected = value;
				// The icon is addressed as the element id joined to "icon" with a colon. Selection
				// removes "off", and deselection adds it.
				BindedObject.UpdateHtml(ElementId + ":" + ID_ICON, isSelected ? HtmlAction.RemoveClass : HtmlAction.AddClass, CLASS_OFF);

				if (isSelected)
					button.AddClass("active");
				else
					button.RemoveClass("active");

				// Raised on every set, even when the value does not change.
				OnSelectChanged();
            }
		}

		public event Action OnSelectChanged;

		public StarController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
		{
			// The empty handler means OnSelectChanged is never null when the setter invokes it.
			OnSelectChanged += () => { };

            // A null element id is replaced by an empty string before the inner button is created.
            button = new ButtonViewController(BindedObject, ElementId ?? "");
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();
			button.Initialize();
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();
			button.Populate();
        }

		/// <summary>
		/// The click handler is attached through the base class's subscribe and unsubscribe hooks,
		/// so the base class decides when it is active.
		/// </summary>
		protected override void SubscribeEvents()
        {
			base.SubscribeEvents();
			button.Click += Button_Click;
		}

		protected override void UnsubscribeEvents()
        {
			base.UnsubscribeEvents();
            button.Click -= Button_Click;
        }

		public override void Dispose()
		{
			base.Dispose();
			button.Dispose();
		}

		private void Button_Click(object sender, EventArgs e)
        {
            IsSelected = !IsSelected;
        }
    }
}
