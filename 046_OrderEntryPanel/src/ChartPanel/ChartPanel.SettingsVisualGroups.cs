/*
 * Arranges the chart panel's settings into labelled visual groups, copies global application
 * settings into the chart's renderers, and handles drag-and-drop and the state of the
 * mouse-trading toolbar button. ProcessSettingsVisualGroups builds a fixed set of top-level
 * groups, with five sub-groups nested under visual trading, and assigns each setting to a group by
 * its name path. UpdateSettings pushes global values into the volume bars, info window and volume
 * profile code and the latency observer, adjusts time zones, then redraws the chart. Drag-and-drop
 * accepts current-symbol and current-account payloads on top of the base types and refreshes the
 * title after each drop.
 */
#region Import

using System;
using System.Collections.Generic;
using System.Drawing.Design;
using System.Linq;
using System.Text.Json;
using System.Timers;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Menu;
using TradingPlatform.PresentationLayer.Panels;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Bases;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Indicator;
using TradingPlatform.PresentationLayer.Plugins.Menu;
using TradingPlatform.PresentationLayer.Plugins.Renderers;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Plugins.Settings;
using TradingPlatform.PresentationLayer.Plugins.UI;
using TradingPlatform.PresentationLayer.Rendering.Common;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.DataSeries;
using TradingPlatform.PresentationLayer.Renderers.Chart.EventArgs;
using TradingPlatform.PresentationLayer.Renderers.Chart.TradingTools;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using TradingPlatform.PresentationLayer.Renderers.Helpers.DrawBands;
using TradingPlatform.PresentationLayer.Elements.Controls;

#endregion

