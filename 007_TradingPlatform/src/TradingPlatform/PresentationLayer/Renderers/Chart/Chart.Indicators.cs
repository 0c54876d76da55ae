/*
 * Manages the indicators shown on a chart: creating them, checking licences and count limits,
 * attaching them to the chart's windows and history data, removing them, and saving and restoring
 * the chart's window, overlay and indicator settings. A new indicator goes from
 * AddIndicator(IndicatorInfo) to AddIndicator(Indicator). That method gates it on licence rules,
 * wraps it in a ChartIndicatorRenderer, registers the renderer in the main window's storage, then
 * hands the indicator to the cached history data. The count of installed renderers is read from
 * every window's IndicatorStorageRenderer. CheckIndicatorsAvailability compares that count with
 * the licence limit and flips each renderer's Allowed flag. The serialization helpers turn
 * windows, overlays and indicators into nested SettingItemGroup trees and rebuild objects from
 * them by name and position.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Drawings.Core.MouseHandlers;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.App.CustomMenuItems;
using TradingPlatform.PresentationLayer.Renderers.Chart.App.CustomMenuItems.RenderersSignals;
using TradingPlatform.PresentationLayer.Renderers.Chart.App.MVC;
using TradingPlatform.PresentationLayer.Renderers.Chart.App.MVC.Controller;
using TradingPlatform.PresentationLayer.Renderers.Chart.App.MVC.Model;
using TradingPlatform.PresentationLayer.Renderers.Chart.App.MVC.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.App.MVC.View.ToolWindows.SettingsTable;
using TradingPlatform.PresentationLayer.Renderers.Chart.Localization;
using TradingPlatform.PresentationLayer.Renderers.Chart.Scripting;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart : ChartBase, ICustomizable, IScrollableChart, ICrosshairable,
        IMvcView<ModelDataType>, TradingPlatform.BusinessLayer.Chart.IChart
    {
        #region Methods

        #region Public methods

        public Indicator AddIndicator(IndicatorInfo indicatorInfo, bool setupProperties = true,
            IList<SettingItem> settings = null, IList<SettingItem> indicatorRendererParameters = null, bool visibile = true)
        {
            // A null info yields null and creates nothing.
            if (indicatorInfo == null) return null;

            // The chart is set on the indicator before its settings are assigned, so that step can
            // already see the chart.
            var indicator = Core.Instance.Indicators.CreateIndicator(indicatorInfo);
            indicator.CurrentChart = this;

            // Caller-supplied settings win; otherwise the stored default template for this
            // indicator name is applied, if one exists.
            if (settings != null)
            {
                indicator.Settings = settings;
            }
            else
            {
                var currentSettings = Application.Instance.Settings.GetDefaultSettings(TemplateType.Indicator, indicator.Name);
                if (currentSettings != null)
                {
                    indicator.Settings = currentSettings;
                    try
                    {
                        // Renderer parameters are derived from the template only when the caller
                        // gave none; the template's window item becomes the only parameter.
                        if (indicatorRendererParameters == null)
                        {
                            indicatorRendererParameters = new List<SettingItem> { currentSettings.GetItemByName(Indicator.WindowSettingName) };

                            // The legend value is read through the window item, so it is null when
                            // the template has no window item or no legend entry.
                            var legend = indicatorRendererParameters?.GetItemByPath(Indicator.WindowSettingName,
                                IndicatorRendererSettingNames.Legend);
                            if (legend != null)
                            {
                                var select = legend.Value as SelectItem;
                                if (select != null)
                                {
                                    // Legend values -2, -1 and 0 are kept as they are; any other
                                    // integer, say 3, is replaced by
                                    // IndicatorPosition.AddWindowFormat, and non-integer values
                                    // are left untouched.
                                    if (select.Value is int val && !val.IsOneOf(-2, -1, 0))
                                        select.Value = IndicatorPosition.AddWindowFormat;
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // A malformed template only loses its renderer parameters; the indicator
                        // is still added with the settings already assigned.
                        Core.Instance.Loggers.Log(e);
                    }
                }
            }

            // Any refusal by the overload, such as a licence check, a count limit or missing
            // history data, turns into a null result here.
            if (!AddIndicator(indicator, setupProperties, indicatorRendererParameters, visibile))
            {
                return null;
            }

            return indicator;
        }

        public bool AddIndicator(Indicator indicator, bool setupProperties = true, IList<SettingItem> indicatorRendererParameters = null,
            bool isRestored = false, bool visible = true)
        {
            // The licence gates below are bypassed when either RemoveLimitsForIndicators rule
            // allows this symbol or the symbol's state is Complete; with no symbol the bypass is
            // false.
            bool superAllowed = this.Model?.Symbol is { } symbol
                ? Core.Instance.RulesManager.IsAllowed(LicenceFeatures.RemoveLimitsForIndicators, symbol).Status == TradingOperationStatus.Allowed ||
                  Core.Instance.RulesManager.IsAllowed(LicenceFeatures.RemoveLimitsForIndicators_V2, symbol).Status == TradingOperationStatus.Allowed ||
                  symbol.State == BusinessObjectState.Complete
                : false;

            // Each specific indicator name below is accepted when any one of the listed licence
            // rule items exists; otherwise the matching error is raised and false is returned
            // before anything is created.
            if (!superAllowed && indicator.Name == Indicator.InterpolatedMovingAverageName)
            {
                if ((Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RemoveLimitsForIndicators_V2) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.LimitedIndicators_V2) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RegularAccess) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RemoveLimitsForIndicators)) is null)
                {
                    Core.Instance.Licences.OnLicenceCheckError(CoreLanguageInfo.YouAreNotAllowedToAddIndicator,
                        LicenceFeatures.RemoveLimitsForIndicators_V2);
                    return false;
                }
            }

            if (!superAllowed && indicator.Name == Indicator.WaveTrendOscillatorName)
            {
                if ((Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RemoveLimitsForIndicators_V2) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.LimitedIndicators_V2) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RegularAccess) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RemoveLimitsForIndicators)) is null)
                {
                    Core.Instance.Licences.OnLicenceCheckError(CoreLanguageInfo.YouAreNotAllowedToAddIndicator_NoLoc,
                        LicenceFeatures.RemoveLimitsForIndicators_V2);
                    return false;
                }
            }

            if (!superAllowed && indicator.Name == Indicator.SchaffTrendCycleTCIIName)
            {
                if ((Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RemoveLimitsForIndicators_V2) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.LimitedIndicators_V2) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RegularAccess) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RemoveLimitsForIndicators)) is null)
                {
                    Core.Instance.Licences.OnLicenceCheckError(CoreLanguageInfo.YouAreNotAllowedToAddIndicator_Quis, LicenceFeatures.RemoveLimitsForIndicators_V2);
                    return false;
                }
            }

            // This gate checks a shorter chain than the three above, without the
            // RemoveLimitsForIndicators_V2 item.
            if (!superAllowed && indicator.Name == Indicator.VolumeDeltaSegmentationIndicatorName_V2)
            {
                if ((Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.LimitedIndicators_V2) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RegularAccess) ??
                    Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RemoveLimitsForIndicators)) is null)
                {
                    Core.Instance.Licences.OnLicenceCheckError(CoreLanguageInfo.YouAreNotAllowedToAddIndicator_Fit, LicenceFeatures.LimitedIndicators_V2);
                    return false;
                }
            }

            // The count includes renderers already marked not allowed, so restored but disabled
            // indicators still use up the limit.
            var indicatorsCountLimit = GetIndicatorsCountAllowed();
            var exceededIndicatorsCount = GetInstalledIndicatorsCount();

            // Example: with a limit of 2 and 2 renderers installed, allowed is false.
            var allowed = exceededIndicatorsCount < indicatorsCountLimit;
            if (!allowed)
            {
                // The limit message is shown only when the chart has a symbol; it embeds the
                // numeric limit between two localized parts.
                if (this.Model?.Symbol != null)
                {
                    string msg = $"{CoreLanguageInfo.LimitedIndicatorsMsg}{indicatorsCountLimit}{CoreLanguageInfo.LimitedIndicatorsMsg_V2}";
                    Core.Instance.Licences.OnLicenceCheckError(msg, string.Empty);
                }

                // A restored indicator is still added past the limit, but its renderer is created
                // with Allowed false; a new one is rejected.
                if (!isRestored)
                    return false;                
            }

            try
            {
                // Exceptions from here on are logged and the method still returns true.
                var indicatorRenderer = new ChartIndicatorRenderer(indicator, this)
                {
                    Allowed = allowed
                };

                // Explicit renderer parameters replace the renderer's settings; the visible flag
                // is used only when no parameters were given.
                if (indicatorRendererParameters != null)
                {
                    indicatorRenderer.Settings = indicatorRendererParameters;
                }
                else
                {
                    indicatorRenderer.Visible = visible;
                }

                // The properties dialog is opened through an application command that carries the
                // renderer, captioned and marked by the indicator's short name.
                if (setupProperties)
                {
                    var initializeIndicatorCommand = new ApplicationCommandOpenPlugin
                    {
                        Name = TemplateName.SetupIndicatorProperties,
                        Parameters = new PluginParameters(TemplateName.ChartIndicatorRenderer, indicatorRenderer)
                            .Add(TemplateName.Caption, indicatorRenderer.Indicator.ShortName + CommandNames.Parameters),
                        Marker = indicatorRenderer.Indicator.ShortName
                    };
                    Application.Instance.SendCommand(initializeIndicatorCommand);
                }

                // The renderer shares the main price renderer's series.
                indicatorRenderer.Series = this.mainPriceRenderer.Series;

                // The renderer always starts in the main window's storage; CorrectIndicatorWindows
                // then rearranges the windows.
                MainWindow.IndicatorStorageRenderer.Indicators.Add(indicatorRenderer);

                CorrectIndicatorWindows();

                // Without cached history data the method returns false, after the renderer has
                // already been placed in the main window.
                var hd = this.cashItem?.historicalData;
                if (hd == null)
                    return false;

                indicator.CurrentChart = this;
                hd.AddIndicator(indicator);

                // Volume-analysis indicators need output from the volume calculation: with no
                // calculation progress the renderer set is told the calculation finished, with a
                // finished calculation the output is presented on a worker thread, and while it is
                // still running nothing is done here.
                if (indicator is IVolumeAnalysisIndicator)
                {
                    if (hd.VolumeAnalysisCalculationProgress is null)
                    {
                        this.VolumeAnalysisRenderersSet.HandleCalculationFinished(false, false);
                    }
                    else
                    {
                        if (hd.VolumeAnalysisCalculationProgress.State ==
                            VolumeAnalysisCalculationState.Finished)
                        {
                            if (hd.TryGetIndicatorWrapper(indicator, out var indicatorWrapper))
                            {
                                Task.Run(() =>
                                {
                                    this.VolumeAnalysisRenderersSet.PresentOutput(indicatorWrapper);
                                });
                            }
                        }
                    }
                }

                // The buffer is redrawn so the new renderer appears without waiting for the next
                // update.
                RedrawBuffer();
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, CoreLanguageInfo.AddIndicatorErrorMsg, LoggingLevel.Trading);
            }

            // True is returned even when the try block logged an exception.
            return true;
        }

        /// <summary>
        /// Removes a renderer from its window and disposes it, then stops the indicator and, when
        /// dispose is true, disposes it on a background task.
        /// </summary>
        public void RemoveIndicator(ChartIndicatorRenderer indicatorRenderer,
            bool callCorrectIndicatorWindows = true, bool dispose = true)
        {
            if (indicatorRenderer == null) return;

            var indicator = indicatorRenderer.Indicator;

            // The renderer is removed only when its window index is still within the container;
            // either way it is disposed.
            if (indicatorRenderer.WindowsNumber < this.windowsContainer.Windows.Count)
            {
                this.windowsContainer.Windows[indicatorRenderer.WindowsNumber].IndicatorStorageRenderer.Indicators.Remove(
                    indicatorRenderer);
            }

            indicatorRenderer.Dispose();

            // RemoveAllIndicators passes false here so the windows are rearranged once after the
            // whole batch.
            if (callCorrectIndicatorWindows)
                CorrectIndicatorWindows();

            // Volume analysis is recalculated only when a calculation exists for the history data.
            if (indicator is IVolumeAnalysisIndicator && this.cashItem?.historicalData?.VolumeAnalysisCalculationProgress is not null)
            {
                this.VolumeAnalysisRenderersSet.RecalculateVolumeAnalysisAsync();
            }

            // Stopping and disposing run on a background task, so this method returns before the
            // indicator has stopped.
            Task.Factory.StartNew(() =>
            {
                indicator.RaiseRequestToStop();
                if (dispose)
                {
                    indicator.Dispose();
                }
            });

            // Removing a renderer frees a slot, so a renderer marked not allowed may become
            // allowed again.
            CheckIndicatorsAvailability();
        }

        /// <summary>
        /// Removes every indicator renderer from every window, then rearranges the windows and
        /// redraws once.
        /// </summary>
        public void RemoveAllIndicators(bool dispose = true)
        {
            // IndicatorRenderers builds a new list on each read, so removing renderers from the
            // windows does not shift the indexes of this loop.
            var indicators = this.IndicatorRenderers;
            if (indicators is not null)
            {
                for (var i = 0; i < indicators.Count; ++i)
                {
                    RemoveIndicator(indicators[i], false, dispose);
                }
                CorrectIndicatorWindows();
                RedrawBuffer();
            }
        }

        #endregion

        #endregion

        /// <summary>
        /// Collects renderers from every window in window order into a new list; it is null when
        /// there is no windows container.
        /// </summary>
        public List<ChartIndicatorRenderer> IndicatorRenderers
        {
            get
            {
                if (this.windowsContainer == null)
                    return null;

                var result = new List<ChartIndicatorRenderer>();

                for (var i = 0; i < this.windowsContainer.Windows.Count; i++)
                {
                    result.AddRange(this.windowsContainer.Windows[i].IndicatorStorageRenderer.Indicators);
                }

                return result;
            }
        }

        /// <summary>
        /// Returns the maximum number of indicator renderers for this chart: int.MaxValue when any
        /// listed licence rule item exists or a per-symbol rule lifts the limit, otherwise 2, or 3
        /// for a matching vendor.
        /// </summary>
        private int GetIndicatorsCountAllowed()
        {
            // The default limit when no licence rule lifts it.
            var indicatorsCountLimit = 2;
            // Any one of these five rule items makes the count unlimited.
            if ((Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.LimitedIndicators_V5) ??
                Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RegularAccess) ??
                Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.LimitedIndicators_V2) ??
                Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.LimitedIndicators) ??
                Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.RemoveLimitsForIndicators)) is not null)
            {
                indicatorsCountLimit = int.MaxValue;
            }
            else if (Core.Instance.Licences.GetLicenceRuleItem(LicenceFeatures.LimitedIndicators) is not null)
            {
                indicatorsCountLimit = 5;
            }
            else
            {
                // A missing connection or vendor name throws, and the empty catch keeps the limit
                // at 2.
                try
                {
                    // The vendor name is lowercased and matched by substring against
                    // ConstantStrings.IQFeedSupportedLoc.
                    if (this.Model?.Symbol != null && this.Model.Symbol.Connection.VendorName.ToLower().Contains(ConstantStrings.IQFeedSupportedLoc))
                        indicatorsCountLimit = 3;
                }
                catch
                {
                }

                // Per-symbol rules can still lift the limit after the vendor check; with a null
                // symbol the result depends on IsAllowedBySymbol.
                var unlimitedByUser = Core.Instance.RulesManager.IsAllowedBySymbol(this.Model?.Symbol, LicenceFeatures.RemoveLimitsForIndicators) ||
                    Core.Instance.RulesManager.IsAllowedBySymbol(this.Model?.Symbol, LicenceFeatures.LimitedIndicators_V5);

                if (unlimitedByUser)
                {
                    indicatorsCountLimit = int.MaxValue;
                }
            }

            return indicatorsCountLimit;
        }

        /// <summary>
        /// Sums the renderers in every window, allowed or not; it assumes the windows container
        /// exists.
        /// </summary>
        private int GetInstalledIndicatorsCount()
        {
            return this.windowsContainer.Windows.Sum(w => w.IndicatorStorageRenderer.Indicators.Count);
        }

        /// <summary>
        /// Brings the renderers' Allowed flags in line with the current limit, in window order.
        /// </summary>
        public void CheckIndicatorsAvailability()
        {
            var indicatorsCountAllowed = GetIndicatorsCountAllowed();
            var installedIndicatorsCount = GetInstalledIndicatorsCount();

            // Example: limit 5 with 3 installed enables up to 2 renderers that are not allowed,
            // taken from the front.
            if (installedIndicatorsCount < indicatorsCountAllowed)
            {
                foreach (var indRend in IndicatorRenderers.Where(x => !x.Allowed).Take(indicatorsCountAllowed - installedIndicatorsCount))
                {
                    indRend.Allowed = true;
                }
            }
            else
            {
                // Example: limit 2 with 4 installed disables the last 2 visible renderers, taken
                // from the back; when the counts are equal, Take(0) changes nothing.
                foreach (var indRend in IndicatorRenderers.Where(x => x.Visible).Reverse().Take(installedIndicatorsCount - indicatorsCountAllowed))
                {
                    indRend.Allowed = false;
                }
            }

        }

        #region Serilalization

        /// <summary>
        /// Builds one Window group per window, holding its Collapsed flag, height coefficient and
        /// any plate renderer settings, under a WindowsContainer group whose child nodes are
        /// hidden.
        /// </summary>
        private SettingItem GetWindowsContainerSettings()
        {
            try
            {
                var windowsSettings = new List<SettingItem>();
                for (var index = 0; index < this.windowsContainer.Windows.Count; index++)
                {
                    var theWindow = this.windowsContainer.Windows[index];
                    
                    // Collapsed and height coefficient are saved by position;
                    // RestoreWindowsContainerSettings reads them back by these same names.
                    var settings = new List<SettingItem>
                    {
                        new SettingItemBoolean(ChartLocalization.Collapsed, theWindow.Collapsed),
                        new SettingItemDouble(ChartLocalization.ChartWindow_HeightKoef, theWindow.HeightKoef)
                    };

                    // A Plates group is added only when the window has at least one plate
                    // renderer.
                    var plateGroups = new List<SettingItem>();
                    var plateRenderers = theWindow.MainThreadRenderers?.OfType<ChartPlateRenderer>()
                        .ToList();
                    if (plateRenderers != null)
                    {
                        for (int i = 0; i < plateRenderers.Count; i++)
                        {
                            plateGroups.Add(new SettingItemGroup($"{ChartLocalization.Plate}{index}",
                                plateRenderers[i].Settings));
                        }
                    }

                    if (plateGroups.Count > 0)
                    {
                        settings.Add(new SettingItemGroup(ChartLocalization.Plates, plateGroups));
                    }

                    // Window groups are stored in window order, because restore matches them to
                    // windows by index.
                    windowsSettings.Add(new SettingItemGroup(ChartLocalization.Window, settings) { VisibilityMode = VisibilityMode.HiddenChildNodes });
                }

                return new SettingItemGroup(ChartLocalization.WindowsContainer, windowsSettings) { VisibilityMode = VisibilityMode.HiddenChildNodes };
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, ChartLocalization.WindowsContainerSavingError, LoggingLevel.Trading, null);
                // On failure the container group is still returned, but with a null value, so the
                // saved layout has the key without window entries.
                return new SettingItemGroup(ChartLocalization.WindowsContainer, null) { VisibilityMode = VisibilityMode.HiddenChildNodes };
            }
        }

        /// <summary>
        /// Applies saved window states to the existing windows by index, then relays out the
        /// windows; it creates no windows.
        /// </summary>
        private void RestoreWindowsContainerSettings(SettingsHolder dataContainer)
        {
            try
            {
                if (!dataContainer.TryGetValue(ChartLocalization.WindowsContainer, out var windowsContainerItem))
                    return;

                // A missing key or a value that is not a group leaves the windows unchanged.
                if (windowsContainerItem is not SettingItemGroup windowsContainerItemGroup)
                    return;

                // Saved entries beyond the current window count are skipped.
                for (int i = 0; i < ((List<SettingItem>)windowsContainerItemGroup.Value).Count; i++)
                {
                    if (i < this.windowsContainer.Windows.Count)
                    {
                        if (((List<SettingItem>)windowsContainerItemGroup.Value)[i].Value is List<SettingItem> settings)
                        {
                            var window = settings.GetItemByName(ChartLocalization.Collapsed);
                            this.windowsContainer.Windows[i].Collapsed = (bool)window.Value;

                            var koef = settings.GetItemByName(ChartLocalization.ChartWindow_HeightKoef);
                            this.windowsContainer.Windows[i].HeightKoef = (double)koef.Value;


                            // Plate settings are matched to the window's plate renderers by
                            // position.
                            var plateGroups = settings.GetItemByName(ChartLocalization.Plates)?.Value as IList<SettingItem>;
                            if (plateGroups != null)
                            {
                                var plateRenderers = this.windowsContainer.Windows[i].MainThreadRenderers?.OfType<ChartPlateRenderer>()
                                    .ToList();
                                if (plateRenderers != null)
                                {
                                    for (int j = 0; j < plateRenderers.Count; j++)
                                    {
                                        // The loop stops when fewer plates were saved than the
                                        // window now has; the remaining plates keep their current
                                        // settings.
                                        if (plateGroups.Count <= j)
                                            break;
                                        if (plateGroups[j].Value is List<SettingItem> plateSettings)
                                        {
                                            plateRenderers[j].Settings = plateSettings;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // The windows are laid out again so the restored height coefficients and collapsed
                // states take effect.
                this.windowsContainer.LayoutWindows();
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, ChartLocalization.WindowsContainerRestoringError, LoggingLevel.Trading);
            }
        }

        /// <summary>
        /// Saves each overlay's settings as an Overlay group inside an OverlaysContainer group.
        /// </summary>
        private SettingItem GetOverlaysSettings()
        {
            var overlaysSettings = new List<SettingItem>();

            foreach (var chartOverlay in this.Overlays)
            {
                SettingItemGroup chartOverlaySetting = new SettingItemGroup(ChartLocalization.Overlay, chartOverlay.Settings);
                overlaysSettings.Add(chartOverlaySetting);
            }

            var overlaysGroup = new SettingItemGroup(ChartLocalization.OverlaysContainer, overlaysSettings)
            { VisibilityMode = VisibilityMode.HiddenChildNodes };

            return overlaysGroup;
        }

        /// <summary>
        /// Creates new overlays from saved settings and returns them for the caller to attach; when
        /// an exception occurs, the overlays created before it are still returned.
        /// </summary>
        private List<ChartOverlay> RestoreOverlaysSettings(SettingsHolder dataContainer)
        {
            var overlays = new List<ChartOverlay>();
            try
            {
                if (!dataContainer.TryGetValue(ChartLocalization.OverlaysContainer, out var overlaysItem))
                    return overlays;

                if (overlaysItem is not SettingItemGroup overlaysItemGroup)
                    return overlays;

                // Entries whose value is not a settings list are skipped without creating an
                // overlay.
                foreach (var overlayItem in (List<SettingItem>)overlaysItemGroup.Value)
                {
                    if (overlayItem.Value is not List<SettingItem> overlaySettings)
                        continue;

                    // The overlay is created first and then given the saved settings.
                    var chartOverlay = InitializeChartOverlay(null);
                    chartOverlay.Settings = overlaySettings;

                    overlays.Add(chartOverlay);
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, ChartLocalization.OverlaysContainerRestoringError, LoggingLevel.Trading);
            }

            return overlays;
        }



        /// <summary>
        /// Saves each indicator's settings together with its renderer's window item, grouped under
        /// the indicator's name.
        /// </summary>
        private SettingItemGroup GetIndicatorsSettings()
        {
            var indicatorsSettings = new List<SettingItem>();

            var indicatorRenderers = this.IndicatorRenderers;
            for (var index = 0; index < indicatorRenderers.Count; index++)
            {
                var indicatorRenderer = indicatorRenderers[index];
                if (indicatorRenderer != null)
                {
                    // The window item is added into the list that the indicator's Settings
                    // returns.
                    var indicatorSettings = indicatorRenderer.Indicator.Settings;
                    // Only the renderer's window setting is kept; RestoreIndicatorsSettings reads
                    // it back as the renderer parameters.
                    var indicatorRendererSettingsItem = indicatorRenderer.Settings.GetItemByName(Indicator.WindowSettingName);
                    if (indicatorRendererSettingsItem != null)
                    {
                        indicatorSettings.Add(indicatorRendererSettingsItem);
                    }
                    // The group name is the indicator name, which restore falls back on when no
                    // script key was saved.
                    SettingItemGroup indicatorsGroup = new SettingItemGroup(indicatorRenderer.Indicator.Name, indicatorSettings);
                    indicatorsSettings.Add(indicatorsGroup);
                }
            }

            return new SettingItemGroup(ChartLocalization.IndicatorsContainer, indicatorsSettings)
            { VisibilityMode = VisibilityMode.HiddenChildNodes };
        }

        /// <summary>
        /// Rebuilds indicators and their renderer parameters from saved groups without adding them
        /// to any chart; the caller must add each pair.
        /// </summary>
        private static List<(Indicator, List<SettingItem>)> RestoreIndicatorsSettings(SettingsHolder dataContainer)
        {
            var result = new List<(Indicator, List<SettingItem>)>();
            try
            {
                if (!dataContainer.TryGetValue(ChartLocalization.IndicatorsContainer, out var indicatorsItem))
                    return result;

                if (indicatorsItem is not SettingItemGroup indicatorsItemGroup)
                    return result;

                foreach (var indicatorItem in (List<SettingItem>)indicatorsItemGroup.Value)
                {
                    if (indicatorItem is not SettingItemGroup)
                        continue;
                    if (indicatorItem.Value is not List<SettingItem> indicatorSettings)
                        continue;

                    Indicator newIndicator = null;
                    // A saved script key is tried first; a key that fails to parse, or an
                    // indicator that cannot be created from it, falls back to creating by name.
                    var script = indicatorSettings.GetItemByName(Indicator.ScriptKeySettingName);
                    if (script != null)
                    {
                        // A parsed key equal to the default value is treated as no key.
                        ScriptKey scriptKey = ScriptKey.CreateScriptKeyFromString(script.Value.ToString());
                        if (scriptKey != default)
                        {
                            newIndicator = Core.Instance.Indicators.CreateIndicator(scriptKey);
                        }
                    }

                    if (newIndicator == null)
                    {
                        // The fallback looks the indicator up by the group name with
                        // ScriptCreationType.Diagnostics.
                        newIndicator = Core.Instance.Indicators.CreateIndicator(indicatorItem.Name, string.Empty, string.Empty, ScriptCreationType.Diagnostics);
                    }

                    // Unknown indicators are logged with their name and skipped, so the other
                    // indicators still restore.
                    if (newIndicator == null)
                    {
                        Core.Instance.Loggers.Log(CoreLanguageInfo.IndicatorNotFound + indicatorItem.Name, LoggingLevel.Trading);
                        continue;
                    }

                    // The full saved list, window item included, becomes the indicator's settings.
                    newIndicator.Settings = indicatorSettings;
                    var indicatorRendererParameters = new List<SettingItem>();
                    // The window item is copied into the renderer parameters; without it the list
                    // stays empty, so the renderer keeps its default settings.
                    var ifn = indicatorSettings.GetItemByName(Indicator.WindowSettingName);
                    if (ifn != null)
                    {
                        indicatorRendererParameters.Add(ifn);
                    }

                    // Pairs are returned in saved order, which is the window order used when they
                    // were saved.
                    result.Add((newIndicator, indicatorRendererParameters));
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, ChartLocalization.IndicatorContainerRestoringError, LoggingLevel.Trading);
            }

            return result;
        }

        #endregion
    }
}
