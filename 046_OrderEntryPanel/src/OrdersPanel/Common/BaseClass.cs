using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Formatters;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using TradingPlatform.PresentationLayer.Renderers.Toolbar.Controls;

namespace OrdersPanel.Common
{
    /// <summary>
    /// Class, which defines hot buttons from what this plugin needed. <br />
    /// For more details about a functions, which need to fill your class, read <see cref="HotButtonsDescription.HotButtons" />
    /// property.
    /// </summary>
    public abstract class HotButtonsDescription
    {
        /// <summary>
        /// This is the list of hot button descriptions to show in the toolbar. <br />
        /// You can define as many buttons as you need. <br />
        /// Except the buttons, this list will add the hot button settings item to the user setting list. You can hide some of
        /// the buttons for a user.
        /// </summary>
        /// <example>
        /// Add one button, which calls MessageBox by clicking.<br />
        /// Note - This code will work only inside the inhceritor class of BaseClass.
        /// <code>
        ///         public Dictionary&lt;string, HotButtonDescription&gt; HotButtons => new Dictionary&lt;string, HotButtonDescription&gt;()
        ///         {
        ///             {
        ///                 nameof(this.CloseAll),
        ///                 new HotButtonDescription()
        ///                 {
        ///                     BuildConfirmation = () => $"{loc._("Do you want to close all opened positions from the")} {group}?",
        ///                     Text = loc._("Close all"),
        ///                     ToolTip = loc._("Close all opened positions"),
        ///                     Action = this.CloseAll,
        ///                     Enabled = false,
        ///                     Visible = true
        ///                 }
        ///             },
        ///         };
        /// </code>
        /// </example>
        public abstract Dictionary<string, HotButtonDescription> HotButtons { get; }

        /// <summary>
        /// This method calls for update all hot button information. <br />
        /// You can use this method for define text description, tooltip, etc. for each button. Use <see cref="HotButtonDescription.Info" />
        /// property for writing the text near the hot button
        /// </summary>
        /// <example>
        /// Update the number near the hot button by group count.<br />
        /// Note - This code will work only inside the inhceritor class of BaseClass.
        /// <code>
        ///         public override void UpdateHotButtons()
        ///         {
        ///             base.UpdateHotButtons();
        ///
        ///             if (Symbol == null || !this.hotButtons.TryGetValue(nameof(this.CloseAll), out var hotButton))
        ///                 hotButton.Info = this.positionsCount > 0 ? this.positionsCount.ToString() : null;
        ///         }
        /// </code>
        /// </example>
        public virtual void UpdateHotButtons()
        {
            // The base version only clears the extra text beside each button; overrides call it
            // first and then set their own text.
            foreach (var hotButton in HotButtons)
                hotButton.Value.Info = null;
        }
    }
    public class HotButtonDescription
    {
        /// <summary>
        /// This field will store in user setting. 
        /// </summary>
        public string ID;
        /// <summary>
        /// This field will show below the button. 
        /// </summary>
        public string Text;
        /// <summary>
        /// This field additional text near the button. 
        /// </summary>
        public string Info;
        /// <summary>
        /// This field will show for the hot button. 
        /// </summary>
        public string ToolTip;
        /// <summary>
        /// This field should be initialized. This action calls by clicking the hot button. 
        /// </summary>
        public Action Action;
        /// <summary>
        /// This field should be initialized. This will build the text assembling from hot button info and called by double click the hot button,
        /// if <see cref="BaseClass.IsAllowDoubleClickAction"/> is true
        /// </summary>
        public Func<string> BuildConfirmation;
        /// <summary>
        /// This field defines a visibility of the hot button.
        /// </summary>
        public bool Visible;
        /// <summary>
        /// This field defines a button enability.
        /// </summary>
        public bool Enabled;
    }

