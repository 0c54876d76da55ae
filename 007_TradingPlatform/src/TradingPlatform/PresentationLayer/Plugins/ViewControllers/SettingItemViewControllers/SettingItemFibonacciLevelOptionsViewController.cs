/*
 * Edits a setting whose value is a list of Fibonacci level options. Each level is shown by its own
 * child view controller, and an add button sits beside them. On populate the list is taken from
 * the setting value by reference and one child is built per level. Adding or removing a level
 * changes that same list, writes it back to the setting value and raises the value-changed
 * notification, and any edit inside a child is passed on as the same notification. Subclasses can
 * change the defaults for new levels and the child controller type through the two virtual factory
 * methods.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using ViewControllerParts;

#nullable enable
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewControllers
{
    public class SettingItemFibonacciLevelOptionsViewController : SettingItemViewController
    {
        private const string AddLevelId = "addLevel";
        protected const string ID_LEVELS_CONTAINER = "levelsContainer";
        private List<FibonacciViewController> levelViewControllers;
        private List<FibonacciLevelOptions> levels;
        private ButtonViewController addLevelButton;
        /// <summary>
        /// Caption font given to newly added levels; it comes from the setting item when that
        /// supplies one, otherwise from a regular 15-point fallback.
        /// </summary>
        protected Font defaultFont;
        private readonly SettingItemFibonacciLevelOptions fibonacciSettingItem;
        protected string templateName = g.qf.냞냕();

        public SettingItemFibonacciLevelOptionsViewController(
          IHtmlBindable bindedObject,
          SettingItem settingItem,
          string parentId = null,
          string templateName = "fibonaccileveloptions")
          : base(bindedObject, settingItem, templateName, parentId)
        {
            levelViewControllers = new List<FibonacciViewController>();
            addLevelButton = new ButtonViewController(BindedObject, g.qf.냄낕());
            // The as-cast gives null for other setting types, and the null-conditional check then
            // falls back to the default font.
            fibonacciSettingItem = settingItem as SettingItemFibonacciLevelOptions;
            if (fibonacciSettingItem?.DefaultFont != null)
            {
                defaultFont = fibonacciSettingItem.DefaultFont;
            }
            else
            {
                defaultFont = new Font(Resources.Fonts.Regular15F, FontStyle.Regular);
            }
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            addLevelButton.Initialize();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            addLevelButton.Click += OnAddLevelClick;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            addLevelButton.Click -= OnAddLevelClick;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            // A reference cast, not a copy: adding and removing levels later mutates the very list
            // held by the setting.
            levels = (List<FibonacciLevelOptions>)SettingItem.Value;
            for (int i = 0; i < levels.Count; i++)
                AddLevelViewController(levels[i]);
        }

        public override void Localize()
        {
            base.Localize();
            // The button caption is upper-cased after localization, while the tooltip keeps the
            // translated casing.
            addLevelButton.Text = loc._(g.qf.냄낢(), null, g.qf.냞널()).ToUpper();
            addLevelButton.Tooltip = loc._(g.qf.냄낶(), null, g.qf.냞널());
            foreach (FibonacciViewController item in levelViewControllers)
                item.Localize();
        }

        public override void Dispose()
        {
            addLevelButton.Dispose();
            foreach (FibonacciViewController item in levelViewControllers)
                item.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// Removes the level from the model list (by equality, first match) and drops its
        /// controller, then writes the list back and notifies.
        /// </summary>
        private void OnLevelRemoveClicked(FibonacciViewController viewController)
        {
            levels.Remove(viewController.LevelOptions);
            levelViewControllers.Remove(viewController);
            SettingItem.Value = levels;
            OnValueChanged();
        }

        /// <summary>
        /// The new level gets its controller first and is appended to the model list afterwards, so
        /// the controller list and model list stay in the same order.
        /// </summary>
        private void OnAddLevelClick(object _, EventArgs __)
        {
            FibonacciLevelOptions newFibonacciLevel = CreateNewFibonacciLevel();
            AddLevelViewController(newFibonacciLevel);
            levels.Add(newFibonacciLevel);
            SettingItem.Value = levels;
            OnValueChanged();
        }

        /// <summary>
        /// New levels are enabled and use the theme warning colour for both line and caption, with
        /// a solid 2-pixel line and the default font.
        /// </summary>
        protected virtual FibonacciLevelOptions CreateNewFibonacciLevel()
        {
            return new FibonacciLevelOptions()
            {
                Line = new ColorStyleWidth(Application.Instance.Themes.SelectedTheme.WarningColor, LineStyle.Solid, 2),
                CaptionFont = defaultFont,
                CaptionFontColor = Application.Instance.Themes.SelectedTheme.WarningColor,
                IsEnabled = true
            };
        }

        /// <summary>
        /// Decimal places and increment come from the Fibonacci setting and are set before
        /// Initialize and Populate, so the child renders with them.
        /// </summary>
        private void AddLevelViewController(FibonacciLevelOptions fibonacciLevel)
        {
            FibonacciViewController viewController = CreateFibonacciViewController(fibonacciLevel);
            viewController.DecimalPlaces = fibonacciSettingItem.DecimalPlaces;
            viewController.Increment = fibonacciSettingItem.Increment;
            viewController.Initialize();
            viewController.Populate();
            viewController.ValueChanged += OnLevelValueChanged;
            viewController.Removed += OnLevelRemoveClicked;
            levelViewControllers.Add(viewController);
            // Renumbers after every addition; for example, with three levels the indexes become 0,
            // 1 and 2.
            UpdateIndexes();
        }

        private protected virtual FibonacciViewController CreateFibonacciViewController(FibonacciLevelOptions fibonacciLevel)
        {
            // Every level controller gets the same parent element, built from this element's id
            // plus a fixed suffix, so levels stack inside one container.
            return new FibonacciViewController(BindedObject, fibonacciLevel, ElementId + g.qf.냄낾(), g.qf.냼냺());
        }

        private void UpdateIndexes()
        {
            for (int i = 0; i < levelViewControllers.Count; i++)
                levelViewControllers[i].Index = i;
        }

        private void OnLevelValueChanged(ViewController _)
        {
            OnValueChanged();
        }
    }
}
