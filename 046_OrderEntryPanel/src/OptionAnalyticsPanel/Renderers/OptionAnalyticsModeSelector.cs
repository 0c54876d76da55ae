/*
 * Tracks whether three option-analytics panels (options desk, analyzer, volatility smile) are
 * visible, and turns each change into grid positions for the visible panels. Each visibility
 * setter ignores a repeated value. Otherwise it stores the new value and calls OnLayoutUpdate,
 * which rewrites the shared position objects and then raises OnModeChanged so listeners can
 * re-read them. The Settings property exposes the three flags as boolean setting items and applies
 * them back through the same setters, so loading settings can trigger up to three layout passes in
 * a row.
 */
namespace OptionAnalyticsPanel.Renderers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>
    /// All positions use row 1. A lone panel spans columns 0 to 4. With several panels visible they
    /// start at columns 0, 2 and 4, leaving columns 1 and 3 uncovered between them.
    /// </summary>
    internal class OptionAnalyticsModeSelector : ICustomizable
    {
        private bool isOptionsDeskVisible;
        private bool isAnalyzerVisible;
        private bool isVolatitilySmileVisible;

        /// <summary>
        /// The three position objects are created once and only mutated afterwards, so a caller
        /// holding a reference sees later layout changes. Until a flag actually changes, they keep
        /// their initial values.
        /// </summary>
        public OptionAnalyticsModeSelector()
        {
            OptionsDeskPosition = new OptionAnalyticsRendererPosition();
            AnalyzerPosition = new OptionAnalyticsRendererPosition();
            VolatitilySmilePosition = new OptionAnalyticsRendererPosition();
        }

        /// <summary>
        /// Assigning the current value returns early, so neither the layout pass nor OnModeChanged
        /// runs. On a fresh instance, setting false therefore leaves every position unset. The
        /// analyzer and smile setters work the same way.
        /// </summary>
        public bool IsOptionsDeskVisible
        {
            get
            {
                return this.isOptionsDeskVisible;
            }

            set
            {
                if (this.isOptionsDeskVisible.Equals(value))
                {
                    return;
                }

                this.isOptionsDeskVisible = value;
                this.OnLayoutUpdate();
            }
        }

        public OptionAnalyticsRendererPosition OptionsDeskPosition { get; private set; }

        public bool IsAnalyzerVisible
        {
            get
            {
                return this.isAnalyzerVisible;
            }

            set
            {
                if (this.isAnalyzerVisible.Equals(value))
                {
                    return;
                }

                this.isAnalyzerVisible = value;
                this.OnLayoutUpdate();
            }
        }

        public OptionAnalyticsRendererPosition AnalyzerPosition { get; private set; }

        public bool IsVolatitilySmileVisible
        {
            get
            {
                return this.isVolatitilySmileVisible;
            }

            set
            {
                if (this.isVolatitilySmileVisible.Equals(value))
                {
                    return;
                }

                this.isVolatitilySmileVisible = value;
                this.OnLayoutUpdate();
            }
        }

        public OptionAnalyticsRendererPosition VolatitilySmilePosition { get; private set; }

        /// <summary>
        /// Counts the true flags; for example, desk and smile visible with the analyzer hidden
        /// gives 2.
        /// </summary>
        public int ActivePanelsCount
        {
            get
            {
                return new bool[] { this.IsVolatitilySmileVisible, this.IsAnalyzerVisible, this.IsOptionsDeskVisible }.Where(p => p).Count();
            }
        }

        public bool IsAllPanelsActive
        {
            get
            {
                return this.IsVolatitilySmileVisible && this.IsOptionsDeskVisible && this.IsAnalyzerVisible;
            }
        }

        /// <summary>
        /// Raised at the end of each layout pass, after every visible position has been written. It
        /// is not raised when a setter receives its current value, or when an exception stops the
        /// pass first.
        /// </summary>
        public event Action OnModeChanged;

        /// <summary>
        /// Only the positions of visible panels are rewritten. A hidden panel keeps the position
        /// from the last time it was visible, so its flag should be checked before its position is
        /// used.
        /// </summary>
        private void OnLayoutUpdate()
        {
            try
            {
                if (this.IsOptionsDeskVisible)
                {
                    this.OptionsDeskPosition.Row = 1;
                    this.OptionsDeskPosition.RowSpan = 1;
                    this.OptionsDeskPosition.Column = 0;
                    // When it shares the row, the desk takes only column 0 and drops its right
                    // margin. When alone, it spans columns 0 to 4 with margins of 3 on both sides.
                    if (this.IsAnalyzerVisible || this.IsVolatitilySmileVisible)
                    {
                        this.OptionsDeskPosition.ColumnSpan = 1;
                        this.OptionsDeskPosition.Margin = new NativeThickness(3, 27, 0, 0);
                        this.OptionsDeskPosition.ToolbarMargin = new NativeThickness(3, 0, 0, 0);
                    }
                    else
                    {
                        this.OptionsDeskPosition.ColumnSpan = 5;
                        this.OptionsDeskPosition.Margin = new NativeThickness(3, 27, 3, 0);
                        this.OptionsDeskPosition.ToolbarMargin = new NativeThickness(3, 0, 3, 0);
                    }
                }

                if (this.IsAnalyzerVisible)
                {
                    this.AnalyzerPosition.Row = 1;
                    this.AnalyzerPosition.RowSpan = 1;
                    // There are four cases, depending on which neighbours are visible. Between the
                    // desk and the smile, the analyzer sits in column 2 with no side margins. With
                    // only the desk, it fills columns 2 to 4. With only the smile, it takes column
                    // 0 and the left margin. Alone, it spans all columns.
                    if (this.IsOptionsDeskVisible && this.IsVolatitilySmileVisible)
                    {
                        this.AnalyzerPosition.ToolbarMargin = new NativeThickness(0, 0, 0, 0);
                        this.AnalyzerPosition.Margin = new NativeThickness(0, 27, 0, 0);
                        this.AnalyzerPosition.Column = 2;
                        this.AnalyzerPosition.ColumnSpan = 1;
                    }
                    else if (this.IsOptionsDeskVisible && !this.IsVolatitilySmileVisible)
                    {
                        this.AnalyzerPosition.ToolbarMargin = new NativeThickness(0, 0, 3, 0);
                        this.AnalyzerPosition.Margin = new NativeThickness(0, 27, 3, 3);
                        this.AnalyzerPosition.Column = 2;
                        this.AnalyzerPosition.ColumnSpan = 3;
                    }
                    else if (!this.IsOptionsDeskVisible && this.IsVolatitilySmileVisible)
                    {
                        this.AnalyzerPosition.ToolbarMargin = new NativeThickness(3, 0, 0, 0);
                        this.AnalyzerPosition.Margin = new NativeThickness(3, 27, 0, 0);
                        this.AnalyzerPosition.Column = 0;
                        this.AnalyzerPosition.ColumnSpan = 1;
                    }
                    else
                    {
                        this.AnalyzerPosition.ToolbarMargin = new NativeThickness(3, 0, 3, 0);
                        this.AnalyzerPosition.Margin = new NativeThickness(3, 27, 3, 3);
                        this.AnalyzerPosition.Column = 0;
                        this.AnalyzerPosition.ColumnSpan = 5;
                    }
                }

                if (this.IsVolatitilySmileVisible)
                {
                    this.VolatitilySmilePosition.Row = 1;
                    this.VolatitilySmilePosition.RowSpan = 1;
                    // The smile always takes the rightmost slot and keeps a right margin of 3. It
                    // uses column 4 when both others are visible, columns 2 to 4 when one is, and
                    // all columns when alone. For example, desk plus smile puts the desk at column
                    // 0 and the smile at column 2 with span 3.
                    if (this.IsOptionsDeskVisible && this.IsAnalyzerVisible)
                    {
                        this.VolatitilySmilePosition.ToolbarMargin = new NativeThickness(0, 0, 3, 0);
                        this.VolatitilySmilePosition.Margin = new NativeThickness(0, 27, 3, 3);
                        this.VolatitilySmilePosition.Column = 4;
                        this.VolatitilySmilePosition.ColumnSpan = 1;
                    }
                    else if (this.IsOptionsDeskVisible || this.IsAnalyzerVisible)
                    {
                        this.VolatitilySmilePosition.ToolbarMargin = new NativeThickness(0, 0, 3, 0);
                        this.VolatitilySmilePosition.Margin = new NativeThickness(0, 27, 3, 3);
                        this.VolatitilySmilePosition.Column = 2;
                        this.VolatitilySmilePosition.ColumnSpan = 3;
                    }
                    else
                    {
                        this.VolatitilySmilePosition.ToolbarMargin = new NativeThickness(3, 0, 3, 0);
                        this.VolatitilySmilePosition.Margin = new NativeThickness(3, 27, 3, 3);
                        this.VolatitilySmilePosition.Column = 0;
                        this.VolatitilySmilePosition.ColumnSpan = 5;
                    }
                }

                // Handlers run inside the try block, so an exception thrown by a listener is
                // logged below instead of reaching the setter's caller.
                this.OnModeChanged?.Invoke();
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed; positions written before the failure are kept.
                Core.Instance.Loggers.Log(ex, "OptionAnalytics mode selector", LoggingLevel.Error);
            }
        }

        /// <summary>
        /// The getter builds fresh items from the current flags on each call, all in one localized
        /// separator group. Its keys match the ones the setter looks up.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                var settings = new List<SettingItem>();
                var separatorGroup = new SettingItemSeparatorGroup(loc._("Option analytics mode"), 10);
                settings.Add(new SettingItemBoolean("ShowOptionDesk", IsOptionsDeskVisible)
                {
                    Text = loc._("Show Option desk"),
                    SeparatorGroup = separatorGroup
                });
                settings.Add(new SettingItemBoolean("ShowAnalyser", IsAnalyzerVisible)
                {
                    Text = loc._("Show Analyser"),
                    SeparatorGroup = separatorGroup
                });
                settings.Add(new SettingItemBoolean("ShowVolatilitySmile", IsVolatitilySmileVisible)
                {
                    Text = loc._("Show Volatility smile"),
                    SeparatorGroup = separatorGroup
                });
                return settings;
            }

            // Flags are applied in the order desk, analyzer, smile, each through its property
            // setter. Every changed flag triggers its own layout pass and OnModeChanged, so
            // intermediate passes see a mix of old and new flags. A key missing from the list
            // leaves that flag unchanged.
            set
            {
                var settings = new SettingsHolder(value);
                if (settings.TryGetValue("ShowOptionDesk", out var getValueShowOptionDesk))
                {
                    this.IsOptionsDeskVisible = (bool)getValueShowOptionDesk.Value;
                }

                if (settings.TryGetValue("ShowAnalyser", out var getValueShowAnalyser))
                {
                    this.IsAnalyzerVisible = (bool)getValueShowAnalyser.Value;
                }

                if (settings.TryGetValue("ShowVolatilitySmile", out var getValueShowVolatilitySmile))
                {
                    this.IsVolatitilySmileVisible = (bool)getValueShowVolatilitySmile.Value;
                }
            }
        }
    }
}