    /// <summary>
    /// The base plugin class.
    /// </summary>
    public abstract class BaseClass : TablePlugin
    {
        /// <summary>
        /// Need to showing the hot buttons and communication with this class.<br/>
        /// Initialize this field in <see cref="Initialize"/> method. 
        /// </summary>
        protected HotButtonsManager hotButtons;
        /// <summary>
        /// Need to showing the buttons with icon.<br/>
        /// Initialize this field in <see cref="Initialize"/> method. 
        /// </summary>
        protected ToolBarRenderer toolBarRenderer;

        protected IContextMenuManager contextMenuManager;

        /// <summary>
        /// Override this property to define hot buttons for your plugin.
        /// </summary>
        protected virtual HotButtonsDescription HotButtonsDescription { get; }

        /// <summary>
        /// Returns a toolbar renderer which showing buttons with icon and the hot buttons below them.
        /// </summary>
        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        /// <summary>
        /// Defines a double click action for the table to show a message box of clicked row. The confirmation message will be returned from <see cref="HotButtonDescription.BuildConfirmation"/>
        /// </summary>
        protected bool IsAllowDoubleClickAction { get; set; }

        protected virtual string DoubleClickActionSettingItemText => "Double click action";

        #region TablePlugin

        /// <inheritdoc cref="TablePlugin"/>
        public override Size DefaultSize => new Size(this.UnitSize.Width * 3, this.UnitSize.Height);

        /// <inheritdoc cref="TablePlugin"/>
        /// <remarks>
        /// Call it before <see cref="Initialize"/> method to set settings before the initialization. <br />
        /// In <see cref="BaseClass"/> also initialize some protected fields from settings. Initialize your fields from the setting in the inheritor class.
        /// </remarks>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                // Emits the current flag so it is saved and can be restored by the setter below.
                settings.Add(new SettingItemBoolean(nameof(this.IsAllowDoubleClickAction), this.IsAllowDoubleClickAction)
                {
                    Text = loc._(DoubleClickActionSettingItemText),
                    SortIndex = 55
                });

                // Hot button settings are a group hidden from the plugin settings window; they are
                // still saved and restored with the other settings.
                settings.Add(new SettingItemGroup("hotButtonsSettings", this.hotButtons.Settings)
                {
                    VisibilityMode = VisibilityMode.NotVisibleInPluginSetting
                });

                return settings;
            }