namespace ChartPanel
{
     public partial class ChartPanel : Plugin, IGetOrderParameters, IIndicatorSupportedPlugin, IAggregationSupportedPlugin, IDrawingToolSupportedPlugin,
          ISymbolsMappingDependency, ILinkable, ILinkingArgumentProvider, ILinkingArgumentHandler, ISupportGlobalRefreshAndReloadHistory
     {
          #region Properties

          /// <summary>
          /// Assigns settings to display groups by path: each string array walks from a top-level
          /// setting name down through nested item names, so a nested path targets one child item
          /// rather than its whole parent node.
          /// </summary>
          public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
          {
               // The base implementation runs first, so the assignments below are made on top of
               // whatever grouping it applies.
               base.ProcessSettingsVisualGroups(settings);

               // The numeric argument orders the groups in ascending value; 35 and 41 place time
               // separators and price levels directly after time scale and price scale without
               // shifting the other groups.
               var viewGroup = new SettingItemVisualGroup(loc._("View"), 10);
               var dataStyleGroup = new SettingItemVisualGroup(loc._("Data style"), 20);
               var timeScaleGroup = new SettingItemVisualGroup(loc._("Time scale"), 30);
               var timeSeparatorsGroup = new SettingItemVisualGroup(loc._("Time separators"), 35);
               var priceScaleGroup = new SettingItemVisualGroup(loc._("Price scale"), 40);
               var priceLevelsGroup = new SettingItemVisualGroup(loc._("Price levels"), 41);
               var visualTradingGroup = new SettingItemVisualGroup(loc._("Visual trading"), 50);

               // These five groups take visualTradingGroup as parent, so their numbers order them
               // only among themselves inside visual trading, not against the top-level groups.
               var positionVisualTradingSubGroup = new SettingItemVisualGroup(loc._("Positions"), 10, visualTradingGroup);
               var ordersVisualTradingSubGroup = new SettingItemVisualGroup(loc._("Orders"), 20, visualTradingGroup);
               var tradesVisualTradingSubGroup = new SettingItemVisualGroup(loc._("Trades"), 30, visualTradingGroup);
               var stopLossVisualTradingSubGroup = new SettingItemVisualGroup(loc._("Stop loss"), 40, visualTradingGroup);
               var takeProfitVisualTradingSubGroup = new SettingItemVisualGroup(loc._("Take profit"), 50, visualTradingGroup);

               var orderEntryGroup = new SettingItemVisualGroup(loc._("Order Entry"), 60);
               var quickRulerGroup = new SettingItemVisualGroup(loc._("Quick ruler"), 65);
               var infoWindowGroup = new SettingItemVisualGroup(loc._("Info window"), 70);
               var volumeBarsGroup = new SettingItemVisualGroup(loc._("Volume bars"), 80);
               var eventTradingGroup = new SettingItemVisualGroup(loc._("Event trading"), 90);

               settings.ApplyVisualGroup(dataStyleGroup, new[] { "ChartSettings", "Data style" });
               settings.ApplyVisualGroup(dataStyleGroup, new[] { "ChartSettings", "gr_type" });
               settings.ApplyVisualGroup(dataStyleGroup, new[] { "ChartSettings", "BidAskColors" });
               settings.ApplyVisualGroup(dataStyleGroup, new[] { "ChartSettings", "LevelChangedColor" });
               // HistoryType is a top-level setting, unlike the ChartSettings paths above, yet it
               // is shown with the data style options.
               settings.ApplyVisualGroup(dataStyleGroup, new[] { "HistoryType" });

               settings.ApplyVisualGroup(quickRulerGroup, new[] { "ChartSettings", "RulerRenderer" });
               settings.ApplyVisualGroup(infoWindowGroup, new[] { "ChartSettings", "Info window" });
               settings.ApplyVisualGroup(volumeBarsGroup, new[] { "ChartSettings", "VolumeBarsGroup" });

               settings.ApplyVisualGroup(timeScaleGroup, new[] { "ChartSettings", "Time scale" });
               settings.ApplyVisualGroup(timeScaleGroup, new[] { "ChartSettings", "ShowEmptyBars" });
               settings.ApplyVisualGroup(timeScaleGroup, new[] { "ChartSettings", "showAllSessions" });

               settings.ApplyVisualGroup(timeSeparatorsGroup, new[] { "ChartSettings", "Time separators" });

               settings.ApplyVisualGroup(viewGroup, new[] { "ChartSettings", "TimeToNextBar" });
               settings.ApplyVisualGroup(viewGroup, new[] { "ChartSettings", "Back top color" });
               settings.ApplyVisualGroup(viewGroup, new[] { "ChartSettings", "Back bottom color" });

               settings.ApplyVisualGroup(viewGroup, new[] { "ChartSettings", "MouseWheelAction" });
               settings.ApplyVisualGroup(viewGroup, new[] { "ChartSettings", "CrossHairGroup" });
               settings.ApplyVisualGroup(viewGroup, new[] { "ChartSettings", "PriceScaleRendereGroup" });
               settings.ApplyVisualGroup(viewGroup, new[] { "ChartSettings", "NumberScaleGroup" });
               settings.ApplyVisualGroup(viewGroup, new[] { "ChartSettings", "PreviewGroup" });

               // GridTime lives inside the Time scale node, which was given to the time scale
               // group above; this path takes that single item out to the view group.
               settings.ApplyVisualGroup(viewGroup, new[] { "ChartSettings", "Time scale", "GridTime" });
               // These four are top-level panel settings rather than ChartSettings children.
               settings.ApplyVisualGroup(viewGroup, new[] { "ShowSideBar" });
               settings.ApplyVisualGroup(viewGroup, new[] { "ShowToolBar" });
               settings.ApplyVisualGroup(viewGroup, new[] { "ShowOebar" });
               settings.ApplyVisualGroup(viewGroup, new[] { "ShowConfirmationOnClosePanel" });

               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "PriceScaleGroup" });
               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "SpreadRendererGroup" });
               // PriceScaleRendereGroup as a whole was assigned to the view group above; these
               // calls, made after that one, give its individual axis, font, colour and marking
               // items to the price scale group instead.
               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "PriceScaleRendereGroup", "UseCustomYMarkings" });
               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "PriceScaleRendereGroup", "CustomYMarkingValue" });
               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "PriceScaleRendereGroup", "HighlightMarkingsStep" });
               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "PriceScaleRendereGroup", "GridPriceHLColor" });
               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "PriceScaleRendereGroup", "PriceScaleFont" });
               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "PriceScaleRendereGroup", "PriceScaleTextColor" });
               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "PriceScaleRendereGroup", "PriceScaleTextAlignment" });
               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "PriceScaleRendereGroup", "PriceScaleAxisColor" });
               settings.ApplyVisualGroup(priceScaleGroup, new[] { "ChartSettings", "PriceScaleRendereGroup", "PriceScaleBackColor" });

               settings.ApplyVisualGroup(priceLevelsGroup, new[] { "ChartSettings", "PriceLevelsGroup" });

               // The parent trading tools node goes to visual trading, then each style child is
               // given its own sub-group; stop loss and take profit sit one level deeper under
               // SlTpTradingToolStyle.
               settings.ApplyVisualGroup(visualTradingGroup, new[] { "ChartSettings", "TradingToolsRendererGroup" });
               settings.ApplyVisualGroup(positionVisualTradingSubGroup, new[] { "ChartSettings", "TradingToolsRendererGroup", "PositionTradingToolStyle" });
               settings.ApplyVisualGroup(ordersVisualTradingSubGroup, new[] { "ChartSettings", "TradingToolsRendererGroup", "OrderTradingToolStyle" });
               settings.ApplyVisualGroup(stopLossVisualTradingSubGroup, new[] { "ChartSettings", "TradingToolsRendererGroup", "SlTpTradingToolStyle", "StopLossStyle" });
               settings.ApplyVisualGroup(takeProfitVisualTradingSubGroup, new[] { "ChartSettings", "TradingToolsRendererGroup", "SlTpTradingToolStyle", "TakeProfitStyle" });
               settings.ApplyVisualGroup(tradesVisualTradingSubGroup, new[] { "ChartSettings", "TradingToolsRendererGroup", "TradeTradingToolStyle" });

               settings.ApplyVisualGroup(orderEntryGroup, new[] { "chart.showingOE" });
               // ShowOebar was also passed to the view group above; this later call is the last
               // assignment made for that path.
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "ShowOebar" });

               settings.ApplyVisualGroup(orderEntryGroup, new[] { "OEQtyButtons" });

               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings" });
               // Every action path below has the shape action name then "action.show", so only
               // each action's show flag is targeted; adding an action button means adding a line
               // in the same form.
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "sell_ask", "sell_ask.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "sell_bid", "sell_bid.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "sell_mkt", "sell_mkt.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "buy_ask", "buy_ask.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "buy_bid", "buy_bid.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "buy_mkt", "buy_mkt.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "flatten", "flatten.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "break_even", "break_even.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "closepositions", "closepositions.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "reverse", "reverse.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "cancelorders", "cancelorders.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "cancelbuy", "cancelbuy.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "cancelsell", "cancelsell.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "cancellimit", "cancellimit.show" });
               settings.ApplyVisualGroup(orderEntryGroup, new[] { "oeSettings", "actions", "cancelstop", "cancelstop.show" });

               // The event trading settings are top-level names; OrderQuantity is addressed by its
               // full dotted name as a single path element.
               settings.ApplyVisualGroup(eventTradingGroup, new[] { "EnableEventTrading" });
               settings.ApplyVisualGroup(eventTradingGroup, new[] { "EventTradingRenderer.OrderQuantity" });
               settings.ApplyVisualGroup(eventTradingGroup, new[] { "ShowEventTrading" });
          }

          /// <summary>
          /// Runs the base update, then copies global settings into the chart's parts and redraws;
          /// the redraw comes last so the buffer is rendered with the new values.
          /// </summary>
          public override void UpdateSettings()
          {
               base.UpdateSettings();

               // The unboxing cast throws if the stored value is null or not a bool, which would
               // stop the rest of this method; the same holds for the int cast of the latency
               // limit below.
               var abbreviateVolume = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");
               // One global flag drives three places: the volume bars renderer, the info window
               // renderer and the static VolumeProfileUtils setting, which is shared by every user
               // of that class rather than this panel alone.
               chart.volumeBarsRenderer.AbbreviateVolumes = abbreviateVolume;
               chart.InfoWindowRenderer.AbbreviateVolume = abbreviateVolume;

               // The latency limit is taken in milliseconds, as the setting name states, and
               // handed directly to the observer.
               dataLatencyObserver.DataLatencyLimitMs = (int)Application.Instance.Settings.GetSettingValue("DataLatencyLimitMs");
               VolumeProfileUtils.AbbreviateVolume = abbreviateVolume;

               // The power trades time zone is refreshed only when the chart's current time zone
               // equals the globally selected one; a chart set to some other zone skips this step.
               if (chart.Model.CurrentTimeZone.Equals(Core.Instance.TimeUtils.SelectedTimeZone))
               {
                    UpdatePowerTradesTimeZone();
               }

               // CheckTimeZone runs on every settings update regardless of the comparison above.
               CheckTimeZone();
               chart.RedrawBuffer();
          }

          /// <summary>
          /// Static, so a single container is shared by all panel instances.
          /// </summary>
          public static CustomHotkeysContainer CustomHotkeysContainer { get; set; }
          /// <summary>
          /// A get-only static property can be assigned only by a static initializer or static
          /// constructor, so the list instance itself is fixed for the type.
          /// </summary>
          public static List<Hotkey> Hotkeys { get; }

          #endregion

          /// <summary>
          /// The base handler processes the dropped payload first; the title is refreshed
          /// afterwards so it reflects the state after the drop.
          /// </summary>
          public override void OnDragDrop(NativeDragEventArgs ev)
          {
               base.OnDragDrop(ev);

               base.UpdateTitle();
          }

          /// <summary>
          /// Forwards the symbol controller's drag payload to the base drag-drop start; being
          /// virtual, a derived panel can change what is dragged.
          /// </summary>
          protected virtual void SymbolController_OnDoDragDrop(object[] obj)
          {
               base.DoDragDrop(obj);
          }

          /// <summary>
          /// Extends the base list of accepted drop types with the current-symbol and
          /// current-account interfaces, so symbols and accounts can be dropped onto the chart.
          /// </summary>
          protected override List<Type> DragDropSupportedTypes
          {
               get
               {
                    var types = base.DragDropSupportedTypes;
                    types.Add(typeof(ICurrentSymbol));
                    types.Add(typeof(ICurrentAccount));
                    return types;
               }
          }

          /// <summary>
          /// Refreshes the mouse-trading button; it returns without change when either the chart or
          /// the button controller does not exist yet.
          /// </summary>
          protected virtual void UpdateMouseTradingButton()
          {
               if (chart == null || mouseTradingButtonViewController == null)
                    return;

               // The null-conditional yields null when there is no current symbol, which the
               // enabled check below treats as not tradable.
               var orderTypes = CurrentSymbol?.GetAlowedOrderTypes(OrderTypeUsage.Order);
               var canTrade = CheckCanTrade();

               // Checked mirrors the chart's mouse-trading flag independently of Enabled, so the
               // button can show as checked while disabled.
               mouseTradingButtonViewController.Checked = chart.MouseTradingEnabled;
               // Enabled needs trading permission, a current symbol and at least one allowed
               // market or limit order type; for example, a symbol that allows only stop orders
               // leaves the button disabled.
               mouseTradingButtonViewController.Enabled = canTrade && CurrentSymbol != null && orderTypes != null && orderTypes.Any(ot => ot.Behavior == OrderTypeBehavior.Market || ot.Behavior == OrderTypeBehavior.Limit);
               // The keyboard-trading item follows the mouse-trading button's enabled state
               // exactly.
               enabledKeyBoardTradingButtonItem.Enabled = mouseTradingButtonViewController.Enabled;
          }
     }
}
