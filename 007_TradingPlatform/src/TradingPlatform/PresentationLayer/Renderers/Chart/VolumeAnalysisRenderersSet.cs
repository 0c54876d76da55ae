namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;

    public partial class VolumeAnalysisRenderersSet : ICustomizable, IDisposable, IThemeChanged
    {
        /// <summary>
        /// Shared settings read into every calculation's parameters in CreateCalculationProgress;
        /// its ReloadRequired event is wired to OnReloadRequired in the constructor and unwired in
        /// Dispose.
        /// </summary>
        private readonly VolumeAnalysisRenderersGeneralSettings generalSettings;
        /// <summary>
        /// Bar statistics renderer; its visibility is one of the three that keep the shared
        /// calculation alive, and within this class it is the only renderer also added to the main
        /// window's padding renderers.
        /// </summary>
        private readonly ChartBarStatisticRenderer timeStatisticRenderer;
        private readonly ChartLeftProfileRenderer leftProfileRenderer;
        private readonly ChartRightProfileRenderer rightProfileRenderer;
        /// <summary>
        /// Five step profile renderers, built in the constructor with preset periods and data
        /// fields; their visibility setters drive them through Reload and CancelLoading rather than
        /// through the shared calculation.
        /// </summary>
        private readonly ChartStepProfileRenderer stepProfileRenderer1;
        private readonly ChartStepProfileRenderer stepProfileRenderer2;
        private readonly ChartStepProfileRenderer stepProfileRenderer3;
        private readonly ChartStepProfileRenderer stepProfileRenderer4;
        private readonly ChartStepProfileRenderer stepProfileRenderer5;
        /// <summary>
        /// Its visibility keeps the shared calculation alive, but unlike the cluster and bar
        /// statistics it does not count toward IsRequirePriceLevelsCalculation.
        /// </summary>
        private readonly ChartTimeHistogramRenderer timeHistogramRenderer;
        /// <summary>
        /// Cluster renderer; the only renderer here whose visibility both keeps the shared
        /// calculation alive and requires price levels, and the only one told about calculation
        /// progress and completion.
        /// </summary>
        private readonly ClusterChartRenderer clusterChartRenderer;
        /// <summary>
        /// Five VWAP renderers with preset periods from the constructor; visibility changes reach
        /// them through ReloadRequired and UnsubscribeFromEvents.
        /// </summary>
        private readonly ChartVwapRenderer vwapRenderer1;
        private readonly ChartVwapRenderer vwapRenderer2;
        private readonly ChartVwapRenderer vwapRenderer3;
        private readonly ChartVwapRenderer vwapRenderer4;
        private readonly ChartVwapRenderer vwapRenderer5;
        /// <summary>
        /// Owning chart; the source of the main series' historical data, the model, indicator
        /// renderers, drawing tools and the main window the renderers are added to.
        /// </summary>
        private readonly Chart chart;
        
        public VolumeAnalysisRenderersGeneralSettings GeneralSettings
        {
            get
            {
                return generalSettings;
            }
        }
        
        public ChartBarStatisticRenderer TimeStatisticRenderer
        {
            get
            {
                return timeStatisticRenderer;
            }
        }
        
        public ChartLeftProfileRenderer LeftProfileRenderer
        {
            get
            {
                return leftProfileRenderer;
            }
        }
        
        public ChartRightProfileRenderer RightProfileRenderer
        {
            get
            {
                return rightProfileRenderer;
            }
        }
        
        public ChartStepProfileRenderer StepProfileRenderer1
        {
            get
            {
                return stepProfileRenderer1;
            }
        }
        
        public ChartStepProfileRenderer StepProfileRenderer2
        {
            get
            {
                return stepProfileRenderer2;
            }
        }
        
        public ChartStepProfileRenderer StepProfileRenderer3
        {
            get
            {
                return stepProfileRenderer3;
            }
        }
        
        public ChartStepProfileRenderer StepProfileRenderer4
        {
            get
            {
                return stepProfileRenderer4;
            }
        }
        
        public ChartStepProfileRenderer StepProfileRenderer5
        {
            get
            {
                return stepProfileRenderer5;
            }
        }
        
        public ChartTimeHistogramRenderer TimeHistogramRenderer
        {
            get
            {
                return timeHistogramRenderer;
            }
        }
        
        public ClusterChartRenderer ClusterChartRenderer
        {
            get
            {
                return clusterChartRenderer;
            }
        }
        
        public ChartVwapRenderer VwapRenderer1
        {
            get
            {
                return vwapRenderer1;
            }
        }
        
        public ChartVwapRenderer VwapRenderer2
        {
            get
            {
                return vwapRenderer2;
            }
        }
        
        public ChartVwapRenderer VwapRenderer3
        {
            get
            {
                return vwapRenderer3;
            }
        }
        
        public ChartVwapRenderer VwapRenderer4
        {
            get
            {
                return vwapRenderer4;
            }
        }
        
        public ChartVwapRenderer VwapRenderer5
        {
            get
            {
                return vwapRenderer5;
            }
        }

        /// <summary>
        /// Shows or hides step profile 1. An unchanged value returns early, so a repeated set does
        /// not start a second load or a needless cancel. Showing reloads without forcing a
        /// recalculation and hiding cancels any load in flight; both reach the renderer through the
        /// chart's VolumeAnalysisRenderersSet property.
        /// </summary>
        public bool StepProfileVisible
        {
            get
            {
                return this.StepProfileRenderer1.Visible;
            }
            set
            {
                if ((value == this.StepProfileRenderer1.Visible))
                {
                    return;
                }
                
                // Visible is updated before the reload or cancel, so the getter and
                // StepProfileIsLoading already report the new state when the load call runs.
                this.StepProfileRenderer1.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer1.Reload(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer1.CancelLoading();
                }
            }
        }
        
        /// <summary>
        /// Same pattern as StepProfileVisible, applied to step profile 2; the properties for 3, 4
        /// and 5 below differ only in which renderer they touch.
        /// </summary>
        public bool StepProfileVisible2
        {
            get
            {
                return this.StepProfileRenderer2.Visible;
            }
            set
            {
                if ((value == this.StepProfileRenderer2.Visible))
                {
                    return;
                }
                
                this.StepProfileRenderer2.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer2.Reload(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer2.CancelLoading();
                }
            }
        }
        
        public bool StepProfileVisible3
        {
            get
            {
                return this.StepProfileRenderer3.Visible;
            }
            set
            {
                if ((value == this.StepProfileRenderer3.Visible))
                {
                    return;
                }
                
                this.StepProfileRenderer3.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer3.Reload(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer3.CancelLoading();
                }
            }
        }
        
        public bool StepProfileVisible4
        {
            get
            {
                return this.StepProfileRenderer4.Visible;
            }
            set
            {
                if ((value == this.StepProfileRenderer4.Visible))
                {
                    return;
                }
                
                this.StepProfileRenderer4.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer4.Reload(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer4.CancelLoading();
                }
            }
        }
        
        public bool StepProfileVisible5
        {
            get
            {
                return this.StepProfileRenderer5.Visible;
            }
            set
            {
                if ((value == this.StepProfileRenderer5.Visible))
                {
                    return;
                }
                
                this.StepProfileRenderer5.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer5.Reload(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer5.CancelLoading();
                }
            }
        }
        
        /// <summary>
        /// Shows or hides VWAP 1 with the same early return on an unchanged value. Showing asks the
        /// renderer to reload without forcing a recalculation, while hiding only unsubscribes it
        /// from its events instead of cancelling a load as the profile setters do.
        /// </summary>
        public bool VwapVisible1
        {
            get
            {
                return this.VwapRenderer1.Visible;
            }
            set
            {
                if ((value == this.VwapRenderer1.Visible))
                {
                    return;
                }
                
                this.VwapRenderer1.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.VwapRenderer1.ReloadRequired(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.VwapRenderer1.UnsubscribeFromEvents();
                }
            }
        }

        /// <summary>
        /// VWAP 2 to 5 follow VwapVisible1 exactly, each acting only on its own renderer.
        /// </summary>
        public bool VwapVisible2
        {
            get
            {
                return this.VwapRenderer2.Visible;
            }
            set
            {
                if ((value == this.VwapRenderer2.Visible))
                {
                    return;
                }
                
                this.VwapRenderer2.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.VwapRenderer2.ReloadRequired(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.VwapRenderer2.UnsubscribeFromEvents();
                }
            }
        }

        public bool VwapVisible3
        {
            get
            {
                return this.VwapRenderer3.Visible;
            }
            set
            {
                if ((value == this.VwapRenderer3.Visible))
                {
                    return;
                }
                
                this.VwapRenderer3.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.VwapRenderer3.ReloadRequired(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.VwapRenderer3.UnsubscribeFromEvents();
                }
            }
        }

        public bool VwapVisible4
        {
            get
            {
                return this.VwapRenderer4.Visible;
            }
            set
            {
                if ((value == this.VwapRenderer4.Visible))
                {
                    return;
                }
                
                this.VwapRenderer4.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.VwapRenderer4.ReloadRequired(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.VwapRenderer4.UnsubscribeFromEvents();
                }
            }
        }

        public bool VwapVisible5
        {
            get
            {
                return this.VwapRenderer5.Visible;
            }
            set
            {
                if ((value == this.VwapRenderer5.Visible))
                {
                    return;
                }
                
                this.VwapRenderer5.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.VwapRenderer5.ReloadRequired(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.VwapRenderer5.UnsubscribeFromEvents();
                }
            }
        }

        /// <summary>
        /// Treats the five VWAP renderers as one switch. The getter returns the flag of the first
        /// non-null renderer in order 1 to 5, or false when all five are null; the setter writes
        /// the value to every non-null renderer so they agree. Example: if renderer 1 is on while
        /// renderer 2 was turned off directly, the getter still reports true.
        /// </summary>
        public bool VwapUseInAutoScale
        {
            get
            {
                if ((this.VwapRenderer1 != null))
                {
                    return this.VwapRenderer1.UseInAutoScale;
                }
                
                if ((this.VwapRenderer2 != null))
                {
                    return this.VwapRenderer2.UseInAutoScale;
                }
                
                if ((this.VwapRenderer3 != null))
                {
                    return this.VwapRenderer3.UseInAutoScale;
                }
                
                if ((this.VwapRenderer4 != null))
                {
                    return this.VwapRenderer4.UseInAutoScale;
                }
                
                return ((this.VwapRenderer5 != null) 
                            && this.VwapRenderer5.UseInAutoScale);
            }
            set
            {
                if ((this.VwapRenderer1 != null))
                {
                    this.VwapRenderer1.UseInAutoScale = value;
                }
                
                if ((this.VwapRenderer2 != null))
                {
                    this.VwapRenderer2.UseInAutoScale = value;
                }
                
                if ((this.VwapRenderer3 != null))
                {
                    this.VwapRenderer3.UseInAutoScale = value;
                }
                
                if ((this.VwapRenderer4 != null))
                {
                    this.VwapRenderer4.UseInAutoScale = value;
                }
                
                if ((this.VwapRenderer5 != null))
                {
                    this.VwapRenderer5.UseInAutoScale = value;
                }
            }
        }
        
        /// <summary>
        /// Same show-reload, hide-cancel pattern as the step profiles; this setter neither creates
        /// nor releases the shared calculation.
        /// </summary>
        public bool LeftProfileVisible
        {
            get
            {
                return this.LeftProfileRenderer.Visible;
            }
            set
            {
                if ((value == this.LeftProfileRenderer.Visible))
                {
                    return;
                }
                
                this.LeftProfileRenderer.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.LeftProfileRenderer.Reload(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.LeftProfileRenderer.CancelLoading();
                }
            }
        }
        
        /// <summary>
        /// Same pattern as LeftProfileVisible, for the right profile.
        /// </summary>
        public bool RightProfileVisible
        {
            get
            {
                return this.RightProfileRenderer.Visible;
            }
            set
            {
                if ((value == this.RightProfileRenderer.Visible))
                {
                    return;
                }
                
                this.RightProfileRenderer.Visible = value;
                if (value)
                {
                    this.chart.VolumeAnalysisRenderersSet.RightProfileRenderer.Reload(false);
                }
                else
                {
                    this.chart.VolumeAnalysisRenderersSet.RightProfileRenderer.CancelLoading();
                }
            }
        }
        
        /// <summary>
        /// Bar statistics draw from the shared calculation. Showing them calls
        /// CreateCalculationProgress, which starts a calculation only if none exists or the
        /// existing one lacks price levels. Hiding releases it only when no other consumer still
        /// needs it. Visible is set first because both calls read it through
        /// IsVisibleAnyVolumeAnalysisRenderer and IsRequirePriceLevelsCalculation.
        /// </summary>
        public bool TimeStatisticsVisible
        {
            get
            {
                return this.TimeStatisticRenderer.Visible;
            }
            set
            {
                if ((value == this.TimeStatisticRenderer.Visible))
                {
                    return;
                }
                
                this.TimeStatisticRenderer.Visible = value;
                if (value)
                {
                    this.CreateCalculationProgress(false, false);
                }
                else
                {
                    this.ReleaseCalculationProgressIfNotRequired();
                }
            }
        }
        
        /// <summary>
        /// Runs the shared-calculation step first and then reloads or unsubscribes the histogram
        /// itself, so on show the histogram reloads after any needed calculation has been started.
        /// Because IsRequirePriceLevelsCalculation ignores the histogram, showing it alone starts a
        /// calculation without price levels.
        /// </summary>
        public bool TimeHistogramVisible
        {
            get
            {
                return this.TimeHistogramRenderer.Visible;
            }
            set
            {
                if ((value == this.TimeHistogramRenderer.Visible))
                {
                    return;
                }
                
                this.TimeHistogramRenderer.Visible = value;
                if (value)
                {
                    this.CreateCalculationProgress(false, false);
                    this.TimeHistogramRenderer?.ReloadRequired(false);
                }
                else
                {
                    this.ReleaseCalculationProgressIfNotRequired();
                    this.TimeHistogramRenderer?.UnsubscribeFromEvents();
                }
            }
        }

        /// <summary>
        /// Cluster visibility keeps the shared calculation alive and requires price levels. Showing
        /// the cluster while only the histogram is open therefore reruns the calculation with
        /// CalculatePriceLevels on. Hiding releases the calculation if nothing else needs it and
        /// resets the renderer.
        /// </summary>
        public bool ClusterVisible
        {
            get
            {
                return ClusterChartRenderer.Visible;
            }
            set
            {
                if ((value == ClusterChartRenderer.Visible))
                {
                    return;
                }

                ClusterChartRenderer.Visible = value;
                if (value)
                {
                    this.CreateCalculationProgress(false, false);
                    
                    // Runs after the calculation step, so the cluster reacts with the calculation
                    // already started whenever one was needed.
                    ClusterChartRenderer?.OnVisibleOrAllowedChanged();
                }
                else
                {
                    this.ReleaseCalculationProgressIfNotRequired();

                    ClusterChartRenderer?.Reset();
                }

                // Raised after the renderer has been updated, once for each real change of value.
                ClusterVisibleChanged?.Invoke();
            }
        }

        /// <summary>
        /// Raised only from the ClusterVisible setter, including when the Settings setter restores
        /// the cluster switch, and never for a set that leaves the value unchanged.
        /// </summary>
        public event Action ClusterVisibleChanged;

        /// <summary>
        /// True only while the cluster is visible and its renderer accepts the given bar width for
        /// the full cluster drawing; a hidden cluster gives false for any width.
        /// </summary>
        public bool ClusterCanFullDraw(int barWidth)
        {
            return ClusterChartRenderer.Visible && ClusterChartRenderer.CanDrawFullForCurrentBarWidth(barWidth);
        }

        /// <summary>
        /// Same visibility gate as ClusterCanFullDraw, but asks the renderer whether the width
        /// allows the imbalance-only drawing.
        /// </summary>
        public bool ClusterCanOnlyImbalanceDraw(int barWidth)
        {
            return ClusterChartRenderer.Visible && ClusterChartRenderer.CanDrawOnlyImbalanceForCurrentBarWidth(barWidth);
        }

        /// <summary>
        /// Loading means the cluster is visible and either the chart itself is loading or a shared
        /// calculation exists whose state is not yet Finished. With no calculation and the chart
        /// idle it reports false.
        /// </summary>
        public bool ClusterIsLoading
        {
            get
            {
                return (ClusterVisible 
                            && ((CalculationProgress != null 
                                        && CalculationProgress.State !=  VolumeAnalysisCalculationState.Finished) 
                                    || chart.LoadingNow));
            }
        }
        
        
        /// <summary>
        /// Same rule as ClusterIsLoading, keyed on the time histogram's visibility.
        /// </summary>
        public bool TimeHistogramIsLoading
        {
            get
            {
                return (TimeHistogramVisible 
                            && ((CalculationProgress != null 
                                        && CalculationProgress.State !=  VolumeAnalysisCalculationState.Finished) 
                                    || chart.LoadingNow));
            }
        }
        
        /// <summary>
        /// Same rule again, keyed on the bar statistics' visibility.
        /// </summary>
        public bool TimeStatisticsIsLoading
        {
            get
            {
                return (TimeStatisticsVisible 
                            && ((CalculationProgress != null 
                                        && CalculationProgress.State !=  VolumeAnalysisCalculationState.Finished) 
                                    || chart.LoadingNow));
            }
        }
        
        /// <summary>
        /// Same rule, keyed on ExternalVolumeAnalysisRequest instead of a renderer's visibility.
        /// </summary>
        public bool ExternalVolumeAnalysisIsLoading
        {
            get
            {
                return (ExternalVolumeAnalysisRequest 
                            && ((CalculationProgress != null 
                                        && CalculationProgress.State !=  VolumeAnalysisCalculationState.Finished) 
                                    || chart.LoadingNow));
            }
        }
        
        /// <summary>
        /// True when at least one of the five step profiles is visible and either the chart is
        /// loading or any of the five renderers, visible or not, reports IsLoading; the shared
        /// calculation is not consulted.
        /// </summary>
        public bool StepProfileIsLoading
        {
            get
            {
                return ((StepProfileVisible || StepProfileVisible2 || StepProfileVisible3 || StepProfileVisible4 || StepProfileVisible5) 
                        && (chart.LoadingNow 
                            || StepProfileRenderer1.IsLoading 
                            || StepProfileRenderer2.IsLoading 
                            || StepProfileRenderer3.IsLoading 
                            || StepProfileRenderer4.IsLoading 
                            || StepProfileRenderer5.IsLoading));
            }
        }
        
        /// <summary>
        /// Same shape as StepProfileIsLoading, over the five VWAP renderers.
        /// </summary>
        public bool VwapIsLoading
        {
            get
            {
                return ((this.VwapVisible1 || this.VwapVisible2 || this.VwapVisible3 || this.VwapVisible4 || this.VwapVisible5) 
                        && (chart.LoadingNow 
                            || this.VwapRenderer1.IsLoading 
                            || this.VwapRenderer2.IsLoading 
                            || this.VwapRenderer3.IsLoading 
                            || this.VwapRenderer4.IsLoading 
                            || this.VwapRenderer5.IsLoading));
            }
        }
        
        /// <summary>
        /// True while the left profile is visible and either it or the chart is loading; the right
        /// profile property below is its mirror.
        /// </summary>
        public bool LeftProfileIsLoading
        {
            get
            {
                return (this.LeftProfileVisible 
                            && (this.LeftProfileRenderer.IsLoading 
                                || this.chart.LoadingNow));
            }
        }
        
        public bool RightProfileIsLoading
        {
            get
            {
                return (this.RightProfileVisible 
                            && (this.RightProfileRenderer.IsLoading 
                                || this.chart.LoadingNow));
            }
        }
        
        /// <summary>
        /// The three renderers whose visibility keeps the shared calculation alive; profiles and
        /// VWAPs are not counted here.
        /// </summary>
        private bool IsVisibleAnyVolumeAnalysisRenderer
        {
            get
            {
                return (TimeStatisticsVisible || ClusterVisible || TimeHistogramRenderer.Visible);
            }
        }
        
        /// <summary>
        /// True if any chart indicator implements IVolumeAnalysisIndicator; such an indicator keeps
        /// the shared calculation alive even with every renderer hidden.
        /// </summary>
        private bool IsVolumeAnalysisIndicatorExists
        {
            get
            {
                return chart.IndicatorRenderers.Any((x => (x.Indicator is IVolumeAnalysisIndicator)));
            }
        }
        
        /// <summary>
        /// Narrower than IsVolumeAnalysisIndicatorExists: only volume analysis indicators that also
        /// ask for price levels.
        /// </summary>
        private bool IsAnyIndicatorRequirePriceLevelsCalculation
        {
            get
            {
                return chart.IndicatorRenderers.Any((x => ((x.Indicator is IVolumeAnalysisIndicator indicator) && indicator.IsRequirePriceLevelsCalculation)));
            }
        }
        
        /// <summary>
        /// Decides CalculatePriceLevels for a new calculation and whether an existing one must be
        /// rerun; the time histogram and indicators that do not ask for price levels do not count.
        /// </summary>
        private bool IsRequirePriceLevelsCalculation
        {
            get
            {
                return (this.IsAnyIndicatorRequirePriceLevelsCalculation || ExternalVolumeAnalysisRequest || ClusterVisible || TimeStatisticsVisible);
            }
        }

        /// <summary>
        /// Set from outside to keep the shared calculation alive and to require price levels.
        /// Setting it starts or stops nothing by itself; it takes effect at the next
        /// CreateCalculationProgress or ReleaseCalculationProgressIfNotRequired.
        /// </summary>
        private bool externalVolumeAnalysisRequest;

        public bool ExternalVolumeAnalysisRequest
        {
            get
            {
                return externalVolumeAnalysisRequest;
            }
            set
            {
                this.externalVolumeAnalysisRequest = value;
            }
        }

        /// <summary>
        /// The Allow flags only decide which groups the Settings getter shows; they change neither
        /// visibility nor loading. allowCluster starts true and the others start false, but the
        /// constructor sets all seven to true.
        /// </summary>
        private bool allowCluster = true;

        public bool AllowCluster
        {
            get
            {
                return allowCluster;
            }
            set
            {
                this.allowCluster = value;
            }
        }

        private bool allowStepProfile;

        public bool AllowStepProfile
        {
            get
            {
                return allowStepProfile;
            }
            set
            {
                this.allowStepProfile = value;
            }
        }

        private bool allowRightProfile;

        public bool AllowRightProfile
        {
            get
            {
                return allowRightProfile;
            }
            set
            {
                this.allowRightProfile = value;
            }
        }

        private bool allowTimeStatistics;

        public bool AllowTimeStatistics
        {
            get
            {
                return allowTimeStatistics;
            }
            set
            {
                this.allowTimeStatistics = value;
            }
        }

        private bool allowTimeHistogram;

        public bool AllowTimeHistogram
        {
            get
            {
                return allowTimeHistogram;
            }
            set
            {
                this.allowTimeHistogram = value;
            }
        }

        private bool allowPowerTrades;

        public bool AllowPowerTrades
        {
            get
            {
                return allowPowerTrades;
            }
            set
            {
                this.allowPowerTrades = value;
            }
        }

        private bool allowVWAP;

        public bool AllowVWAP
        {
            get
            {
                return allowVWAP;
            }
            set
            {
                this.allowVWAP = value;
            }
        }

        /// <summary>
        /// Builds a fresh list on every read: the general group first, then one group per allowed
        /// renderer family. Each group is tied to a SettingItemVisualGroup whose order value (0,
        /// 10, 20 up to 80) fixes its place, and ApplyVisualGroup stamps that visual group onto the
        /// items it is given.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                var items = new List<SettingItem>
                {
                    new SettingItemGroup(Localization.VolumeAnalysisSettingNames.GeneralTitle, GeneralSettings.Settings)
                    {
                        VisualGroup = new SettingItemVisualGroup(loc._(Localization.VolumeAnalysisSettingNames.GeneralTitle, null, Localization.VolumeAnalysisSettingNames.LocalizationContext), 0)
                    }
                };
                
                // Besides the renderer's own items, the cluster group gets a boolean switcher for
                // cluster visibility added at the end; the setter looks that switcher up by name
                // inside this group.
                if (AllowCluster)
                {
                    var visualGroup = new SettingItemVisualGroup(loc._(Localization.VolumeAnalysisSettingNames.ClusterChartBaseText, null, Localization.VolumeAnalysisSettingNames.LocalizationContext), 10);
                    var setting = new SettingItemGroup(Localization.VolumeAnalysisSettingNames.ClusterChartBaseText, ApplyVisualGroup(this.ClusterChartRenderer.Settings, visualGroup))
                    {
                        VisualGroup = visualGroup
                    };
                    setting.AddItem(new SettingItemBooleanSwitcher(Localization.VolumeAnalysisSettingNames.ClusterChartVisible, ClusterVisible)
                    {
                        Text = loc._(Localization.VolumeAnalysisSettingNames.PublicSettingsTitle, null, Localization.VolumeAnalysisSettingNames.LocalizationContext),
                        VisualGroup = visualGroup
                    });
                    items.Add(setting);
                }
                
                // All five step profiles share one group and one visual group: their item lists
                // are concatenated in order 1 to 5 under a single name, and the setter hands that
                // whole list to each renderer.
                if (AllowStepProfile)
                {
                    var visualGroup = new SettingItemVisualGroup(loc._(Localization.VolumeAnalysisSettingNames.StepProfileName, null, Localization.VolumeAnalysisSettingNames.LocalizationContext), 20);

                    var list = new List<SettingItem>();
                    list.AddRange(ApplyVisualGroup(StepProfileRenderer1.Settings, visualGroup));
                    list.AddRange(ApplyVisualGroup(StepProfileRenderer2.Settings, visualGroup));
                    list.AddRange(ApplyVisualGroup(StepProfileRenderer3.Settings, visualGroup));
                    list.AddRange(ApplyVisualGroup(StepProfileRenderer4.Settings, visualGroup));
                    list.AddRange(ApplyVisualGroup(StepProfileRenderer5.Settings, visualGroup));

                    items.Add(new SettingItemGroup(Localization.VolumeAnalysisSettingNames.StepProfileName, list)
                    {
                        VisualGroup = visualGroup
                    });
                }
                
                {
                    // The left profile group has no Allow flag and is always present; the bare
                    // braces around it only scope visualGroup.
                    var visualGroup = new SettingItemVisualGroup(loc._(Localization.VolumeAnalysisSettingNames.LeftProfileText, null, Localization.VolumeAnalysisSettingNames.LocalizationContext), 30);
                    items.Add(new SettingItemGroup(Localization.VolumeAnalysisSettingNames.LeftProfileText, ApplyVisualGroup(LeftProfileRenderer.Settings, visualGroup))
                    {
                        VisualGroup = visualGroup
                    });
                }

                if (AllowRightProfile)
                {
                    var visualGroup = new SettingItemVisualGroup(loc._(Localization.VolumeAnalysisSettingNames.RightProfileText, null, Localization.VolumeAnalysisSettingNames.LocalizationContext), 40);
                    items.Add(new SettingItemGroup(Localization.VolumeAnalysisSettingNames.RightProfileText, ApplyVisualGroup(RightProfileRenderer.Settings, visualGroup))
                    {
                        VisualGroup = visualGroup
                    });
                }

                if (AllowTimeStatistics)
                {
                    var visualGroup = new SettingItemVisualGroup(loc._(Localization.VolumeAnalysisSettingNames.DeltaProfileText, null, Localization.VolumeAnalysisSettingNames.LocalizationContext), 50);
                    items.Add(new SettingItemGroup(Localization.VolumeAnalysisSettingNames.DeltaProfileText, ApplyVisualGroup(this.TimeStatisticRenderer.Settings, visualGroup))
                    {
                        VisualGroup = visualGroup
                    });
                }
                
                if (AllowTimeHistogram)
                {
                    var visualGroup = new SettingItemVisualGroup(loc._(Localization.VolumeAnalysisSettingNames.TimeAndVolume, null, Localization.VolumeAnalysisSettingNames.LocalizationContext), 60);
                    items.Add(new SettingItemGroup(Localization.VolumeAnalysisSettingNames.TimeAndVolume, ApplyVisualGroup(TimeHistogramRenderer.Settings, visualGroup))
                    {
                        VisualGroup = visualGroup
                    });
                }

                // VWAP settings are combined the same way as the step profiles, five lists under
                // one group.
                if (AllowVWAP)
                {
                    var visualGroup = new SettingItemVisualGroup(loc._(Localization.VolumeAnalysisSettingNames.VWAPName, null, Localization.VolumeAnalysisSettingNames.LocalizationContext), 70);

                    var list = new List<SettingItem>();
                    list.AddRange(ApplyVisualGroup(VwapRenderer1.Settings, visualGroup));
                    list.AddRange(ApplyVisualGroup(VwapRenderer2.Settings, visualGroup));
                    list.AddRange(ApplyVisualGroup(VwapRenderer3.Settings, visualGroup));
                    list.AddRange(ApplyVisualGroup(VwapRenderer4.Settings, visualGroup));
                    list.AddRange(ApplyVisualGroup(VwapRenderer5.Settings, visualGroup));
                    
                    items.Add(new SettingItemGroup(Localization.VolumeAnalysisSettingNames.VWAPName, list)
                    {
                        VisualGroup = visualGroup
                    });
                }
                
                // Power trades settings come from the chart's PowerTradesSettingsManager, which is
                // given the visual group to apply itself.
                if (AllowPowerTrades)
                {
                    var visualGroup = new SettingItemVisualGroup(loc._(ChartPowerTradesRenderer.RENDERER_NAME, null, Localization.VolumeAnalysisSettingNames.LocalizationContext), 80);
                    items.Add(new SettingItemGroup(ChartPowerTradesRenderer.RENDERER_NAME, this.chart.PowerTradesSettingsManager.GetSettingsAndApplyVisualGroup(visualGroup))
                    {
                        VisualGroup = visualGroup
                    });
                }

                return items;
            }

            // Looks up each group by name and applies only those present, so a partial list leaves
            // the other renderers untouched. Group values are cast to List<SettingItem>, so each
            // group's Value must be a List and not just any IList.
            set
            {
                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.GeneralTitle) is SettingItemGroup generalGroup)
                {
                    GeneralSettings.Settings = (List<SettingItem>)generalGroup.Value;
                }

                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.ClusterChartBaseText) is SettingItemGroup clusterGroup)
                {
                    // The visibility switcher is applied first, through ClusterVisible, so its
                    // load-or-reset steps and ClusterVisibleChanged run; the whole group, switcher
                    // included, is then passed to the renderer as its settings.
                    if (((IList<SettingItem>)clusterGroup.Value).GetItemByName(Localization.VolumeAnalysisSettingNames.ClusterChartVisible) is SettingItemBooleanSwitcher switcher)
                    {
                        this.ClusterVisible = (bool)switcher.Value;
                    }

                    ClusterChartRenderer.Settings = (List<SettingItem>)clusterGroup.Value;
                }
                
                // The combined list the getter writes goes to all five renderers. The numbered
                // groups below are read afterwards, so a group named StepProfileName with a digit
                // appended (for example with 3 appended) overrides renderer 3 on top of the
                // combined list.
                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.StepProfileName)?.Value is IList<SettingItem> spList)
                {
                    StepProfileRenderer1.Settings = spList;
                    StepProfileRenderer2.Settings = spList;
                    StepProfileRenderer3.Settings = spList;
                    StepProfileRenderer4.Settings = spList;
                    StepProfileRenderer5.Settings = spList;
                }
                
                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.StepProfileName + 1) is SettingItemGroup spg1)
                {
                    StepProfileRenderer1.Settings = (List<SettingItem>)spg1.Value;
                }
                
                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.StepProfileName + 2) is SettingItemGroup spg2)
                {
                    StepProfileRenderer2.Settings = (List<SettingItem>)spg2.Value;
                }
                
                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.StepProfileName + 3) is SettingItemGroup spg3)
                {
                    StepProfileRenderer3.Settings = (List<SettingItem>)spg3.Value;
                }
                
                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.StepProfileName + 4) is SettingItemGroup spg4)
                {
                    StepProfileRenderer4.Settings = (List<SettingItem>)spg4.Value;
                }
                
                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.StepProfileName + 5) is SettingItemGroup spg5)
                {
                    StepProfileRenderer5.Settings = (List<SettingItem>)spg5.Value;
                }

                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.LeftProfileText) is SettingItemGroup lpGroup)
                {
                    LeftProfileRenderer.Settings = (List<SettingItem>)lpGroup.Value;
                }

                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.RightProfileText) is SettingItemGroup rpGroup)
                {
                    RightProfileRenderer.Settings = (List<SettingItem>)rpGroup.Value;
                }
                
                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.DeltaProfileText) is SettingItemGroup bsGroup)
                {
                    TimeStatisticRenderer.Settings = (List<SettingItem>)bsGroup.Value;
                }
                
                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.TimeAndVolume) is SettingItemGroup thGroup)
                {
                    TimeHistogramRenderer.Settings = (List<SettingItem>)thGroup.Value;
                }

                // VWAP has only the combined form: the same list goes to all five renderers, with
                // no numbered override.
                if (value.GetItemByName(Localization.VolumeAnalysisSettingNames.VWAPName)?.Value is IList<SettingItem> vwapList)
                {
                    VwapRenderer1.Settings = vwapList;
                    VwapRenderer2.Settings = vwapList;
                    VwapRenderer3.Settings = vwapList;
                    VwapRenderer4.Settings = vwapList;
                    VwapRenderer5.Settings = vwapList;
                }
                
                // Power trades settings go back to the chart's manager, not to a renderer in this
                // set.
                if (value.GetItemByName(ChartPowerTradesRenderer.RENDERER_NAME) is SettingItemGroup ptGroup)
                {
                    chart.PowerTradesSettingsManager.Settings = (List<SettingItem>)ptGroup.Value;
                }
                
            }
        }

        /// <summary>
        /// Stamps a visual group onto a settings list and returns the same list, so the getter can
        /// use the call inline. A null visual group leaves the list as it is. A nested group whose
        /// VisibilityMode is not OnlyShow gets its own child visual group, named after the group,
        /// with order 0 and parented to the given one, so its items appear as a subsection. Every
        /// other item, OnlyShow groups included, gets the given visual group directly.
        /// </summary>
        public IList<SettingItem> ApplyVisualGroup(IList<SettingItem> settings, SettingItemVisualGroup visualGroup)
        {
            if (visualGroup == null)
                return settings;
            
            foreach (var setting in settings)
            {
                if (setting is SettingItemGroup group && group.VisibilityMode != VisibilityMode.OnlyShow)
                {
                    SetVisualGroup(setting, new SettingItemVisualGroup(setting.Name, 0, visualGroup));
                }
                else
                {
                    SetVisualGroup(setting, visualGroup);
                }
            }

            return settings;
        }
        
        /// <summary>
        /// Recurses through nested groups and sets VisualGroup only on leaf items, leaving group
        /// items themselves unchanged. A null setting or visual group is ignored, and a group's
        /// Value is cast to IList&lt;SettingItem&gt;.
        /// </summary>
        private void SetVisualGroup(SettingItem setting, SettingItemVisualGroup visualGroup)
        {
            if(setting is null || visualGroup is null)
                return;
            
            if (setting is SettingItemGroup settingItemGroup)
            {
                foreach (var settingItem in (IList<SettingItem>)settingItemGroup.Value)
                {
                    SetVisualGroup(settingItem, visualGroup);
                }
            }
            else
            {
                setting.VisualGroup = visualGroup;
            }
        }

        /// <summary>
        /// Builds every renderer but adds none to the chart window; LoadLinux or AddVwapRenderers
        /// does that. Each subscription made here is removed in Dispose.
        /// </summary>
        public VolumeAnalysisRenderersSet(Chart chart)
        {
            // With every Allow flag on, each renderer family appears in Settings until a caller
            // turns one off.
            AllowCluster = true;
            AllowStepProfile = true;
            AllowRightProfile = true;
            AllowTimeStatistics = true;
            AllowTimeHistogram = true;
            AllowPowerTrades = true;
            AllowVWAP = true;
            
            this.chart = chart;
            
            this.generalSettings = new VolumeAnalysisRenderersGeneralSettings();
            // All three constructor subscriptions lead to RecalculateVolumeAnalysis, through
            // OnReloadRequired, OnLoadHistoryNewFinished and OnModelChanged.
            generalSettings.ReloadRequired += this.OnReloadRequired;
            
            this.chart.LoadHistoryNewFinished += OnLoadHistoryNewFinished;
            this.chart.Model.ModelItemChanged += this.OnModelChanged;
            
            this.timeStatisticRenderer = new ChartBarStatisticRenderer(this.chart);
            this.leftProfileRenderer = new ChartLeftProfileRenderer(chart);
            this.rightProfileRenderer = new ChartRightProfileRenderer(chart);

            // Preset step profiles: 1 to 3 are hourly and show ask plus bid, ask and bid trades
            // respectively; 4 is daily and 5 weekly, both ask plus bid. Each gets a visibility
            // command carrying its index from 1 to 5.
            stepProfileRenderer1 = new ChartStepProfileRenderer(chart, new SetStepProfileVisibilityChartCommand(chart, 1)) 
                        { StepValue = StepProfilePeriod.Hour, StepCoefficient = 1, DataType = VolumeAnalysisField.AskPlusBidTrade };
            stepProfileRenderer2 = new ChartStepProfileRenderer(chart, new SetStepProfileVisibilityChartCommand(chart, 2)) 
                        { StepValue = StepProfilePeriod.Hour, StepCoefficient = 1, DataType = VolumeAnalysisField.AskTrade };
            stepProfileRenderer3 = new ChartStepProfileRenderer(chart, new SetStepProfileVisibilityChartCommand(chart, 3)) 
                        { StepValue = StepProfilePeriod.Hour, StepCoefficient = 1, DataType = VolumeAnalysisField.BidTrade };
            stepProfileRenderer4 = new ChartStepProfileRenderer(chart, new SetStepProfileVisibilityChartCommand(chart, 4)) 
                        { StepValue = StepProfilePeriod.Day, StepCoefficient = 1, DataType = VolumeAnalysisField.AskPlusBidTrade };
            stepProfileRenderer5 = new ChartStepProfileRenderer(chart, new SetStepProfileVisibilityChartCommand(chart, 5)) 
                        { StepValue = StepProfilePeriod.Week, StepCoefficient = 1, DataType = VolumeAnalysisField.AskPlusBidTrade };

            this.timeHistogramRenderer = new ChartTimeHistogramRenderer(this.chart);

            this.clusterChartRenderer = new ClusterChartRenderer(chart);
            
            // Preset VWAP periods: 1 hour, 4 hours, 1 day, 3 days and 1 week, each with a
            // visibility command carrying its index.
            this.vwapRenderer1 = new ChartVwapRenderer(BasePeriod.Hour, 1, chart, new SetVwapVisibilityChartCommand(chart, 1));
            this.vwapRenderer2 = new ChartVwapRenderer(BasePeriod.Hour, 4, chart, new SetVwapVisibilityChartCommand(chart, 2));
            this.vwapRenderer3 = new ChartVwapRenderer(BasePeriod.Day, 1, chart, new SetVwapVisibilityChartCommand(chart, 3));
            this.vwapRenderer4 = new ChartVwapRenderer(BasePeriod.Day, 3, chart, new SetVwapVisibilityChartCommand(chart, 4));
            this.vwapRenderer5 = new ChartVwapRenderer(BasePeriod.Week, 1, chart, new SetVwapVisibilityChartCommand(chart, 5));
        }

        /// <summary>
        /// Adds the renderers to the main window in this order: bar statistics, left and right
        /// profile, the five step profiles, the time histogram and the five VWAPs. Bar statistics
        /// is also registered as a padding renderer, and the cluster renderer is not added here.
        /// </summary>
        internal void LoadLinux()
        {
            this.chart.MainWindow.Renderers.Add(TimeStatisticRenderer);

            this.chart.MainWindow.Renderers.Add(LeftProfileRenderer);
            this.chart.MainWindow.Renderers.Add(RightProfileRenderer);

            this.chart.MainWindow.Renderers.Add(StepProfileRenderer1);
            this.chart.MainWindow.Renderers.Add(StepProfileRenderer2);
            this.chart.MainWindow.Renderers.Add(StepProfileRenderer3);
            this.chart.MainWindow.Renderers.Add(StepProfileRenderer4);
            this.chart.MainWindow.Renderers.Add(StepProfileRenderer5);

            this.chart.MainWindow.Renderers.Add(TimeHistogramRenderer);

            this.chart.MainWindow.PaddingRenderers.Add(TimeStatisticRenderer);

            this.chart.MainWindow.Renderers.Add(VwapRenderer1);
            this.chart.MainWindow.Renderers.Add(VwapRenderer2);
            this.chart.MainWindow.Renderers.Add(VwapRenderer3);
            this.chart.MainWindow.Renderers.Add(VwapRenderer4);
            this.chart.MainWindow.Renderers.Add(VwapRenderer5);
        }

        /// <summary>
        /// Adds only the five VWAP renderers to the main window, in order 1 to 5.
        /// </summary>
        internal void AddVwapRenderers()
        {
            this.chart.MainWindow.Renderers.Add(VwapRenderer1);
            this.chart.MainWindow.Renderers.Add(VwapRenderer2);
            this.chart.MainWindow.Renderers.Add(VwapRenderer3);
            this.chart.MainWindow.Renderers.Add(VwapRenderer4);
            this.chart.MainWindow.Renderers.Add(VwapRenderer5);
        }
        
        /// <summary>
        /// Passes a tick only to the cluster and the time histogram, and only while each is
        /// visible; profiles and VWAPs get no tick here.
        /// </summary>
        public void OnTickAsync()
        {
            if (ClusterVisible)
            {
                ClusterChartRenderer?.OnTick();
            }

            if (TimeHistogramVisible)
            {
                TimeHistogramRenderer?.OnTick();
            }
        }

        /// <summary>
        /// Notifies the cluster, the five step profiles and the five VWAPs; bar statistics, the
        /// time histogram and the left and right profiles are not called here.
        /// </summary>
        public void OnThemeChanged()
        {
            ClusterChartRenderer?.OnThemeChanged();
            StepProfileRenderer1?.ThemeChanged(true);
            StepProfileRenderer2?.ThemeChanged(true);
            StepProfileRenderer3?.ThemeChanged(true);
            StepProfileRenderer4?.ThemeChanged(true);
            StepProfileRenderer5?.ThemeChanged(true);
            VwapRenderer1?.ThemeChanged(true);
            VwapRenderer2?.ThemeChanged(true);
            VwapRenderer3?.ThemeChanged(true);
            VwapRenderer4?.ThemeChanged(true);
            VwapRenderer5?.ThemeChanged(true);
        }

        /// <summary>
        /// First removes the three subscriptions made in the constructor, so no handler starts a
        /// new calculation or reload during teardown. It then disposes the cluster, releases the
        /// shared calculation, disposes the step profiles, cancels the profile loads and
        /// unsubscribes the VWAPs.
        /// </summary>
        public void Dispose()
        {
            this.chart.LoadHistoryNewFinished -= OnLoadHistoryNewFinished;
            this.chart.Model.ModelItemChanged -= OnModelChanged;
            
            generalSettings.ReloadRequired -= OnReloadRequired;
            
            ClusterChartRenderer?.Dispose();

            this.ReleaseCalculationProgress();
            this.StepProfileRenderer1.Dispose();
            this.StepProfileRenderer2.Dispose();
            this.StepProfileRenderer3.Dispose();
            this.StepProfileRenderer4.Dispose();
            this.StepProfileRenderer5.Dispose();
            this.LeftProfileRenderer.CancelLoading();
            this.RightProfileRenderer.CancelLoading();
            
            this.VwapRenderer1.UnsubscribeFromEvents();
            this.VwapRenderer2.UnsubscribeFromEvents();
            this.VwapRenderer3.UnsubscribeFromEvents();
            this.VwapRenderer4.UnsubscribeFromEvents();
            this.VwapRenderer5.UnsubscribeFromEvents();
        }

        /// <summary>
        /// Reacts to three model items. A symbol change only hands the new instrument to the
        /// cluster. A custom tick size or session recalculates without forcing and forces a data
        /// reload only when cumulative delta resets per symbol; the session case also requires a
        /// main series cash item.
        /// </summary>
        private void OnModelChanged(MvcModelItemBase<ModelDataType> arg)
        {
            switch (arg.ItemType)
            {
                case ModelDataType.Symbol:
                {
                    if (ClusterChartRenderer != null)
                    {
                        ClusterChartRenderer.CurrentSymbol = this.chart.Instrument;
                    }
                    break;
                }
                case ModelDataType.CustomTickSize:
                    // Example: with CumulativeDeltaReset set to Symbol this calls
                    // RecalculateVolumeAnalysis(false, true), so a fresh calculation is started
                    // with ForceReload set; other reset modes pass false and rebuild only what is
                    // missing.
                    this.RecalculateVolumeAnalysis(false, GeneralSettings.CumulativeDeltaReset == CumulativeDeltaReset.Symbol);
                    break;
                case ModelDataType.CustomSession:
                    if ((this.chart.MainCashItemSeries?.CashItem != null))
                    {
                        this.RecalculateVolumeAnalysis(false, GeneralSettings.CumulativeDeltaReset == CumulativeDeltaReset.Symbol);
                    }
                    break;
            }
        }

        /// <summary>
        /// Runs when general settings change. It needs both a model symbol and a main series cash
        /// item, then recalculates with forceReloadData true, since the calculation parameters are
        /// read from these settings, and reloads power trades.
        /// </summary>
        private void OnReloadRequired()
        {
            if ((this.chart?.Model?.Symbol == null))
            {
                return;
            }
            
            if ((this.chart.MainCashItemSeries?.CashItem == null))
            {
                return;
            }
            
            this.RecalculateVolumeAnalysis(false, true);
            this.chart.PowerTradesRenderer.ReloadRequired(false);
        }

        /// <summary>
        /// After new history loads, the load result becomes forceRecalculate: a successful load
        /// restarts the calculation and forces every visible renderer to reload, while a failed one
        /// only starts a calculation if none suitable exists.
        /// </summary>
        private void OnLoadHistoryNewFinished(CashItem cashItem, bool result)
        {
            this.RecalculateVolumeAnalysis(result, false);
        }

        /// <summary>
        /// Raised each time CreateCalculationProgress starts a calculation and has subscribed to
        /// its events.
        /// </summary>
        public event Action StartLoadingVolumeInfo;
        
        /// <summary>
        /// History the current calculation belongs to; compared by reference with the main series'
        /// data to notice a switch of history.
        /// </summary>
        private HistoricalData historicalData;

        /// <summary>
        /// The last calculation this class released; lets ReleaseCalculationProgress recognise it
        /// while the history still returns it.
        /// </summary>
        private IVolumeAnalysisCalculationProgress releasedCalculationProgress;

        /// <summary>
        /// Not cached: it is read through historicalData each time, so it follows whatever
        /// calculation that history holds and is null when no history is set.
        /// </summary>
        private IVolumeAnalysisCalculationProgress CalculationProgress
        {
            get
            {
                return this.historicalData?.VolumeAnalysisCalculationProgress;
            }
        }

        /// <summary>
        /// Starts the shared calculation when some consumer needs it and none suitable exists.
        /// Nothing happens when no cluster, statistics or histogram is visible, no volume analysis
        /// indicator exists and no external request is set.
        /// </summary>
        internal void CreateCalculationProgress(bool forceRecalculate, bool forceReloadData = false)
        {
            if (!IsVisibleAnyVolumeAnalysisRenderer && !IsVolumeAnalysisIndicatorExists && ExternalVolumeAnalysisRequest == false)
            {
                return;
            }
            
            var currentHistoricalData = chart.MainCashItemSeries?.CashItem?.historicalData;
            // The release must come before historicalData is reassigned: CalculationProgress reads
            // through that field, so releasing afterwards would hit the new history's calculation
            // instead of the old one.
            if (!ReferenceEquals(currentHistoricalData, historicalData))
            {
                this.ReleaseCalculationProgress();
            }
            historicalData = currentHistoricalData;
            // The general settings get the current model symbol on every call that passes the
            // first check, even when no calculation is started.
            this.chart.VolumeAnalysisRenderersSet.GeneralSettings.CurrentSymbol = this.chart.Model.Symbol;
            
            // A missing history or a fake symbol keeps the new historicalData reference but starts
            // nothing.
            if (historicalData == null || historicalData.Symbol.State == BusinessObjectState.Fake)
            {
                return;
            }

            // A rerun is needed when price levels are now required but the existing calculation
            // was started without them. Example: with only the time histogram open, the
            // calculation runs with CalculatePriceLevels false. Showing the cluster makes
            // IsRequirePriceLevelsCalculation true, so needRerunCalculation is true and a new
            // calculation starts even though forceRecalculate is false.
            bool isRequirePriceLevelsCalculation = IsRequirePriceLevelsCalculation;
            bool needRerunCalculation = isRequirePriceLevelsCalculation
                                        && CalculationProgress != null 
                                        && !CalculationProgress.CalculationParameters.CalculatePriceLevels;

            if (CalculationProgress == null 
                || forceRecalculate 
                || forceReloadData
                || needRerunCalculation)
            {
                // The old calculation is released before the history is asked for a new one. The
                // parameters combine GeneralSettings, chart model values and the price-level
                // decision, and ForceReload is on when either force flag is.
                this.ReleaseCalculationProgress();
                var parameters = new VolumeAnalysisCalculationParameters()
                {
                    FilteredVolume = this.GeneralSettings.FilteredValue,
                    CustomStep = this.GeneralSettings.CustomStep,
                    DeltaCalculationType = VolumeProfileUtils.ConvertToDeltaCalculationType(this.chart.VolumeAnalysisRenderersSet.GeneralSettings.DeltaCalculationType, this.chart.Model.Symbol),
                    CumulativeDeltaReset = this.chart.VolumeAnalysisRenderersSet.GeneralSettings.CumulativeDeltaReset,
                    ForceReload = forceRecalculate || forceReloadData,
                    CustomTickSize = chart.Model.CustomTickSize,
                    SessionsContainer = this.chart.Model.SessionsContainer,
                    TimeZone = this.chart.Model.CurrentTimeZone,
                    CalculatePriceLevels = isRequirePriceLevelsCalculation,
                    ForceUsingTickData = this.chart.VolumeAnalysisRenderersSet.GeneralSettings.ForceUsingTicksData
                };
                // The new calculation is read back through CalculationProgress afterwards, not
                // taken from a return value.
                historicalData.CalculateVolumeProfile(parameters);

                // The history may produce no calculation; then no events are wired and
                // StartLoadingVolumeInfo is not raised.
                if (CalculationProgress == null)
                {
                    return;
                }
                
                // These handlers are attached only here and detached only in
                // ReleaseCalculationProgress, so each started calculation is wired once.
                CalculationProgress.StateChanged += this.CalculationProgress_StateChanged;
                CalculationProgress.ProgressChanged += this.CalculationProgress_ProgressChanged;
                
                this.StartLoadingVolumeInfo?.Invoke();
            }
        }

        /// <summary>
        /// Shared entry point for history loads, model changes and settings reloads. The
        /// calculation is created or rerun first so the renderers reloaded below find it in place.
        /// Every visible renderer is then reloaded with forceRecalculate, while forceReloadData
        /// only reaches the calculation parameters.
        /// </summary>
        private void RecalculateVolumeAnalysis(bool forceRecalculate, bool forceReloadData)
        {
            this.CreateCalculationProgress(forceRecalculate, forceReloadData);

            if (ClusterVisible)
            {
                ClusterChartRenderer?.OnVisibleOrAllowedChanged();
            }

            // The histogram and VWAPs get ReloadRequired while the profiles get Reload, matching
            // the calls their visibility setters make.
            if (TimeHistogramVisible)
            {
                TimeHistogramRenderer?.ReloadRequired(forceRecalculate);
            }

            if (StepProfileRenderer1.Visible)
            {
                StepProfileRenderer1?.Reload(forceRecalculate);
            }

            if (StepProfileRenderer2.Visible)
            {
                StepProfileRenderer2?.Reload(forceRecalculate);
            }

            if (StepProfileRenderer3.Visible)
            {
                StepProfileRenderer3?.Reload(forceRecalculate);
            }

            if (StepProfileRenderer4.Visible)
            {
                StepProfileRenderer4?.Reload(forceRecalculate);
            }

            if (StepProfileRenderer5.Visible)
            {
                StepProfileRenderer5?.Reload(forceRecalculate);
            }

            if (LeftProfileRenderer.Visible)
            {
                LeftProfileRenderer?.Reload(forceRecalculate);
            }

            if (RightProfileRenderer.Visible)
            {
                RightProfileRenderer?.Reload(forceRecalculate);
            }

            if (VwapRenderer1.Visible)
            {
                VwapRenderer1?.ReloadRequired(forceRecalculate);
            }

            if (VwapRenderer2.Visible)
            {
                VwapRenderer2?.ReloadRequired(forceRecalculate);
            }

            if (VwapRenderer3.Visible)
            {
                VwapRenderer3?.ReloadRequired(forceRecalculate);
            }

            if (VwapRenderer4.Visible)
            {
                VwapRenderer4?.ReloadRequired(forceRecalculate);
            }

            if (VwapRenderer5.Visible)
            {
                VwapRenderer5?.ReloadRequired(forceRecalculate);
            }

            // VWAP, step profile and POC line drawing tools are reloaded too, but only those whose
            // symbol name equals the chart's current symbol name; with no model symbol every tool
            // is skipped.
            if (chart?.Model?.Symbol != null)
            {
                string symbolName = chart.Model.Symbol.Name;

                var tools = chart.ToolsRenderer.AllTools
                    .OfType<DrawingTools.VwapToolView>()
                    .Where(t => t.dataCacheTool.Symbol.Name == symbolName);

                foreach (var vwap in tools)
                {
                    vwap.RequestReload(forceRecalculate);
                }

                var stepTools = chart.ToolsRenderer.AllTools
                    .OfType<StepProfileTool>()
                    .Where(t => t.dataCacheTool.Symbol.Name == symbolName);

                foreach (var step in stepTools)
                {
                    step.Reload(forceRecalculate);
                }

                var pocTools = chart.ToolsRenderer.AllTools
                    .OfType<POCLineToolView>()
                    .Where(t => t.dataCacheTool.Symbol.Name == symbolName);

                foreach (var poc in pocTools)
                {
                    // POC lines also receive the chart's current sessions and time zone, the same
                    // values the calculation parameters use.
                    poc.ReloadData(true, forceRecalculate, chart.Model.SessionsContainer, chart.Model.CurrentTimeZone);
                }
            }
        }
        
        /// <summary>
        /// Releases the shared calculation only when no consumer is left: no cluster, statistics or
        /// histogram visible, no volume analysis indicator and no external request. This is the
        /// same test that makes CreateCalculationProgress return early.
        /// </summary>
        internal void ReleaseCalculationProgressIfNotRequired()
        {
            if (!IsVisibleAnyVolumeAnalysisRenderer 
                    && (!IsVolumeAnalysisIndicatorExists 
                            && (!ExternalVolumeAnalysisRequest)))
            {
                this.ReleaseCalculationProgress();
            }
        }

        /// <summary>
        /// Unsubscribes before aborting, so state or progress events raised by the abort no longer
        /// reach this class's handlers, then disposes. historicalData itself is left in place.
        /// </summary>
        private void ReleaseCalculationProgress()
        {
            // The history keeps a released calculation, so it is not aborted or disposed a second time.
            if (CalculationProgress == null || CalculationProgress == releasedCalculationProgress)
            {
                return;
            }

            // Recorded before the calls below, so the calculation counts as released even if the
            // abort or the dispose throws.
            releasedCalculationProgress = CalculationProgress;
            CalculationProgress.StateChanged -= this.CalculationProgress_StateChanged;
            CalculationProgress.ProgressChanged -= this.CalculationProgress_ProgressChanged;
            CalculationProgress.AbortLoading();
            ((IDisposable)CalculationProgress).Dispose();
        }

        /// <summary>
        /// Acts only on the Finished state. A visible cluster is told the calculation completed,
        /// then every volume analysis indicator that has a wrapper in the main series' history is
        /// told the volume data is loaded.
        /// </summary>
        private void CalculationProgress_StateChanged(object sender, VolumeAnalysisTaskEventArgs e)
        {
            if (e.CalculationState != VolumeAnalysisCalculationState.Finished)
            {
                return;
            }
            
            if (this.ClusterVisible)
            {
                this.ClusterChartRenderer?.OnCalculationCompleted();
            }
            
            foreach (var renderer in chart.IndicatorRenderers)
            {
                // The wrapper is looked up in the main series' current history rather than in the
                // stored historicalData field.
                if (renderer.Indicator is IVolumeAnalysisIndicator && chart.MainCashItemSeries.CashItem.historicalData.TryGetIndicatorWrapper(renderer.Indicator, out var wrapper))
                {
                    // Each indicator call is isolated: an exception is logged and the loop goes on
                    // with the next indicator.
                    try
                    {
                        wrapper.CallVolumeAnalysisLoaded();
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex, Localization.VolumeAnalysisSettingNames.VolumeAnalysisLoggerName);
                    }
                }
            }
        }

        /// <summary>
        /// On each progress step a visible cluster is updated and the main series is flagged with
        /// NeedRecalculateVolumeAnalysis; the null checks skip the flag when the chart or its main
        /// series is absent.
        /// </summary>
        private void CalculationProgress_ProgressChanged(object sender, VolumeAnalysisTaskEventArgs e)
        {
            if (this.ClusterVisible)
            {
                this.ClusterChartRenderer?.OnProgressChanged();
            }
            if((this.chart != null) && (this.chart.MainCashItemSeries != null))
            {
                this.chart.MainCashItemSeries.NeedRecalculateVolumeAnalysis = true;
            }
        }
    }
}