            set
            {
                // The base setter runs first so base state is restored before the plugin's own
                // items are read.
                base.Settings = value;
                var settingsDict = new SettingsHolder(value);

                // hotButtons must already exist here; the setter relies on Initialize having run,
                // and a missing group keeps the current hot button settings.
                if (settingsDict.ContainsKey("hotButtonsSettings"))
                    this.hotButtons.Settings = (List<SettingItem>)settingsDict["hotButtonsSettings"].Value;

                if (settingsDict.TryGetValue(nameof(IsAllowDoubleClickAction), out var item))
                {
                    this.IsAllowDoubleClickAction = (bool)item.Value;

                    // The context menu manager may not be assigned at this point; the failure is
                    // swallowed so the flag is still applied to this instance.
                    try
                    {
                        this.contextMenuManager.IsAllowDoubleClickAction = this.IsAllowDoubleClickAction;
                    }
                    catch { }
                }

                // Column colours are reapplied after every settings load, because restored
                // settings can change how the columns look.
                this.table.ColorColumns();
            }
        }

        /// <inheritdoc cref="TablePlugin"/>
        public override Symbol CurrentSymbol
        {
            // The first selected row's symbol wins; with no table, no selection or a row with no
            // symbol, the panel's own symbol is used.
            get => this.table?.SelectedItems?.FirstOrDefault()?.CurrentSymbol ?? base.CurrentSymbol;
            set => base.CurrentSymbol = value;
        }

        /// <summary>
        /// This method called when your plugin loading by the platform. Called after a loading plugins and then creating an instance and restore settings.
        /// You must initialize your <see cref="toolBarRenderer"/> field in this method. In addition,
        /// you can define a table columns in this method.
        /// </summary>
        public override void Initialize()
        {
            // Base initialization creates the table, which the hot buttons manager and the plugin
            // title below both need.
            base.Initialize();

            this.toolBarRenderer = new ToolBarRenderer(Window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.Padding = new NativeThickness(3, 5, 0, 5);
            this.toolBarRenderer.ContextMenuReady += ShowHeaderContextMenu;
            this.toolBarRenderer.AllowScrolling = true;

            this.AlertsAllowed = true;

            // The toolbar must be created before this line, because the manager places its buttons
            // on it.
            this.hotButtons = new HotButtonsManager(this.toolBarRenderer, this.table, HotButtonsDescription);
            this.hotButtons.Initialize(PluginInfo.Name);

            this.CustomPluginTitle = new TablePluginTitle(this.table);
            this.AllowDataExport = true;
            // Factory settings go through the Settings setter, so the toolbar and hot buttons must
            // already exist.
            this.ApplyFactorySettings();
        }

        /// <summary>
        /// This method called after plugin initialization. In this method we create the hot buttons and check the available hot buttons.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Hot buttons are built only after base population, once the table has its data.
            this.hotButtons.Populate();
        }

        /// <summary>
        /// This method called when plugin disposing. Disposing all hotButton objects.
        /// </summary>
        public override void Dispose()
        {
            // Null-conditional, because Dispose can run when Initialize never did.
            this.hotButtons?.Dispose();

            base.Dispose();
        }

        /// <inheritdoc cref="TablePlugin"/>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            // Button enabled state is refreshed on every timer tick, so changes in the data show
            // up without user action.
            this.hotButtons?.UpdateHotButtonsEnability();
        }
        
        public override void UpdateSettings()
        {
            base.UpdateSettings();

            this.table?.UpdateAllItems();
        }
        #endregion

        #region Layout

        /// <inheritdoc cref="TablePlugin"/>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            // The table is pushed down by the 30-pixel toolbar height only when the toolbar is
            // shown; this must match the toolbar height set below.
            if (this.table != null)
                this.table.Layout.Margin = this.NonClientMargin.AddTop(this.ShowToolBar ? 30 : 0);

            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.toolBarRenderer.Layout.Height = 30;
            }
        }
        #endregion

        /// <summary>
        /// This method calls always, when the localization process is begun. In this method, you need to update your localized fields from each instance.
        /// </summary>
        public override void Localize()
        {
            // Localize expects Initialize to have run; table and hotButtons are used without null
            // checks.
            this.table.Localize(PluginInfo.FolderName);
            this.hotButtons.Localize();

            this.UpdateTitle();
        }
        /// <summary>
        /// This cann't make it in OnDoDragDrop because for collapsed group we pass not a data object, but a group name, which calls
        /// a drag n drop twice (and event has happend for input drag and output drag).
        /// </summary>
        protected void Table_OnDoDragDrop(object[] obj) => base.DoDragDrop(obj);

        #region Protected methods

        /// <summary>
        /// Refills the table in one pass. Group state is saved first and drawing is suspended so
        /// the clear and refill neither flicker nor collapse groups.
        /// </summary>
        protected void PopulateTable(Action action)
        {
            try
            {
                this.table.SaveGroupsState();
                this.table.SuspendDrawing = true;
                this.table.ClearAll();

                action();

                // Regrouping runs before drawing resumes, and sorting runs last on the final set
                // of rows.
                this.table.Regroup();
                this.table.SuspendDrawing = false;
                this.table.Resort();
            }
            catch (Exception ex)
            {
                this.table.SuspendDrawing = false;
                Core.Instance.Loggers.Log(ex);
            }
        }

        #endregion
        #region Abstract's overrides

        /// <inheritdoc cref="AbstractPanelPlugin"/>
        public override ConnectionDependency GetConnectionStateDependency()
        {
            // The panel depends on the state of all connections, not on one in particular.
            return ConnectionDependency.TotalDependency;
        }

        #endregion

    }
}
