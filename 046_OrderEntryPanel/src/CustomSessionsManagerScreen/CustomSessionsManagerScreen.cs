/*
 * Hosts a sessions manager panel as a table plugin, wiring a view to a view model that holds
 * custom session assignments. Initialize must run first, because it builds the two-row grid and
 * creates the view model and the view. Most later overrides use these fields without null checks.
 * Populate loads the view model before the base populate runs. Requests to open another plugin are
 * routed to the assignment screen. The panel's connection dependency comes from the connection ids
 * of the loaded assignments.
 */
namespace CustomSessionsManagerScreen
{
	using System;
	using System.Drawing;
	using System.Linq;
	using System.Collections.Generic;

	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.Services;
	using global::CustomSessionsManagerScreen.Misc;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Utils.EqualityComparers;
	using TradingPlatform.PresentationLayer.Renderers.Table;

	public sealed class CustomSessionsManagerScreen : TablePlugin
	{
		private CustomSessionsManagerViewModel viewModel;
		private CustomSessionsManagerView view;

		public static PluginInfo GetInfo() => new PluginInfo
		{
			Name = "CustomSessionsManagerScreen",
			Group = PluginGroup.Misc,
			HelpURL = "https://help.example/miscellaneous-panels/sessions-manager",
			Title = loc.key("Sessions Manager"),
			ShortName = "SeM",
			WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
			{
				ResizeMode = NativeResizeMode.CanResizeWithGrip,
				CachingBehavior = CachingBehavior.Caching,
				HeaderVisible = true,
				BrowserUsageType = BrowserUsageType.Browser,
				WindowDefaultPositionType = NativeWindowDefaultPositionType.CascadeWithSearch,
				AllowMaximizeButton = true
			},
			CustomProperties = new Dictionary<string, object> { { "ALLOW_MANUAL_CREATION", true } }
		};

		public override Size DefaultSize => new Size(616, 306);

		protected override TableItem AssociatedTableItem => new CustomSessionsManagerTableItem();

		/// <summary>
		/// Compares whole assignment lists, judging elements by UniqueIdEqualityComparer; it is
		/// shared and internal so other types in the assembly can detect changed lists.
		/// </summary>
		internal static readonly ListEqualityComparer<CustomSessionsAssignment> ItemsEqualityComparer = new ListEqualityComparer<CustomSessionsAssignment>(new UniqueIdEqualityComparer());

		public override void Initialize()
		{
			base.Initialize();

			// Replaces the window layout with a two-row, one-column grid before the view is
			// created on this window.
			this.Window.ReinitializeGridStructure(new NativeGridDefinition
			{
				Rows = new List<NativeGridItemDefinitionDefinition>
				{
					new NativeGridItemDefinitionDefinition(true, 100),
					new NativeGridItemDefinitionDefinition(false, 100)
				},
				Columns = new List<NativeGridItemDefinitionDefinition>
				{
					new NativeGridItemDefinitionDefinition(false, 100)
				}
			});

			this.viewModel = new CustomSessionsManagerViewModel();
			this.view = new CustomSessionsManagerView(this.Window, this.table) { BindingContext = this.viewModel };
			// Every open request targets the AssignmentScreen plugin, and the view model turns the
			// request arguments into that screen's edit parameters.
			this.RegisterService<OpenPluginService>(s =>
			{
				s.PluginNameProvider = _ => nameof(CustomSessionsAssignmentScreen.AssignmentScreen);
				s.PluginParametersProvider = args => this.viewModel.GetEditParameters(args);
			});
		}

		protected override void InitializeCaptionRenderer()
		{
			base.InitializeCaptionRenderer();
			this.CaptionRenderer.ShowActionButton = false;
		}

		public override void Populate(PluginParameters args = null)
		{
			// The view model is filled before the base populate runs with the same args.
			this.viewModel.Populate();
			base.Populate(args);
		}

		public override void Localize()
		{
			base.Localize();
			this.view.Localize();
		}

		public override void Dispose()
		{
			// The view is released before the base plugin tears down the window it draws on.
			this.view.Dispose();
			base.Dispose();
		}

		protected override void OnLayoutUpdated()
		{
			base.OnLayoutUpdated();
			// The view stays null until Initialize assigns it, so layout updates that arrive
			// earlier are skipped.
			this.view?.OnLayoutUpdated(this.NonClientMargin);
		}

		protected override void ShowContextMenu(NativeContextMenu contextMenu)
		{
			this.view.PrepareContextMenu(contextMenu);
			base.ShowContextMenu(contextMenu);
		}

		public override ConnectionDependency GetConnectionStateDependency()
		{
			// With null Assignments the panel depends on no connections. Otherwise each assignment
			// adds its ConnectionId, and duplicates are kept.
			return new ConnectionDependency
			{
				Behavior = ConnectionDependencyBehavior.DependOn,
				DependentConnectionsIds = this.viewModel.Assignments?.Select(a => a.ConnectionId).ToArray() ?? Array.Empty<string>()
			};
		}

		public override void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
		{
			// The changed connection and its arguments are ignored; the view refreshes as a whole.
			this.view.OnConnectionStateChanged();
		}
	}
}
