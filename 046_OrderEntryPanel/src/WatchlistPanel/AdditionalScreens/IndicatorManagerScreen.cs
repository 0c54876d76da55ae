/*
 * Runs a small popup screen that lists indicators, one row each, and ends with an "add indicator"
 * element. Populate reads an optional indicator list and three callbacks from its parameters,
 * clears whatever it showed before, builds one IndicatorElementViewController per indicator, and
 * inserts a separator only when rows exist. A row's remove click opens a confirmation popup, and
 * its callback reports the removal to the owner, then disposes the row and drops the separator
 * once no rows remain. Initialize must run before Populate or Dispose, because both go through
 * PrepareAndClear, which walks the controller list.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace WatchlistPanel.AdditionalScreens
{
    public class IndicatorManagerScreen : Plugin
    {
        private const string INDICATOR_ELEMENT_TEMPLATE = "indicator_element";
        /// <summary>
        /// The template names double as element ids on insertion, so the separator can later be
        /// deleted, and the add element wired, by the same string.
        /// </summary>
        private const string SEPARATOR_TEMPLATE = "separ";
        private const string ADD_INDICATOR_ELEMENT_TEMPLATE = "add_indicator_element";


        /// <summary>
        /// The caller's list reference is stored, not copied, and is kept across Populate calls
        /// whose parameters leave out PARAMETER.
        /// </summary>
        private List<IndicatorDescription> indicatorList;

        /// <summary>
        /// Each of the three callbacks is replaced only when Populate receives a value of the
        /// matching delegate type; otherwise the earlier one stays in use.
        /// </summary>
        private Action addIndicatorHandler;
        private Action<IndicatorDescription> removeIndicatorHandler;
        private Action<IndicatorDescription> showSettingsIndicatorHandler;

        /// <summary>
        /// The rows currently shown; PrepareAndClear disposes and empties it, and a confirmed
        /// removal takes one entry out.
        /// </summary>
        private List<IndicatorElementViewController> indicatorElementControllers;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "InidicatorManagerScreen",
                TemplateName = "layout.html",
                FolderName = "WatchlistPanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.OnCursor,
                    CachingBehavior = CachingBehavior.Remember,
                    ResizeMode = NativeResizeMode.NoResize,
                    WindowBehavior = NativeWindowBehavior.CloseWhenLosingFocus,
                    ShowInTaskbar = false,
                }
            };
        }

        public override Size DefaultSize
        {
            // The width is fixed, and the height is two unit heights, taken from the current
            // UnitSize.
            get => new Size(208, UnitSize.Height * 2);
        }

        public override void Initialize()
        {
            base.Initialize();

            // Created here, not at declaration, so PrepareAndClear would fail on a null list if
            // Populate or Dispose ran before Initialize.
            indicatorElementControllers = new List<IndicatorElementViewController>();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // The type pattern skips a missing parameter or a value of another type, leaving the
            // field as it was.
            if (args?.GetParam("PARAMETER") is List<IndicatorDescription> indicators)
            {
                this.indicatorList = indicators;
            }

            if (args?.GetParam("AddIndicatorHandler") is Action addIndicatorHandler)
            {
                this.addIndicatorHandler = addIndicatorHandler;
            }

            if (args?.GetParam("RemoveIndicatorHandler") is Action<IndicatorDescription> removeIndicatorHandler)
            {
                this.removeIndicatorHandler = removeIndicatorHandler;
            }

            if (args?.GetParam("ShowSettingsHandler") is Action<IndicatorDescription> showSettingsIndicatorHandler)
            {
                this.showSettingsIndicatorHandler = showSettingsIndicatorHandler;
            }

            // Clearing first makes Populate repeatable: without it, each call would add duplicate
            // rows and another add-click handler.
            PrepareAndClear();

            if (indicatorList != null)
            {
                foreach (IndicatorDescription indicator in indicatorList)
                {
                    IndicatorElementViewController indicatorElementController = new IndicatorElementViewController(Window.Browser, INDICATOR_ELEMENT_TEMPLATE, indicator);
                    indicatorElementController.Initialize();
                    // Each row is initialized and populated before the screen subscribes to its
                    // events, so it is already on the page when clicks can arrive.
                    indicatorElementController.Populate();

                    indicatorElementController.OnRemoveClick += IndicatorElement_OnRemoveClick;
                    indicatorElementController.OnSettingsClick += IndicatorElement_OnSettingsClick;

                    indicatorElementControllers.Add(indicatorElementController);
                }

                // The separator appears only between rows and the add element; for an empty or
                // missing list, only the add element is inserted.
                if (indicatorElementControllers.Count > 0)
                {
                    Window.Browser.InsertTemplate(SEPARATOR_TEMPLATE, SEPARATOR_TEMPLATE, null, HtmlInsertPosition.BeforeEnd);
                }
            }

            Window.Browser.InsertTemplate(ADD_INDICATOR_ELEMENT_TEMPLATE, ADD_INDICATOR_ELEMENT_TEMPLATE, null, HtmlInsertPosition.BeforeEnd);
            // The click handler is attached again on every Populate; the RemoveEventHandler call
            // in PrepareAndClear keeps it from being attached twice.
            Window.Browser.AddEventHandler(ADD_INDICATOR_ELEMENT_TEMPLATE, "onclick", OnAddIndicator_Click, true, "value");
        }

        public override void Localize()
        {
            base.Localize();
        }

        public override void Dispose()
        {
            base.Dispose();
            // PrepareAndClear reaches Window and Browser through null-conditional access, so
            // running it after base.Dispose does not depend on them still existing.
            PrepareAndClear();
        }

        private void OnAddIndicator_Click(string elementId, object args)
        {
            addIndicatorHandler?.Invoke();
        }

        void IndicatorElement_OnSettingsClick(IndicatorDescription obj)
        {
            showSettingsIndicatorHandler?.Invoke(obj);
        }

        private void IndicatorElement_OnRemoveClick(ViewController controller)
        {
            // Events from any other kind of controller are ignored.
            if (!(controller is IndicatorElementViewController element))
                return;

            // The popup is offset up 40 and left 5 from the remove button; a button at (100, 200)
            // puts the popup at (95, 160).
            Point menuLocation = element.RemoveButton.Bounds.Location;
            menuLocation.Y -= 40;
            menuLocation.X -= 5;
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ConfirmationPopupPlugin",
                Parameters = new PluginParameters()
                    .Add("POSITION", menuLocation)
                    .Add("TEXT", loc._("Are you sure you want to delete this indicator?"))
                    .Add("CALLBACK", new Action(() =>
                    {
                        // The owner's remove callback runs before the row is disposed, and any
                        // exception in these steps is logged and goes no further.
                        try
                        {
                            removeIndicatorHandler?.Invoke(element.indicatorDescription);
                            if (controller is IndicatorElementViewController c)
                            {
                                DisposeController(c);
                                this.indicatorElementControllers.Remove(c);
                                // Dropping the separator when the last row goes keeps the rule
                                // that a separator is shown only while rows exist.
                                if (this.indicatorElementControllers.Count == 0)
                                    Window.Browser.UpdateHtml(SEPARATOR_TEMPLATE, HtmlAction.Delete, string.Empty);
                            }
                        }
                        catch (Exception ex)
                        {
                            Core.Instance.Loggers.Log(ex);
                        }
                    }))
            });
        }

        private void PrepareAndClear()
        {
            // Clears the row markup in the element_list container; the controllers are then
            // disposed, and their Dispose deletes their own elements as well.
            Window?.Browser?.UpdateHtml("element_list", HtmlAction.DeleteChildren, string.Empty);
            foreach (IndicatorElementViewController controller in indicatorElementControllers)
            {
                DisposeController(controller);
            }
            indicatorElementControllers.Clear();
            // Pairs with the AddEventHandler call at the end of Populate, so only one add-click
            // handler is ever attached.
            Window?.Browser?.RemoveEventHandler(ADD_INDICATOR_ELEMENT_TEMPLATE, "onclick", OnAddIndicator_Click);
        }

        private void DisposeController(IndicatorElementViewController controller)
        {
            // A null controller is ignored, so callers need not check for one.
            if (controller == null)
                return;
            // The screen's handlers are taken off before Dispose, so a disposed row can no longer
            // call back into this screen.
            controller.OnRemoveClick -= IndicatorElement_OnRemoveClick;
            controller.OnSettingsClick -= IndicatorElement_OnSettingsClick;
            controller.Dispose();
        }
    }
}
