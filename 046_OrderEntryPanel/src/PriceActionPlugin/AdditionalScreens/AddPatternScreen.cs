/*
 * Dialog window where the user picks a price-action pattern type, edits that pattern's settings,
 * and then hands the configured pattern back through a callback. Initialize builds the apply and
 * cancel buttons, a pattern-type selector filled from the PatternType enum, a default
 * PricePivotZonePattern and the settings container. Populate must run after it: it reads the
 * callback and an optional existing pattern from the plugin parameters. The container shows the
 * pattern's own settings followed by the type selector, and each edit either writes back into the
 * current pattern or swaps in a new one. Apply passes the pattern to the callback, while Cancel
 * only closes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using PriceActionPlugin.Patterns.PricePivotPattern;

namespace PriceActionPlugin.AdditionalScreens
{
    public class AddPatternScreen : Plugin
    {
        SettingItemContainerViewController settingsContainer;
        const string ID_SETTINGS_CONTAINER = "settings_container";

        const string APPLY_BUTTON_ID = "apply";
        const string CANCEL_BUTTON_ID = "cancel";

        /// <summary>
        /// The pattern being edited; it is replaced by an incoming one in Populate or by a new one
        /// when the selected type changes, and it is handed to the callback on apply.
        /// </summary>
        AbstractPattern pattern;
        /// <summary>
        /// Selector appended after the pattern's own settings; its value is a SelectItem whose
        /// Value is a PatternType.
        /// </summary>
        SettingItemSelectorLocalized patternType;

        ButtonViewController applyButton;
        ButtonViewController cancelButton;

        /// <summary>
        /// Receiver of the finished pattern, taken from the CALLBACK parameter; apply invokes it
        /// directly, so Populate must have set it first.
        /// </summary>
        Action<AbstractPattern> callback;

        public override Size DefaultSize => new Size(342, 656);

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(AddPatternScreen),
                Title = loc.key("Add pattern"),
				TemplateName = "layoutAddPattern.html",
				FolderName = "PriceActionPlugin",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.Standart,
                    WindowDefaultSizeType = NativeWindowDefaultSizeType.Standart,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.Default,
                    HeaderVisible = true
                }
            };
        }

        public override void Initialize()
        {
            base.Initialize();

            applyButton = new ButtonViewController(Window.Browser, APPLY_BUTTON_ID);
            applyButton.Initialize();
            applyButton.Click += new EventHandler(ApplyButton_Click);

            cancelButton = new ButtonViewController(Window.Browser, CANCEL_BUTTON_ID);
            cancelButton.Initialize();
            cancelButton.Click += new EventHandler(CancelButton_Click);

            // Each enum member becomes a SelectItem that pairs its description with the value
            // itself, in enum order.
            var collection = ((PatternType[])Enum.GetValues(typeof(PatternType)))
                .Cast<PatternType>().Select(v => new SelectItem(v.GetDescription(), v)).ToList();
            // The default is the member whose numeric value is 0; First throws
            // InvalidOperationException if the enum has no such member.
            patternType = new SettingItemSelectorLocalized("patternTypes", //Name of setting
                                                       collection.First(p => (int)p.Value == 0), //Default value
                                                       collection, //Collection of types
                                                       0)
            {
                SortIndex = 31, //Setting order
                Text = "Pattern type" //Title of setting
            };

            // Default pattern, kept when Populate receives no PARAMETER pattern.
            pattern = new PricePivotZonePattern();

            settingsContainer = new SettingItemContainerViewController(Window.Browser, ID_SETTINGS_CONTAINER);
            settingsContainer.ValueChanged += Container_ValueChanged;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);            

            applyButton.Populate();
            cancelButton.Populate();
            
            // Callers must pass parameters that carry CALLBACK, because GetParam is called on args
            // directly.
            callback = (Action<AbstractPattern>)args.GetParam("CALLBACK");

            AbstractPattern pattern = args.GetParam("PARAMETER") as AbstractPattern;
            // A PARAMETER that is absent or is not an AbstractPattern keeps the default pattern
            // from Initialize, so the screen starts a new pattern instead of editing one.
            if (pattern != null)
            {
                this.pattern = pattern;
            }

            RepopulateSettings();
        }

        public override void Dispose()
        {
            settingsContainer.ValueChanged -= Container_ValueChanged;
            settingsContainer.Dispose();

            base.Dispose();
        }


        private void Container_ValueChanged(ViewController viewController)
        {
            // The type selector sits in the container, so its current value decides the path: the
            // same type copies the edited settings into the pattern, and a different type rebuilds
            // the list.
            PatternType type = (PatternType)((SelectItem)patternType.Value).Value;

            if (pattern.PatternType == type)
            {
                pattern.Settings = settingsContainer.Settings;
            }
            else
            {
                // Only PricePivotZone gets a fresh pattern; for any other type the current pattern
                // is kept and its settings are shown again.
                if (type == PatternType.PricePivotZone)
                {
                    pattern = new PricePivotZonePattern();                    
                }

                RepopulateSettings();
            }            
        }

        /// <summary>
        /// Builds a new list so that adding the type selector does not alter pattern.Settings, and
        /// the selector always comes last; a pattern with three settings gives the container four
        /// items.
        /// </summary>
        private void RepopulateSettings()
        {
            settingsContainer.Settings.Clear();

            List<SettingItem> list = new List<SettingItem>();

            foreach (var setting in pattern.Settings)
            {
                list.Add(setting);
            }

            list.Add(patternType);

            settingsContainer.Settings = list; 
        }

        private void CancelButton_Click(object sender, EventArgs e)
        {
            Window.Close();
        }

        private void ApplyButton_Click(object sender, EventArgs e)
        {
            // Passes the current pattern object to the receiver; Cancel closes without calling
            // back, so the caller then receives nothing.
            callback.Invoke(pattern);
            Window.Close();
        }
    }
}
