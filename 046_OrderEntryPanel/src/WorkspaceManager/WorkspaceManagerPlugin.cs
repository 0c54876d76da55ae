/*
 * Builds the workspace popup menu: a title, fixed Lock, Rename, Save, Save as and Create new
 * entries, and one row for each workspace the caller passes in. Populate reads the caller's
 * parameters, recreates each fixed-entry controller, disposes the old workspace rows and rebuilds
 * them from the sorted item list. Localize then sets the translated texts. Each click sends one
 * application command for its action and closes the window, and Create new opens the new-workspace
 * plugin with a free default name. The window is always cached, so Populate can run many times on
 * one instance, and each Initialize helper first disposes the controller it replaces.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using WorkspaceManagerPlugin.ViewControllers;
using ViewController = TradingPlatform.PresentationLayer.Plugins.ViewControllers.LabelViewController;

namespace WorkspaceManager
{
	public class WorkspaceManagerPlugin : Plugin
	{
		private ViewController titleController;
		private ListItemViewController lockController;
		private ListItemViewController renameController;
		private ListItemViewController saveController;
		private ListItemViewController saveAsController;
		private ListItemViewController newController;

		/// <summary>
		/// Rows created in Populate. Each row is subscribed to the selection and removal events,
		/// and ClearControllers detaches it before it is dropped.
		/// </summary>
		private IList<WorkspaceViewController> WorkspaceControllers { get; set; }

		private Point ButtonLocation;

		private string titleKey;

		private const string SEPARATOR = "separator";
		private const string NONE_CLASS = "none";
		private const string DEFAULT_NAME = "Workspace";

		/// <summary>
		/// Sorted workspace list from the last Populate. GetNextValidName searches it for default
		/// names already in use.
		/// </summary>
		private IList<WorkspaceManagerItem> items;
		private bool isActiveLocked;

		public static PluginInfo GetInfo()
		{
			return new PluginInfo
			{
				Name = nameof(WorkspaceManagerPlugin),
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					CachingBehavior = CachingBehavior.AlwaysCache,
					PluginType = PluginType.ToolWindow,
					WindowBehavior = NativeWindowBehavior.Popup,
					AllowsTransparency = true,
					ResizeMode = NativeResizeMode.NoResize,
					WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterParent,
					WindowDefaultSizeType = NativeWindowDefaultSizeType.MinSize,
					ShowInTaskbar = false
				}
			};
		}

		public override Size DefaultSize => new Size(216, 446);

		public WorkspaceManagerPlugin()
		{
			WorkspaceControllers = new List<WorkspaceViewController>();
			items = new List<WorkspaceManagerItem>();
		}

		public override void Populate(PluginParameters parameters = null)
		{
			// A null parameter set leaves the menu exactly as it was.
			if (parameters == null) return;

			base.Populate(parameters);

			InitializeTitleController();

			// A missing or non-bool value means unlocked. For AllowNewWorkspace below, a missing
			// or non-bool value means the entry is visible.
			isActiveLocked = parameters?.GetParam("LockedActiveWorkspace") is bool param ? param : false;
			InitializeLockController(isActiveLocked);
			InitializeRenameController();
			InitializeSaveController();
			InitializeSaveAsController();
			InitializeNewController();
			newController.Visible = parameters.GetParam("AllowNewWorkspace") is bool allowNew ? allowNew : true;

			// The old rows are detached and disposed, and the container is emptied, before new
			// rows are added, so repeated Populate calls do not stack rows or handlers.
			ClearControllers();
			Window.Browser.UpdateHtml("workspaces", HtmlAction.SetInnerHtml, string.Empty);

			if (parameters.GetParam("TITLE") is string title)
			{
				titleKey = title;
			}

			items = new List<WorkspaceManagerItem>();
			if (parameters.GetParam("PARAMETERS_LIST") is IList<WorkspaceManagerItem> param_items)
			{
				items = param_items;
			}

			// Sorts by name length first and then by text, so "Workspace2" (10 characters) comes
			// before "Workspace10" (11 characters), although a plain string sort would put it
			// after.
			items = items.OrderBy(i => i.Text.Length).ThenBy(i => i.Text).ToList();
			foreach (WorkspaceManagerItem item in items)
			{
				// The active workspace's row gets a separate element class, so the page can style
				// it apart from the others.
				WorkspaceViewController controller = new WorkspaceViewController(Window.Browser, item.IsActive ? "workspace_item_active" : "workspace_item", item);
				controller.WorkspaceSelected += OnWorkspaceSelected;
				controller.WorkspaceRemoveRequested += OnWorkspaceRemoveRequested;
				controller.Initialize();
				controller.Populate();
				WorkspaceControllers.Add(controller);
			}
			Window.Browser.UpdateHtml(SEPARATOR, HtmlAction.AppendClass, NONE_CLASS);

			if (parameters.GetParam("POSITION") is Point position)
			{
				ButtonLocation = position;
			}

			base.Populate(parameters);
		}

		public override void Dispose()
		{
			ClearControllers();
			base.Dispose();
		}

		public override void Localize()
		{
			base.Localize();

			if (titleController != null) titleController.Text = titleKey.@_();
			if (WorkspaceControllers != null)
			{
				foreach (var controller in WorkspaceControllers)
				{
					controller.Localize();
				}
			}
			// The Lock or Unlock text follows isActiveLocked as read in the last Populate.
			LocalizeLockController(isActiveLocked);
			newController.Text = "Create new".@_();
			renameController.Text = "Rename".@_();
			saveAsController.Text = "Save as".@_();
			saveController.Text = "Save".@_();
		}

		private void OnWorkspaceRemoveRequested(WorkspaceManagerItem workspaceManagerItem)
		{
			Window.Close();
			// The remove and set commands each carry only the item's Id.
			Application.Instance.SendCommand(new ApplicationCommandRemoveWorkspace() { WorkspaceId = workspaceManagerItem.Id });
		}

		private void OnWorkspaceSelected(WorkspaceManagerItem workspaceManagerItem)
		{
			 Application.Instance.SendCommand(new ApplicationCommandSetWorkspace() { WorkspaceId = workspaceManagerItem.Id });
			Window.Close();
		}

		/// <summary>
		/// Unsubscribes each row before disposing it, so disposed rows no longer call back into
		/// this plugin. The list is left empty.
		/// </summary>
		private void ClearControllers()
		{
			foreach (WorkspaceViewController controller in WorkspaceControllers)
			{
				controller.WorkspaceSelected -= OnWorkspaceSelected;
				controller.WorkspaceRemoveRequested -= OnWorkspaceRemoveRequested;
				controller.Dispose();
			}
			WorkspaceControllers.Clear();
		}

		/// <summary>
		/// Replaces any earlier title controller, so repeated Populate calls keep a single label
		/// bound to menu_title.
		/// </summary>
		private void InitializeTitleController()
		{
			if (titleController != null)
			{
				titleController.Dispose();
				titleController = null;
			}

			titleController = new LabelViewController(Window.Browser, "menu_title");
			titleController.Initialize();
			titleController.Populate();
			titleController.Text = titleKey.@_();
		}

		/// <summary>
		/// Every entry helper follows the same steps: dispose any previous controller, create a new
		/// one bound to a fixed element id, call Initialize and Populate on it, then attach its
		/// click handler.
		/// </summary>
		private void InitializeLockController(bool locked)
		{
			if (lockController != null)
			{
				lockController.Dispose();
				lockController = null;
			}

			lockController = new ListItemViewController(Window.Browser, "lock");
			lockController.Initialize();
			lockController.Populate();
			LocalizeLockController(locked);
			lockController.Click += LockController_Click;
		}

		private void LocalizeLockController(bool locked)
		{
			if (lockController == null) return;

			// Reads the isActiveLocked field rather than the locked argument. Both callers pass
			// that same field, so the two agree.
			lockController.Text = isActiveLocked ? "Unlock".@_() : "Lock".@_();
		}

		private void LockController_Click(object sender, EventArgs e)
		{
			// The command takes no arguments, and this one click handler serves both Lock and
			// Unlock; only the label differs.
			Application.Instance.SendCommand(new ApplicationCommandLockWorkspace());
			Window.Close();
		}

		private void InitializeRenameController()
		{
			if (renameController != null)
			{
				renameController.Dispose();
				renameController = null;
			}

			renameController = new ListItemViewController(Window.Browser, "rename");
			renameController.Initialize();
			renameController.Populate();
			renameController.Click += RenameController_Click;
		}

		private void RenameController_Click(object sender, EventArgs e)
		{
			Window.Close();
			Application.Instance.SendCommand(new ApplicationCommandRenameWorkspace());
		}

		private void InitializeSaveAsController()
		{
			if (saveAsController != null)
			{
				saveAsController.Dispose();
				saveAsController = null;
			}

			saveAsController = new ListItemViewController(Window.Browser, "save_as");
			saveAsController.Initialize();
			saveAsController.Populate();
			saveAsController.Click += SaveAsController_Click;
		}

		private void SaveAsController_Click(object sender, EventArgs e)
		{
			Application.Instance.SendCommand(new ApplicationCommandSaveAsWorkspace());
			Window.Close();
		}

		private void InitializeSaveController()
		{
			if (saveController != null)
			{
				saveController.Dispose();
				saveController = null;
			}

			saveController = new ListItemViewController(Window.Browser, "save");
			saveController.Initialize();
			saveController.Populate();
			saveController.Click += SaveController_Click;
		}

		private void SaveController_Click(object sender, EventArgs e)
		{
			Application.Instance.SendCommand(new ApplicationCommandSaveWorkspace());
			Window.Close();
		}

		private void InitializeNewController()
		{
			if (newController != null)
			{
				newController.Dispose();
				newController = null;
			}

			newController = new ListItemViewController(Window.Browser, "new");
			newController.Initialize();
			newController.Populate();
			newController.Click += NewController_Click;
		}

		private void NewController_Click(object sender, EventArgs e)
		{
			Window.Close();
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
			{
				Name = "NewWorkspacePlugin",
				Parameters = new PluginParameters().Add("PARAMETER", GetNextValidName()),
			});
		}
		/// <summary>
		/// Returns the first WorkspaceN, counting from 1, that matches no item's text, using an
		/// exact, case-sensitive comparison. With Workspace1 and Workspace2 present it returns
		/// Workspace3. With only Workspace2 present it returns Workspace1.
		/// </summary>
		private string GetNextValidName()
		{
			int i = 1;
			while (items.FirstOrDefault(x => x.Text == (DEFAULT_NAME + i.ToString())) != null) i++;
			return (DEFAULT_NAME + i.ToString());
		}
	}
}
